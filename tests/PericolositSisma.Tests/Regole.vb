' Unit tests pin down decimal-comma parsing, name simplification, great-circle distance and sheet
' switching; xUnit parallel runs are turned off assembly-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rules the import steps rest on: number text, simplified names, great-circle distance and
''' the choice of a sheet.
''' </summary>
Public Class Regole

    <Fact>
    Public Sub TxtToSng_legge_la_virgola_decimale_e_il_testo_vuoto()
        Assert.Equal(3.5F, TxtToSng("3,5"))
        Assert.Equal(41.25F, TxtToSng("41.25"))
        ' Empty text must yield zero rather than throw.
        Assert.Equal(0F, TxtToSng(""))
    End Sub

    <Fact>
    Public Sub semplificaNome_toglie_accenti_apostrofi_e_trattini()
        Dim calcolo As New AzioniComuniItalia(-1S)
        Assert.Equal("sant angelo", calcolo.semplificaNome("Sant'Angelo"))
        Assert.Equal("forli cesena", calcolo.semplificaNome(" Forlì-Cesena "))
        Assert.Equal("citta di castello", calcolo.semplificaNome("Città di Castello"))
    End Sub

    <Fact>
    Public Sub DistanzaFra2PuntiTerrestri_un_grado_di_latitudine_vale_111_km()
        Dim calcolo As New AzioniComuniItalia(-1S)
        ' One degree of latitude along a meridian is about 111.19 km with a 6371 km radius; the
        ' range allows for the radius chosen.
        Assert.InRange(calcolo.DistanzaFra2PuntiTerrestri(41, 12, 42, 12), 111.0F, 111.4F)
    End Sub

    <Fact>
    Public Sub settaScheda_passa_al_foglio_scelto()
        Dim libro As DTG.Excel.ExcelWorkbook = DTG.Excel.ExcelWorkbook.ReadXLS(IO.Path.Combine(CartellaSupporto(), "Comuni.xls"))
        Dim foglio As DTG.Excel.ExcelWorksheet = libro.Worksheets(0)
        ' Passing needs settaScheda to replace the caller's sheet variable by reference.
        settaScheda(1, libro, foglio)
        Assert.Same(libro.Worksheets(1), foglio)
    End Sub

End Class
