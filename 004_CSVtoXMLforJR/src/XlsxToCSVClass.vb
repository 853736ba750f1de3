Imports System.IO
Imports ExcelDataReader

''' <summary>
''' Writes the first worksheet of a workbook (.xlsx) as a Shift_JIS CSV for CSVtoXMLClass1: one
''' line per row of the used range, every line ending with an empty cell, an empty row written as
''' commas so that it does not end CALC1's reading.
''' </summary>
Public Class XlsxToCSVClass
    Public XLSX_FILE_NAME As String
    Public OUT_FILE_NAME As String

    Public Sub CSVMAKE()
        Using FS As FileStream = File.Open(XLSX_FILE_NAME, FileMode.Open, FileAccess.Read)
            Using RD As IExcelDataReader = ExcelReaderFactory.CreateReader(FS)
                Using SW As New StreamWriter(OUT_FILE_NAME, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
                    While RD.Read()
                        For I As Integer = 0 To RD.FieldCount - 1
                            SW.Write(Convert.ToString(RD.GetValue(I), Globalization.CultureInfo.InvariantCulture) & ",")
                        Next
                        SW.WriteLine()
                    End While
                End Using
            End Using
        End Using
    End Sub
End Class
