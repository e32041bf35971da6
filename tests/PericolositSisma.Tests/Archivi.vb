''' <summary>
''' Le fasi di manutenzione che costruiscono gli archivi, ciascuna su una copia di Support.
''' </summary>
Public Class Archivi

    ''' <summary>
    ''' First throws when no record has exactly that località, so a misspelt or differently written
    ''' name fails the test instead of returning an empty record.
    ''' </summary>
    Private Shared Function Trova(ByVal archivio() As AzioniComuniItalia.structCoordinate, ByVal nome As String) As AzioniComuniItalia.structCoordinate
        Return archivio.First(Function(c) c.località = nome)
    End Function

    ' salvaPericolosità e salvaCoordinate leggono e scrivono nella cartella di lavoro.
    Private Shared Sub NellaCartella(ByVal cartella As String, ByVal azione As Action)
        ' The previous working directory is restored in Finally, so a failing action does not
        ' leave the process in the copied folder.
        Dim prima As String = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = cartella
            azione()
        Finally
            Environment.CurrentDirectory = prima
        End Try
    End Sub

    <Fact>
    Public Sub fase_0_costruisce_l_archivio_dai_fogli_storici()
        ' Every phase works on its own copy of Support, so the folder next to the executable is
        ' never written.
        Dim importa As AzioniComuniItalia = ImportatoreSuCopia()
        ' Phase 0 must open exactly one modal message, which ChiudiMessaggi closes; without it the
        ' call would block on the MessageBox.
        Assert.Equal(1, ChiudiMessaggi(Sub() importa.CaricaComuniDaExcelEsalvaInBinario()))
        ' LeggiArchivio returns Object, which is narrowed to the record array by the declared
        ' type.
        Dim archivio() As AzioniComuniItalia.structCoordinate = LeggiArchivio(importa.Dir_supporto & "Coordinate assemblate 2018.VLW")
        With Trova(archivio, "Roma")
            Assert.Equal("Lazio", .regione)
            Assert.Equal("Roma", .provincia)
            Assert.Equal("RM", .ProvinciaSigla)
            Assert.Equal(20.0F, .altitudine)
            ' 41° 53' 35" e 12° 28' 58"
            Assert.Equal(41.89306, .latitudine, 4)
            ' 12 + 28/60 + 58/3600 = 12.482778.
            Assert.Equal(12.48278, .longitudine, 4)
        End With
    End Sub

    <Fact>
    Public Sub fasi_1_2_3_costruiscono_l_archivio_corrente()
        Dim importa As AzioniComuniItalia = ImportatoreSuCopia()
        ' The three phases run in this order on the same instance; the messages of the later two
        ' are closed but not counted.
        importa.CaricaComuniDaExcelEsalvaInBinario2018()
        ChiudiMessaggi(Sub() importa.caricaArchivio2())
        ChiudiMessaggi(Sub() importa.CompletaArchivio1con2())
        Dim archivio() As AzioniComuniItalia.structCoordinate = LeggiArchivio(importa.Dir_supporto & "Coordinate assemblate 2018.VLW")
        With Trova(archivio, "Cortina d'Ampezzo")
            Assert.Equal(1224.0F, .altitudine)
            Assert.Equal(20S, .CodReg)
            Assert.Equal("Belluno", .provincia)
        End With
        ' "Bolzano/Bozen" nel secondo foglio: l'altitudine viene dalle coordinate uguali.
        Assert.Equal(262.0F, Trova(archivio, "Bolzano").altitudine)
        ' The file must contain exactly one line, the lower-case "fiumicino".
        Assert.Equal({"fiumicino"}, IO.File.ReadAllLines(importa.Dir_dati & "nomi mancanti"))
    End Sub

    <Fact>
    Public Sub salvaPericolosità_legge_la_griglia_da_Tabella_csv()
        Dim cartella As String = CopiaSupporto()
        Dim griglia As New AzioniComuniItalia(-1S)
        NellaCartella(cartella, Sub() griglia.salvaPericolosità())
        Dim righe() As String = IO.File.ReadAllLines(cartella & "Tabella.csv")
        Assert.Equal(righe.Length + 1, griglia.pericolosità.Length)
        Dim campi() As String = righe(0).Split(","c)
        With griglia.pericolosità(1)
            Assert.Equal(campi(0), .id)
            ' Val reads the dot as the decimal separator whatever the culture, and CSng brings the
            ' value to the field's Single for an exact comparison.
            Assert.Equal(CSng(Val(campi(2))), .latitudine)
            Assert.Equal(CSng(Val(campi(22))), .Fo475)
            Assert.Equal(CSng(Val(campi(29))), .Tc2475)
        End With
        Dim salvata() As AzioniComuniItalia.structPericolosità = LeggiArchivio(cartella & "Pericolosità.VLW")
        ' The value read back from Pericolosità.VLW must equal the one in memory.
        Assert.Equal(griglia.pericolosità(1).ag475, salvata(1).ag475)
    End Sub

    <Fact>
    Public Sub salvaCoordinate_e_ApriFileCoordinate_restituiscono_comuni_csv()
        Dim cartella As String = CopiaSupporto()
        Dim letto As New AzioniComuniItalia(-1S)
        ' Two comuni, each as name, longitude, latitude, separated by a bare line feed.
        IO.File.WriteAllText(cartella & "comuni.csv", "Roma,12.4828,41.8931" & vbLf & "Milano,9.19,45.4669" & vbLf)
        NellaCartella(cartella, Sub()
                                    ' One instance writes the archive and a separate one reads it
                                    ' back, so the result does not come from the writer's memory.
                                    Call New AzioniComuniItalia(-1S).salvaCoordinate()
                                    letto.ApriFileCoordinate()
                                End Sub)
        ' Three elements for two comuni; Milano, the second line of the file, is at index 2.
        Assert.Equal(3, letto.coordinate.Length)
        With letto.coordinate(2)
            Assert.Equal("Milano", .località)
            Assert.Equal(9.19F, .longitudine)
            Assert.Equal(45.4669F, .latitudine)
        End With
    End Sub

    <Fact>
    Public Sub import_precedente_copia_le_coordinate_del_nome_uguale()
        Dim importa As AzioniComuniItalia = ImportatoreSuCopia()
        Dim elenco As String = "Elenco comuni ISTAT aggiornati 2018.xls"
        ' The ISTAT list is taken from the Dati folder next to the executable and put into the
        ' copy where the import reads it.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", elenco), importa.Dir_supporto & elenco)
        ChiudiMessaggi(Sub() importa.CaricaComuniDaExcelEsalvaInBinario2018_nonFunziaBENE())
        Dim archivio() As AzioniComuniItalia.structCoordinate = LeggiArchivio(importa.Dir_supporto & "Coordinate assemblate 2018.VLW")
        With Trova(archivio, "Roma")
            Assert.Equal(20.0F, .altitudine)
            Assert.Equal(41.89306, .latitudine, 4)
        End With
        ' Nessun nome uguale nel foglio delle coordinate: restano vuote.
        Assert.Equal(0.0F, Trova(archivio, "Fiumicino").latitudine)
    End Sub

End Class
