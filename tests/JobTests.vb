Imports System.IO
Imports System.Data.SQLite
Imports System.Xml.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The tests work as the program does: EGISSO.xlsx and dbEGISSO.db3 in the working folder, the XSD folder in its parent.
Module TestFolder
    ''' <summary>
    ''' Sits under the test binary's folder. Enter copies fresh workbooks here for each test
    ''' instance, while files a test writes stay for later tests.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "work")

    Sub Enter()
        Directory.CreateDirectory(Work)
        ' Overwriting means each test starts from the shipped copies of both workbooks.
        For Each name As String In {"EGISSO.xlsx", "facts.xlsx"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name), Path.Combine(Work, name), True)
        Next
        Directory.SetCurrentDirectory(Work)
        ' Fixes culture-dependent formatting of numbers and dates, so results match on any
        ' machine.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    Function Rows(ByVal query As String) As String()
        Dim result As New List(Of String)
        ' GetAllAsText returns every column as text, so rows compare as plain strings, and NULL
        ' and empty cells both join as empty.
        Using connection As New SQLiteConnection("Data Source=dbEGISSO.db3;Flags=GetAllAsText")
            connection.Open()
            Using reader As SQLiteDataReader = New SQLiteCommand(query, connection).ExecuteReader()
                While reader.Read()
                    ' Each row becomes its cells joined by |, for example 0001|Мера 1|...
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function
End Module

Public Class JobTests
    Public Sub New()
        Enter()
    End Sub

    <Fact>
    Public Sub SetPBValueMovesTheBarOfTheWindowOnScreenFromAJobThread()
        Using window As New frmMain
            window.Show()
            ' SetPBValue blocks in Invoke until the UI thread runs the delegate. The test
            ' therefore pumps messages with DoEvents while the job lives; waiting with Join would
            ' never return.
            Dim job As New Threading.Thread(Sub() frmMain.SetPBValue(40))
            job.Start()
            While job.IsAlive
                Windows.Forms.Application.DoEvents()
            End While
            Assert.Equal(40, window.pbMain.Value)
        End Using
    End Sub

    <Fact>
    Public Sub LoadFillsTheSixTablesAndASecondRunReplacesTheirRows()
        Dim window As New frmMain
        ' Running the load twice checks that a reload replaces rows: each count below is what a
        ' single load of data\EGISSO.xlsx gives.
        window.LoadLMSZ()
        window.LoadLMSZ()
        Assert.Equal("Загрузка справочников завершена", window.txtLog.Text)
        ' The counts are listed in the same order as the six sheets the load walks.
        Assert.Equal({"2", "2", "2", "2", "2", "1"}, {"LMSZ", "KMSZ", "DictMSZ", "OKTMO", "OKSM", "OSZCODE"}.Select(Function(t) Rows("SELECT COUNT(*) FROM " & t)(0)))
        ' An import that fails on a sheet leaves the workbook free for the next one.
        For Each import As Action(Of String) In New Action(Of String)() {AddressOf EGISSO2DB, AddressOf ImportDictMSZ, AddressOf ImportOKTMO, AddressOf ImportOKSM, AddressOf ImportOSZCODE}
            ' Each importer is handed the Fact sheet, which none of them can import, so it throws.
            Assert.ThrowsAny(Of Exception)(Sub() import("Fact"))
            ' File.Open with read access and no sharing argument allows no sharing, so it fails if
            ' an importer still holds the workbook.
            File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read).Close()
        Next
    End Sub

    <Fact>
    Public Sub ExportWritesThePackageOfTheFactsBesideTheInputAndChecksIt()
        ' Old packages are removed so the name counter restarts at 001.
        For Each old As String In Directory.GetFiles(Work, "*_10.06.S_*.xml")
            File.Delete(old)
        Next
        ' The button handler normally sets this. The test calls ExportXML directly, so it sets the
        ' flag itself.
        blnXls = True
        Dim window As New frmMain
        ' Runs on the test thread, where InvokeRequired is false, so ShowLog writes txtLog
        ' directly.
        window.ExportXML(Path.Combine(Work, "facts.xlsx"))

        ' 0150 is the OSZ code of the first Fact row.
        Assert.Equal("0150_10.06.S_001.xml", XMLFile)
        Dim af As XNamespace = "urn://egisso-ru/types/assignment-fact/1.0.3"
        Dim prsn As XNamespace = "urn://egisso-ru/types/prsn-info/1.0.3"
        Dim facts() As XElement = XDocument.Load(Path.Combine(Work, XMLFile)).Descendants(af + "fact").ToArray()
        Assert.Equal({"1", "2", "3"}, facts.Select(Function(f) f.Element(af + "ID").Value))
        Assert.Equal("12345678964", facts(0).Element(af + "mszReceiver").Element(prsn + "SNILS").Value)
        Assert.Equal("98765432183", facts(0).Element(af + "reasonPersons").Element(prsn + "prsnInfo").Element(prsn + "SNILS").Value)
        Assert.Equal("2023-03-15", facts(0).Element(af + "decision_date").Value)
        ' The sheet's 1500.5 is written with two decimals.
        Assert.Equal("1500.50", facts(0).Descendants(af + "monetary_form").Single().Value)
        Assert.Equal("01223344586", facts(1).Element(af + "mszReceiver").Element(prsn + "SNILS").Value)
        ' Fact 2 has no Reason rows, so reasonPersons is absent.
        Assert.Null(facts(1).Element(af + "reasonPersons"))
        Assert.Equal("3.00", facts(1).Descendants(af + "natural_form").Single().Element(af + "amount").Value)
        Dim service As XElement = facts(2).Descendants(af + "serviceForm").Single()
        Assert.Equal({"Уборка квартиры", "123456.78"}, {service.Element(af + "content").Value, service.Element(af + "equivalentAmount").Value})
        Assert.EndsWith("XML-файл ""0150_10.06.S_001.xml"" проверен на корректность", window.txtLog.Text)
    End Sub

    <Fact>
    Public Sub APackageThatLacksARequiredElementOrIsNotWellFormedFails()
        Dim strName As String = Path.Combine(Work, "bad.xml")
        File.WriteAllText(strName, "<data xmlns=""urn://egisso-ru/msg/10.06.S/1.0.2"" xmlns:pac=""urn://egisso-ru/types/package-RAF/1.0.3"">" &
            vbLf & "<pac:package><pac:packageID>1</pac:packageID></pac:package></data>")
        strLog = ""
        XMLValidate(strName)
        Assert.Contains("В строке 2:", strLog)
        Assert.EndsWith("не прошел проверку", strLog)

        ' An unclosed root is not well-formed XML, and that failure is logged as well.
        File.WriteAllText(strName, "<data xmlns=""urn://egisso-ru/msg/10.06.S/1.0.2"">")
        strLog = ""
        XMLValidate(strName)
        Assert.EndsWith("не прошел проверку", strLog)
    End Sub

    <Fact>
    Public Sub AMissingSchemaFolderIsLogged()
        ' Builds a fresh tree with XSD\schemas\smev3 but no XSD\schemas\egisso, and a work folder
        ' beside XSD, laid out as Enter arranges it.
        Dim top As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(top, "XSD", "schemas", "smev3"))
        Directory.CreateDirectory(Path.Combine(top, "work"))
        Directory.SetCurrentDirectory(Path.Combine(top, "work"))
        strLog = ""
        ' none.xml doesn't exist, yet the log still ends with the missing folder's path.
        XMLValidate("none.xml")
        ' The folder is restored before asserting, so a failed assertion cannot leave later tests
        ' in the temp tree.
        Directory.SetCurrentDirectory(Work)
        Assert.EndsWith("schemas\egisso""", strLog)
        Assert.Contains("Отсутствует каталог", strLog)
    End Sub

    <Fact>
    Public Sub CheckThreadStateIsTrueOnlyWhileAJobThreadRuns()
        ' CheckThreadState reads the default frmMain of My.Forms, not an instance made with New,
        ' so the thread must be placed there.
        Dim forms = FactNaznLMSZ.My.MyProject.Forms
        Assert.False(CheckThreadState())
        Dim release As New Threading.ManualResetEvent(False)
        ' The thread waits on the event, so it stays alive until release.Set is called.
        forms.frmMain.trdLMSZ = New Threading.Thread(Sub() release.WaitOne())
        forms.frmMain.trdLMSZ.Start()
        Assert.True(CheckThreadState())
        release.Set()
        ' Join ensures the thread has ended before the next check.
        forms.frmMain.trdLMSZ.Join()
        Assert.False(CheckThreadState())
    End Sub

    <Fact>
    Public Sub FlushMemory2CollectsWhatNothingHolds()
        ' Made on a thread that has ended, so that no stack still points at it.
        Dim weak As WeakReference = Nothing
        Dim job As New Threading.Thread(Sub() weak = New WeakReference(New Byte(1000) {}))
        job.Start()
        job.Join()
        ' The test passes only if FlushMemory2 runs a collection that reaches this array.
        FlushMemory2()
        Assert.False(weak.IsAlive)
    End Sub
End Class
