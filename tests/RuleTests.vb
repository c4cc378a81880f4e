Imports System.IO
Imports System.Xml
Imports Xunit

' The rules of the load of the reference workbook, read back from dbEGISSO.db3 after one load of data\EGISSO.xlsx.
Public Class LoadedWorkbook
    ''' <summary>
    ''' xUnit builds this fixture once before the first LoadRuleTests test. Enter runs first, so the
    ''' load reads a fresh workbook copy.
    ''' </summary>
    Public Sub New()
        Enter()
        Call New frmMain().LoadLMSZ()
    End Sub
End Class

Public Class LoadRuleTests
    Implements IClassFixture(Of LoadedWorkbook)

    ''' <summary>
    ''' Enter recopies only the two workbooks, so the database loaded by the fixture survives for
    ''' every test here.
    ''' </summary>
    Public Sub New()
        Enter()
    End Sub

    <Fact>
    Public Sub EGISSO2DBFillsDownOSZNameDropsRowsWithoutOSZCodeAndKeepsTheColumnOrder()
        ' Columns come out in sheet order. The first row's empty seventh field is kept as empty
        ' text, not dropped.
        Assert.Equal({"УСЗН района|0150|guid-1|C1|Ежемесячное пособие|2020-01-01||01|001|0001|01|01|KBK1",
                      "УСЗН района|0150|guid-2|C2|Единовременная выплата|2021-01-01|2030-12-31|02|002|0002|02|02|KBK2"},
                     Rows("SELECT * FROM LMSZ ORDER BY rowid"))
        Assert.Equal({"УСЗН района|0150|kmsz-1|Многодетные|01 02 03 04", "УСЗН района|0150|kmsz-2|Инвалиды|05 06 07 08"},
                     Rows("SELECT * FROM KMSZ ORDER BY rowid"))
    End Sub

    <Fact>
    Public Sub ImportDictMSZCarriesShortCellsInCodeOrderAndCleansTheCategory()
        ' Both rows belong to measure 0001, and the second repeats the first row's codes.
        Assert.Equal({"0001|Мера 1|01 02 03 04|01|0101|01|001", "0001|Мера 1, продолжение|01 02 03 04|01|0101|01|001"},
                     Rows("SELECT * FROM DictMSZ ORDER BY rowid"))
    End Sub

    <Fact>
    Public Sub RowsWithoutTheirKeyAreDroppedAndTheRestSortedAsText()
        ' Sorting is by text, so 10 comes before 9.
        Assert.Equal({"10", "9"}, Rows("SELECT CodeR FROM OKTMO ORDER BY rowid"))
        ' 384 sorts before 643 as text too, and the apostrophe in a name survives the insert.
        Assert.Equal({"384|Кот-д'Ивуар", "643|Россия"}, Rows("SELECT CODE, Name FROM OKSM ORDER BY rowid"))
    End Sub
End Class

