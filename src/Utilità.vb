Module Utilità


#Region "format"
    Function TxtToSng(ByVal NumTxt As String) As Single

        ' Empty text returns 0 without parsing.
        If NumTxt = "" Then Return 0

        ' Sostituisco l'eventuale virgola con un punto per avere una conversione su vb corretta 
        If NumTxt.IndexOf(",") > 0 Then
            ' Mid counts from 1, so IndexOf + 1 hits the first comma: "3,5" becomes "3.5". Later
            ' commas, and a comma at index 0, stay as they are.
            Mid(NumTxt, NumTxt.IndexOf(",") + 1, 1) = "."
        End If

        ' Val always reads a dot as the decimal separator, whatever the culture, and stops at the
        ' first character it cannot read.
        Dim temp As Single = CSng(Val(NumTxt))
        Console.WriteLine(NumTxt, temp)
        Return temp

    End Function

#End Region

    Public Function get_cella(ByVal row As Short, ByVal col As Short, ByVal sheet As DTG.Excel.ExcelWorksheet) As String
        ' Row and column count from 1, so get_cella(1, 1) reads Cells(0, 0).
        Return CStr(sheet.Cells(row - 1, col - 1).Value)
    End Function

    Public Sub settaScheda(ByVal no As Short, ByVal Wb As DTG.Excel.ExcelWorkbook, ByRef sheet As DTG.Excel.ExcelWorksheet)
        sheet = Wb.Worksheets(no)
    End Sub

    Public Property NomeScheda(ByVal sheet As DTG.Excel.ExcelWorksheet)
        Get
            Return sheet.Name
        End Get
        Set(ByVal Value)
        End Set
    End Property


End Module
