' Stand-in for the reader interface of ExcelDataReader 2.x (namespace Excel), which is not served:
' only the members FactNaznLMSZ calls.
Public Interface IExcelDataReader
    Property IsFirstRowAsColumnNames As Boolean
    Function AsDataSet() As DataSet
    Sub Close()
End Interface
