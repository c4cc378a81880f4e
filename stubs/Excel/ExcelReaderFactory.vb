' Stand-in for the factory of ExcelDataReader 2.x (namespace Excel), which is not served: it hands
' the reading on to ExcelDataReader 3.x. One DataTable per sheet, named after the sheet; every cell
' comes back as text, an empty one as "".
Public Class ExcelReaderFactory
    Public Shared Function CreateOpenXmlReader(ByVal fileStream As IO.Stream) As IExcelDataReader
        Return New OpenXmlReader(ExcelDataReader.ExcelReaderFactory.CreateOpenXmlReader(fileStream))
    End Function

    Private Class OpenXmlReader
        Implements IExcelDataReader

        Private ReadOnly reader As ExcelDataReader.IExcelDataReader

        Public Sub New(ByVal reader As ExcelDataReader.IExcelDataReader)
            Me.reader = reader
        End Sub

        Public Property IsFirstRowAsColumnNames As Boolean Implements IExcelDataReader.IsFirstRowAsColumnNames

        Public Function AsDataSet() As DataSet Implements IExcelDataReader.AsDataSet
            Dim result As New DataSet
            reader.Reset()
            Do
                Dim table As DataTable = result.Tables.Add(reader.Name)
                Dim firstRow As Boolean = True
                While reader.Read()
                    Dim cells(reader.FieldCount - 1) As String
                    For i As Integer = 0 To cells.Length - 1
                        cells(i) = Convert.ToString(reader.GetValue(i))
                    Next
                    If firstRow Then
                        ' A caption that is empty or repeated gets a column name of its own.
                        For i As Integer = 0 To cells.Length - 1
                            Dim caption As String = If(IsFirstRowAsColumnNames, cells(i), "")
                            If table.Columns.Contains(caption) Then caption = ""
                            table.Columns.Add(caption, GetType(String))
                        Next
                        firstRow = False
                        If IsFirstRowAsColumnNames Then Continue While
                    End If
                    table.Rows.Add(cells)
                End While
            Loop While reader.NextResult()
            Return result
        End Function

        Public Sub Close() Implements IExcelDataReader.Close
            reader.Close()
        End Sub
    End Class
End Class
