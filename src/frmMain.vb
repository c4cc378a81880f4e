Imports System.IO
Imports System.Xml

Public Class frmMain
    ' The job threads exist from the start, so that CheckThreadState can read them; each job gets a new one.
    Public trdExport, trdDePers, trdLMSZ As New Threading.Thread(Sub() Return)
    ' Moves the bar of the window on screen: the modules call this from the job threads, where frmMain is another instance.
    Public Shared Sub SetPBValue(ByVal value As Integer)
        For Each window As frmMain In Application.OpenForms.OfType(Of frmMain)()
            window.Invoke(New MethodInvoker(Sub() window.pbMain.Value = value))
        Next
    End Sub

    ''' <summary>
    ''' Re-enters itself through Invoke when called off the UI thread, so the text box is written
    ''' only on its own thread. The text replaces what is shown rather than adding to it.
    ''' </summary>
    Private Sub ShowLog(ByVal text As String)
        If txtLog.InvokeRequired Then
            txtLog.Invoke(New Action(Of String)(AddressOf ShowLog), text)
        Else
            txtLog.Text = text
        End If
    End Sub

    Private Sub btnLMSZ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLMSZ.Click
        ' A new job is refused while CheckThreadState reports a running job thread.
        If CheckThreadState() Then
            MsgBox("Дождитесь завершения выполняемой операции", vbExclamation)
            Exit Sub
        End If
        ' A new thread is needed for each run because a Thread can be started only once. The field
        ' keeps it so that CheckThreadState can see it.
        trdLMSZ = New Threading.Thread(AddressOf LoadLMSZ)
        trdLMSZ.Start()
    End Sub

    ''' <summary>
    ''' Loads each sheet of EGISSO.xlsx that the workbook holds into dbEGISSO.db3.
    ''' </summary>
    Friend Sub LoadLMSZ()
        Try
            CreateTables()
            ' The order is fixed. Each name both chooses the importer and is passed on as the
            ' sheet to read, and sheets absent from the workbook are skipped.
            For Each tableName As String In {"LMSZ", "KMSZ", "DictMSZ", "OKTMO", "OKSM", "OSZCODE"}
                If blnTableinXLSX(tableName) Then
                    Select Case tableName
                        ' LMSZ and KMSZ share one importer, which is told by the sheet name which
                        ' one it is loading.
                        Case "LMSZ", "KMSZ" : EGISSO2DB(tableName)
                        Case "DictMSZ" : ImportDictMSZ(tableName)
                        Case "OKTMO" : ImportOKTMO(tableName)
                        Case "OKSM" : ImportOKSM(tableName)
                        Case "OSZCODE" : ImportOSZCODE(tableName)
                    End Select
                End If
            Next
        Catch ex As Exception
            MsgBox("Ошибка: " & ex.Message, vbCritical)
        End Try
        ' Runs after success and failure alike, followed by the status line.
        FlushMemory2()
        ShowLog("Загрузка справочников завершена")
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        If CheckThreadState() Then
            MsgBox("Дождитесь завершения выполняемой операции", vbExclamation)
            Exit Sub
        End If
        ' The dialog runs on the UI thread before the job starts, and the thread is handed only
        ' the chosen file name.
        If ofdXLSX.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim fileName As String = ofdXLSX.FileName
        ' Files that are not workbooks are turned away before a thread is spent on them. A text
        ' file renamed to .xlsx fails here.
        If Not checkXLSX(fileName) Then
            MsgBox("Файл " & Chr(34) & fileName & Chr(34) & " не является книгой Excel", vbExclamation)
            Exit Sub
        End If
        ' Tells Date4Str that dates come from an Excel file. A bare number such as 45000 is then
        ' read as a serial date, giving 2023-03-15; with the flag False, that cell yields an empty
        ' string.
        blnXls = True
        ' The lambda captures the local fileName, so the thread keeps this value even if the
        ' dialog is used again.
        trdExport = New Threading.Thread(Sub() ExportXML(fileName))
        trdExport.Start()
    End Sub

    ''' <summary>
    ''' Writes the facts of the workbook as one package beside it, then checks it against the schemas.
    ''' </summary>
    Friend Sub ExportXML(ByVal fileName As String)
        ' strLog gathers every message of this run. The normalizers and XMLValidate append to it,
        ' and ShowLog shows it once at the end.
        strLog = ""
        Try
            Dim dsFacts As DataSet
            ' The stream is released also when the workbook can't be read.
            Using fStream As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read)
                Dim xlsR As Excel.IExcelDataReader = Excel.ExcelReaderFactory.CreateOpenXmlReader(fStream)
                ' The first row holds the captions, so data starts at sheet row 2, which is why
                ' the row numbers passed below are i + 2.
                xlsR.IsFirstRowAsColumnNames = True
                ' Each sheet becomes a DataTable named after it, with every cell as text and empty
                ' cells as "". A missing sheet leaves its table Nothing, so the code below throws
                ' and the Catch reports it.
                dsFacts = xlsR.AsDataSet()
                xlsR.Close()
            End Using
            Dim dtFact As DataTable = dsFacts.Tables("Fact")
            Dim dtReceiver As DataTable = dsFacts.Tables("Receiver")
            Dim dtReason As DataTable = dsFacts.Tables("Reason")

            ' Fact rows are rewritten in place before writing. Problems found are only logged, so
            ' the package is still written.
            For i As Integer = 0 To dtFact.Rows.Count - 1
                NormalizeFact(dtFact.Rows(i), i + 2)
            Next
            ' Receiver and Reason share one column layout, so one normalizer serves both and names
            ' the sheet in its messages.
            For Each dt As DataTable In {dtReceiver, dtReason}
                For i As Integer = 0 To dt.Rows.Count - 1
                    NormalizePerson(dt.Rows(i), i + 2, dt.TableName)
                Next
            Next

            ' Finds the first free name beside the workbook from the OSZ code of the first fact
            ' row and a three-digit counter. For example, 0150_10.06.S_001.xml is taken first,
            ' then _002 if that file exists. An empty Fact sheet makes Rows(0) throw.
            Dim n As Integer = 0
            Dim strName As String
            Do
                n += 1
                XMLFile = dtFact.Rows(0)(1) & "_10.06.S_" & n.ToString("000") & ".xml"
                strName = Path.Combine(Path.GetDirectoryName(fileName), XMLFile)
            Loop While File.Exists(strName)

            Dim myXML As New XmlTextWriter(strName, System.Text.Encoding.UTF8)
            myXML.Formatting = Formatting.Indented
            myXML.WriteStartDocument()
            ' AddPackage writes the root and the package header and leaves them open, so every
            ' fact lands inside them.
            AddPackage(myXML)
            For Each mRow As DataRow In dtFact.Rows
                myXML.WriteStartElement("af:fact")
                myXML.WriteElementString("af:ID", mRow(0))
                myXML.WriteElementString("af:OSZCode", mRow(1))
                ' Matches on the first column, the fact ID, compared as text. Only the first
                ' Receiver row with that ID is used, and a fact without one gets no mszReceiver
                ' element.
                Dim receiver As DataRow = dtReceiver.Select().FirstOrDefault(Function(r) r(0) = mRow(0))
                If receiver IsNot Nothing Then
                    myXML.WriteStartElement("af:mszReceiver")
                    AddReceiver(myXML, receiver)
                    myXML.WriteEndElement()
                End If
                ' Every Reason row with the fact's ID is kept, in sheet order, under one
                ' reasonPersons element. If there are none, the element is left out.
                Dim reasons() As DataRow = dtReason.Select().Where(Function(r) r(0) = mRow(0)).ToArray()
                If reasons.Length > 0 Then
                    myXML.WriteStartElement("af:reasonPersons")
                    AddReason(myXML, reasons)
                    myXML.WriteEndElement()
                End If
                ' The af:fact element opened above is not closed in this loop, so closing it is
                ' left to AddFact.
                AddFact(myXML, mRow)
            Next
            ' Closes pac:elements, pac:package and data, which AddPackage opened.
            myXML.WriteEndDocument()
            myXML.Close()

            ' Validation runs on the finished file and only appends to strLog. A package that
            ' fails it stays on disk.
            XMLValidate(strName)
        Catch ex As Exception
            MsgBox("Ошибка: " & ex.Message, vbCritical)
        End Try
        FlushMemory2()
        ShowLog(strLog)
    End Sub

    ' Row is the row's number on its sheet, counting the captions as row 1.
    Private Sub NormalizeFact(ByVal mRow As DataRow, ByVal Row As Integer)
        ' Date columns become yyyy-MM-dd text.
        For Each i As Integer In {4, 5, 6}
            mRow(i) = Date4Str(mRow(i))
        Next
        ' i + 1 passes the sheet's 1-based column, so index 9 is logged as column 10, matching
        ' what a user sees.
        For Each i As Integer In {9, 10, 15, 16, 21, 22, 27}
            mRow(i) = retamount(mRow(i), Row, i + 1)
        Next
        For Each i As Integer In {8, 13, 14, 20, 25, 26}
            mRow(i) = strDelvbLf(mRow(i))
        Next
        ' Column 1 is the OSZ code, looked up in the OSZCODE table that LoadLMSZ fills. An unknown
        ' code is only logged.
        If Not blnOSZCode("OSZCODE", mRow(1)) Then
            strLog = strLog & vbCrLf & "В строке " & Row & " код ОСЗ " & mRow(1) & " отсутствует в справочнике OSZCODE"
        End If
        ' Checked against the LMSZ table using both the OSZ code and the value in column 2.
        If Not blnGUID("LMSZ", mRow(1), mRow(2)) Then
            strLog = strLog & vbCrLf & "В строке " & Row & " ЛМСЗ " & mRow(2) & " отсутствует в справочнике LMSZ"
        End If
    End Sub

    Private Sub NormalizePerson(ByVal mRow As DataRow, ByVal Row As Integer, ByVal tableName As String)
        ' The SNILS cell is brought to exactly 11 digits. str4Normal pads on the left with zeros,
        ' for example "12-3" at length 5 gives "00123".
        mRow(1) = str4Normal(strDel4Normal(mRow(1)), 11)
        ' CheckSNILS returns the number with its check digits, for example 123456789 gives
        ' 12345678964. A result that differs from the stored value is logged, but the row is still
        ' exported.
        If Not blnRegExp(mRow(1), "\d{11}") OrElse CheckSNILS(mRow(1)) <> mRow(1) Then
            strLog = strLog & vbCrLf & "В строке " & Row & " листа " & tableName & " СНИЛС " & mRow(1) & " не прошел проверку контрольного числа"
        End If
        For Each i As Integer In {6, 13}
            mRow(i) = Date4Str(mRow(i))
        Next
        For Each i As Integer In {2, 3, 4, 7, 14}
            mRow(i) = strDelvbLf(mRow(i))
        Next
        ' The country code is optional: an empty cell skips the OKSM lookup.
        If Len(mRow(9)) > 0 AndAlso Not blnOKSM("OKSM", mRow(9)) Then
            strLog = strLog & vbCrLf & "В строке " & Row & " листа " & tableName & " код страны " & mRow(9) & " отсутствует в справочнике OKSM"
        End If
    End Sub
End Class
