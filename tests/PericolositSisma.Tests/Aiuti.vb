''' <summary>
''' Aiuti dei test: la cartella Support accanto all'eseguibile, una sua copia temporanea, la
''' lettura di un archivio, i controlli della finestra e la chiusura dei messaggi modali.
''' </summary>
Module Aiuti
    ReadOnly sep As Char = IO.Path.DirectorySeparatorChar

    ' Sotto vstest Application.StartupPath è la cartella del testhost, non quella dei test.
    Function CartellaSupporto() As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support") & sep
    End Function

    ' Una copia di Support in una cartella temporanea, con il separatore in fondo.
    Function CopiaSupporto() As String
        Dim origine As String = CartellaSupporto()
        Dim copia As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName) & sep
        For Each file As String In IO.Directory.GetFiles(origine, "*", IO.SearchOption.AllDirectories)
            Dim destinazione As String = copia & file.Substring(origine.Length)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinazione))
            IO.File.Copy(file, destinazione)
        Next
        Return copia
    End Function

    ' Un'istanza di manutenzione che legge e scrive nella copia.
    Function ImportatoreSuCopia() As AzioniComuniItalia
        Dim importa As New AzioniComuniItalia(-1S)
        With importa
            .Dir_supporto = CopiaSupporto()
            .Dir_dati = .Dir_supporto & "Database 2018" & sep
        End With
        Return importa
    End Function

    Function LeggiArchivio(ByVal percorso As String) As Object
        Using flusso As New IO.FileStream(percorso, IO.FileMode.Open, IO.FileAccess.Read)
            Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(flusso)
        End Using
    End Function

    ' Il controllo della finestra che porta quel nome.
    Function Ctl(Of T As Control)(ByVal finestra As Form, ByVal nome As String) As T
        Return CType(finestra.Controls.Find(nome, True)(0), T)
    End Function

    ' Solleva un evento che nessuna proprietà solleva, con il metodo protetto On... del controllo.
    Sub Solleva(ByVal controllo As Control, ByVal metodo As String, ByVal argomenti As EventArgs)
        controllo.GetType.GetMethod(metodo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(controllo, {argomenti})
    End Sub

    ' Cerca il comune nella casella combinata (tre lettere e Invio) e sceglie il primo trovato.
    Sub ScegliComune(ByVal finestra As Form, ByVal inizio As String)
        Dim cmb As ComboBox = Ctl(Of ComboBox)(finestra, "cmb_comune")
        cmb.Text = inizio
        Solleva(cmb, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
        cmb.SelectedIndex = 0
        Solleva(cmb, "OnSelectionChangeCommitted", EventArgs.Empty)
    End Sub

    ' Le righe di una ListView come testo, una cella dopo l'altra.
    Function Righe(ByVal lsv As ListView) As String()
        Return lsv.Items.Cast(Of ListViewItem).Select(Function(r) String.Join(" ", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(c) c.Text))).ToArray
    End Function

    ' Esegue l'azione chiudendo ogni MessageBox che apre; restituisce quanti ne ha chiusi.
    Function ChiudiMessaggi(ByVal azione As Action) As Integer
        Dim chiusi As Integer = 0
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each finestra As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If finestra.GetType.Name.Contains("MessageBox") Then
                                               finestra.Close()
                                               chiusi += 1
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            azione()
        End Using
        Return chiusi
    End Function
End Module