Public Class RuleTests
    Public Sub New()
        Enter()
    End Sub

    <Fact>
    Public Sub Date4StrReadsSerialsOnlyFromExcelFilesAndTextDatesAlways()
        ' Both flags are set, because Date4Str reads them.
        blnLibre = False
        blnXls = True
        ' 45000 is an Excel serial day and reads as 2023-03-15.
        Assert.Equal("2023-03-15", Date4Str("45000"))
        Assert.Equal("2023-03-20", Date4Str("2023-03-20"))
        Assert.Equal("", Date4Str(""))
        blnXls = False
        ' Without the Excel flag, a bare number is not taken as a date and yields an empty string.
        Assert.Equal("", Date4Str("45000"))
    End Sub

    <Fact>
    Public Sub RetamountFormatsAmountsAndLogsTheNegativeAndTheNonNumericOnes()
        strLog = ""
        ' Amounts are padded to two decimals, so 1500.5 becomes 1500.50.
        Assert.Equal("1500.50", retamount("1500.5", 2, 10))
        Assert.Equal("123456.78", retamount("123456.78", 2, 10))
        Assert.Equal("", retamount("", 3, 10))
        Assert.Equal("", strLog)
        ' A negative amount is still formatted, but it is also logged with its row and 1-based
        ' column.
        Assert.Equal("-3.00", retamount("-3", 4, 10))
        Assert.EndsWith("В строке 4 столбца 10 (amount) значение не соответствует шаблону", strLog)
        ' Non-numeric text comes back unchanged and is logged.
        Assert.Equal("abc", retamount("abc", 5, 17))
        Assert.EndsWith("В строке 5 столбца 17 (amount) значение не соответствует шаблону", strLog)
    End Sub

    <Fact>
    Public Sub CheckSNILSAddsTheCheckNumberAndStr4NormalPadsToLength()
        ' Nine digits get their two check digits appended; input that is too short gives an empty
        ' string.
        Assert.Equal("12345678964", CheckSNILS("123456789"))
        Assert.Equal("", CheckSNILS("1234"))
        ' Non-digits are removed, then the value is padded on the left with zeros or cut to its
        ' last digits, so "1234 5678" at length 5 gives "45678".
        Assert.Equal("00123", str4Normal("12-3", 5))
        Assert.Equal("45678", str4Normal("1234 5678", 5))
    End Sub

    <Fact>
    Public Sub CheckXLSXTakesAWorkbookAndRefusesOtherFiles()
        ' A file is judged by its content, not its extension: a text file named .xlsx is refused,
        ' and so is the SQLite database.
        Assert.True(checkXLSX(Path.Combine(Work, "facts.xlsx")))
        File.WriteAllText(Path.Combine(Work, "text.xlsx"), "ID;SNILS")
        Assert.False(checkXLSX(Path.Combine(Work, "text.xlsx")))
        Assert.False(checkXLSX(Path.Combine(Work, "dbEGISSO.db3")))
    End Sub

    ' What the writer makes of one row of 28 empty cells, with value in the given column.
    Private Shared Function Written(ByVal write As Action(Of XmlTextWriter, DataRow), ByVal column As Integer, ByVal value As String) As String
        Dim dt As New DataTable
        ' Twenty-eight columns cover index 27, the highest fact column that NormalizeFact touches.
        For i As Integer = 0 To 27
            dt.Columns.Add()
        Next
        Dim row As DataRow = dt.Rows.Add(Enumerable.Repeat(Of Object)("", 28).ToArray())
        row(column) = value
        Using text As New StringWriter
            Dim myXML As New XmlTextWriter(text)
            ' AddPackage opens the root, which declares prefixes such as af: and pac: before the
            ' fact element.
            AddPackage(myXML)
            myXML.WriteStartElement("af:fact")
            write(myXML, row)
            ' Flushes without closing, so the open elements stay unterminated and the assertions
            ' match the start of the output.
            myXML.Flush()
            Return text.ToString()
        End Using
    End Function

    <Fact>
    Public Sub AddFactWritesTheFormOfTheFirstFilledAmount()
        ' The first filled amount column picks the form: 9 gives monetary, 10 natural, 16
        ' exemption and 22 service. Column 23 is not an amount, so assignment_info stays empty.
        Assert.Contains("<af:assignment_info><af:monetary_form><af:amount>1", Written(AddressOf AddFact, 9, "1"))
        Assert.Contains("<af:assignment_info><af:natural_form><af:amount>1", Written(AddressOf AddFact, 10, "1"))
        Assert.Contains("<af:assignment_info><af:exemptionForm><af:amount>1", Written(AddressOf AddFact, 16, "1"))
        Assert.Contains("<af:assignment_info><af:serviceForm><af:amount>1", Written(AddressOf AddFact, 22, "1"))
        Assert.Contains("<af:assignment_info /><pac:lastChanging>", Written(AddressOf AddFact, 23, "1"))
    End Sub

    <Fact>
    Public Sub EmptyOptionalPartsAreLeftOut()
        ' A number without a document type in column 10 leaves IdentityDoc out entirely, while a
        ' type alone writes it with empty fields.
        Assert.DoesNotContain("IdentityDoc", Written(AddressOf AddIdentityDoc, 11, "4500"))
        Assert.Contains("<prsn:IdentityDoc><egisso:PassportRF><egisso:Series />", Written(AddressOf AddIdentityDoc, 10, "egisso:PassportRF"))
        ' An empty patronymic cell (column 4) omits the element.
        Assert.DoesNotContain("Patronymic", Written(AddressOf AddReceiver, 1, "12345678964"))
        Assert.Contains("<smev:Patronymic>Иванович</smev:Patronymic>", Written(AddressOf AddReceiver, 4, "Иванович"))
    End Sub
End Class
