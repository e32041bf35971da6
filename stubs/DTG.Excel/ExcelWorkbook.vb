' Stand-in for the DTG Excel library: only the members the program calls, handing on to the
' ExcelDataReader package to read every sheet of an .xls or .xlsx file.

''' <summary>
''' A workbook read whole into memory, one ExcelWorksheet a sheet, from index 0.
''' </summary>
Public Class ExcelWorkbook
    Private Shared codiceLicenza As String
    Public ReadOnly Worksheets As New List(Of ExcelWorksheet)

    ''' <summary>
    ''' Keeps the code it is given; the reading does not depend on it.
    ''' </summary>
    Public Shared Sub SetLicenseCode(ByVal code As String)
        codiceLicenza = code
    End Sub

    Public Shared Function ReadXLS(ByVal path As String) As ExcelWorkbook
        Return leggi(path)
    End Function

    Public Shared Function ReadXLSX(ByVal path As String) As ExcelWorkbook
        Return leggi(path)
    End Function

    ' ExcelDataReader tells the format from the file itself.
    Private Shared Function leggi(ByVal path As String) As ExcelWorkbook
        Dim libro As New ExcelWorkbook
        Using flusso = IO.File.OpenRead(path), r = ExcelDataReader.ExcelReaderFactory.CreateReader(flusso)
            Do
                Dim foglio As New ExcelWorksheet With {.Name = r.Name}
                While r.Read()
                    Dim riga(r.FieldCount - 1) As Object
                    For c As Integer = 0 To r.FieldCount - 1
                        riga(c) = r.GetValue(c)
                    Next
                    foglio.righe.Add(riga)
                End While
                libro.Worksheets.Add(foglio)
            Loop While r.NextResult()
        End Using
        Return libro
    End Function
End Class

''' <summary>
''' One sheet: its name and its cells, row and column from 0.
''' </summary>
Public Class ExcelWorksheet
    Public Name As String
    Friend righe As New List(Of Object())

    ' A cell outside the sheet reads as empty, like an empty cell.
    Public ReadOnly Property Cells(ByVal row As Integer, ByVal col As Integer) As ExcelCell
        Get
            Dim cella As New ExcelCell
            If row >= 0 And row < righe.Count Then
                If col >= 0 And col < righe(row).Length Then cella.Value = righe(row)(col)
            End If
            Return cella
        End Get
    End Property
End Class

''' <summary>
''' A cell's value as ExcelDataReader gives it; Nothing for an empty cell.
''' </summary>
Public Class ExcelCell
    Public Value As Object
End Class
