''' <summary>
''' Start of the program. An argument 0, 1, 2 or 3 runs that archive-building step of
''' AzioniComuniItalia and ends; with no argument the main window opens.
''' </summary>
Module Avvio
    <STAThread()> _
    Sub Main(ByVal argomenti() As String)
        Select Case argomenti.Length
            Case 0
                Application.Run(New FinestraPrincipale)
            Case Else
                Dim passo As New AzioniComuniItalia(CShort(argomenti(0)))
        End Select
    End Sub
End Module
