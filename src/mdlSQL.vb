' Keeps one shared SQLite connection and command for the database file named by baseName, creates
' six tables when they are absent, and refills them from same-named sheets of EGISSO.xlsx in the
' working directory. Each import opens the workbook, filters the sheet rows into a DataTable,
' checks the joined captions of the leading columns against a fixed string, then empties the
' target table and inserts one concatenated INSERT per row through SQLExeQuery. The lookup
' functions reuse the same shared command to test whether a key exists. CreateTables must run
' before any import, since each import only deletes from and inserts into an existing table.
Imports System.IO
Imports System.Text
Imports System.Data.SQLite
Imports Excel
Imports System.Text.RegularExpressions

Module mdlSQL

    ''' <summary>
    ''' A relative file name, so the database is opened in the current working directory and created
    ''' there by SQLite if absent.
    ''' </summary>
    Public baseName As String = "dbEGISSO.db3"
    ''' <summary>
    ''' Shared scratch text, overwritten by CreateTables and by every import loop, so none of these
    ''' routines may run interleaved.
    ''' </summary>
    Dim query As String
    ''' <summary>
    ''' Reset to zero before each insert loop and increased after each row; ImportDictMSZ also
    ''' prints it next to rows that fail the code pattern check.
    ''' </summary>
    Dim Row As Integer

    ''' <summary>
    ''' Built once when the module is first used but not opened; the resulting string is "Data
    ''' Source=dbEGISSO.db3; journal mode=OFF".
    ''' </summary>
    Dim connection As SQLiteConnection = New SQLiteConnection(String.Format("Data Source={0};", baseName) + " journal mode=OFF")
    ''' <summary>
    ''' Placeholder only: checkConnect and every lookup function replace it with a fresh command
    ''' from the connection.
    ''' </summary>
    Dim command As New SQLiteCommand(connection)

    ''' <summary>
    ''' On failure only a message with the file name is shown and the connection stays closed, so
    ''' the caller's next command throws into the caller's own Catch.
    ''' </summary>
    Sub checkConnect()
        Try
            connection.Open()
            command = connection.CreateCommand()
        Catch ex As Exception
            MessageBox.Show("Ошибка подключения к БД: " & baseName & vbCrLf & ex.Message)
        End Try

    End Sub

    Sub SQLExeQuery(ByVal query As String)
        Try
            ' Opens lazily, so no routine here needs an explicit connect first.
            If connection.State = ConnectionState.Closed Then checkConnect()
            command.CommandText = query
            ' Any SQL error, including one caused by a bad value in a row, is shown and swallowed,
            ' so import loops continue with the next row.
            command.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox("Ошибка: " & ex.Message, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Each table is created only when blnTbl reports it absent; blnTbl also answers False on any
    ''' error, which then leads to a CREATE attempt whose error is shown by SQLExeQuery.
    ''' </summary>
    Sub CreateTables()
        If blnTbl("LMSZ") = False Then
            ' Column order here matches the INSERT column list in EGISSO2DB, which fills values by
            ' sheet column position.
            query = "CREATE TABLE [LMSZ] " & _
                "([OSZName] VARCHAR(30)," & _
                "[OSZCode] VARCHAR(4)," & _
                "[GUID] VARCHAR(36)," & _
                "[CODE] VARCHAR(20)," & _
                "[title] VARCHAR(100)," & _
                "[dateEnact] DATE," & _
                "[dateExpiration] DATE," & _
                "[periodicityCode] VARCHAR(2)," & _
                "[codePartKMSZ] VARCHAR(3)," & _
                "[codeMSZ] VARCHAR(4)," & _
                "[codeProvisionForm] VARCHAR(2)," & _
                "[codeLevelNPA] VARCHAR(2)," & _
                "[KBKCode] CHAR(20));"

            SQLExeQuery(query)
        End If

        If blnTbl("KMSZ") = False Then
            query = "CREATE TABLE [KMSZ] " & _
                "([OSZName] VARCHAR(30)," & _
                "[OSZCode] VARCHAR(4)," & _
                "[GUIDKMSZ] VARCHAR(36)," & _
                "[title] VARCHAR(100)," & _
                "[codeCategoryKMSZ] CHAR(8));"

            SQLExeQuery(query)
        End If

        If blnTbl("DictMSZ") = False Then
            query = "CREATE TABLE [DictMSZ] " & _
                "([codeMSZ] CHAR(4)," & _
                "[Title] VARCHAR(100)," & _
                "[codeCategoryKMSZ] CHAR(8)," & _
                "[codeLevelNPA] CHAR(2)," & _
                "[codeFundingSource] CHAR(4)," & _
                "[assignment_info] CHAR(2)," & _
                "[codePartKMSZ] VARCHAR(6));"

            SQLExeQuery(query)
        End If

        If blnTbl("OKTMO") = False Then
            query = "CREATE TABLE [OKTMO] " & _
                "([CodeR] VARCHAR(2)," & _
                "[OKTMO] CHAR(8)," & _
                "[Name] VARCHAR(100)," & _
                "[Description] VARCHAR(40));"

            SQLExeQuery(query)
        End If

        If blnTbl("OKSM") = False Then
            query = "CREATE TABLE [OKSM] " & _
                "([CODE] CHAR(3)," & _
                "[Name] VARCHAR(60)," & _
                "[FullName] VARCHAR(60)," & _
                "[CODE2] CHAR(2)," & _
                "[CODE3] CHAR(3));"

            SQLExeQuery(query)
        End If

        If blnTbl("OSZCODE") = False Then
            query = "CREATE TABLE [OSZCODE] " & _
                "([Name] VARCHAR(10)," & _
                "[OSZCode] CHAR(11)," & _
                "[INN] CHAR(10)," & _
                "[OGRN] CHAR(9)," & _
                "[KPP] CHAR(13)," & _
                "[OSZName] CHAR(3));"

            SQLExeQuery(query)
        End If
    End Sub

    ''' <summary>
    ''' Imports only the LMSZ and KMSZ sheets; any other name still reads and filters the sheet,
    ''' then closes the reader and returns with the database untouched.
    ''' </summary>
    Sub EGISSO2DB(ByVal tableName As String)

        Dim strQ As String = ""
        Dim strHead As String = ""

        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)
        ' Makes the first sheet row the column captions, so the filter below and the header check
        ' both use header texts.
        xlsR.IsFirstRowAsColumnNames = True

        Dim dt As DataTable
        Try
            ' Keeps rows whose OSZCode is non-empty. CopyToDataTable throws when no row matches
            ' and a missing sheet gives a null table; either way the reader is closed and the
            ' exception passes to the caller.
            dt = xlsR.AsDataSet().Tables(tableName).Select("OSZCode <> ''").CopyToDataTable
        Catch
            xlsR.Close()
            Throw
        End Try
        Dim mRow As DataRow
        Dim i, MaxCol As Integer
        Dim strOSZCode As String = ""

        ' MaxCol is both the number of leading columns checked in the header and the number of
        ' values inserted; sheet columns beyond it are ignored.
        If tableName = "LMSZ" Then
            MaxCol = 13
        ElseIf tableName = "KMSZ" Then
            MaxCol = 5
        Else
            xlsR.Close()
            Exit Sub
        End If

        ' Captions are joined with no separator and compared case-sensitively, so the LMSZ sheet
        ' header must read "Guid" exactly, while the table column is GUID.
        For i = 0 To MaxCol - 1
            strHead = strHead & dt.Columns(i).Caption
        Next

        If tableName = "LMSZ" Then
            If strHead <> "OSZNameOSZCodeGuidCODEtitledateEnactdateExpirationperiodicityCodecodePartKMSZcodeMSZcodeProvisionFormcodeLevelNPAKBKCode" Then
                MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
                xlsR.Close()
                Exit Sub
            End If

            ' Reached only after the header matches, so a mismatched sheet leaves the old rows in
            ' place; every old row is removed before inserting, making each import a full replace.
            SQLExeQuery("DELETE FROM LMSZ; VACUUM;")

            strQ = "INSERT INTO LMSZ (OSZName, OSZCode, GUID, CODE, title, dateEnact, dateExpiration, periodicityCode, codePartKMSZ, codeMSZ, codeProvisionForm, codeLevelNPA, KBKCode) VALUES ('"

        ElseIf tableName = "KMSZ" Then
            If strHead <> "OSZNameOSZCodeGUIDKMSZtitlecodeCategoryKMSZ" Then
                MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
                xlsR.Close()
                Exit Sub
            End If

            SQLExeQuery("DELETE FROM KMSZ; VACUUM;")
            strQ = "INSERT INTO KMSZ (OSZName, OSZCode, GUIDKMSZ, title, codeCategoryKMSZ) VALUES ('"
        End If

        ' strOSZCode fills down the first column: it keeps the last value longer than one
        ' character, so sheet values "Dept", "", "X" insert "Dept" three times. If the first row
        ' is short, an empty string is inserted until a longer value appears.
        strOSZCode = ""
        Row = 0

        For Each mRow In dt.Rows
            If Len(mRow(0).ToString) > 1 Then strOSZCode = mRow(0)

            ' Builds the value list as the first value, then columns 1 to MaxCol-2 each after "',
            ' '", then the last column and "');". For KMSZ, MaxCol 5 gives exactly five quoted
            ' values.
            query = strQ & SQLStr(strOSZCode)
            For i = 1 To MaxCol - 2
                query = query & "', '" & SQLStr(mRow(i))
            Next
            query = query & "', '" & SQLStr(mRow(MaxCol - 1)) & "');"

            ' Each row is its own statement, so a failing row is reported and skipped while rows
            ' already inserted stay.
            SQLExeQuery(query)
            Row += 1
        Next

        xlsR.Close()

    End Sub

    ''' <summary>
    ''' Keeps rows where any column except codeMSZ is non-empty, ordered by the sheet's Code column,
    ''' then fills blanks from earlier rows before inserting seven values per row.
    ''' </summary>
    Sub ImportDictMSZ(ByVal tableName As String)
        Dim strQ As String = ""
        Dim MaxCol As Integer = 7
        Dim strHead As String = ""

        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)
        xlsR.IsFirstRowAsColumnNames = True

        Dim rowFilter As String = "Title <> '' or codeCategoryKMSZ <> '' or codeLevelNPA <> '' or codeFundingSource <> '' or " & _
            "assignment_info <> '' or codePartKMSZ <> ''"

        Dim dt As DataTable
        Try
            dt = xlsR.AsDataSet().Tables(tableName).Select(rowFilter, "Code").CopyToDataTable
        Catch
            xlsR.Close()
            Throw
        End Try
        Dim mRowT As DataRow
        Dim i As Integer

        For i = 0 To MaxCol - 1
            strHead = strHead & dt.Columns(i).Caption
        Next
        If strHead <> "codeMSZTitlecodeCategoryKMSZcodeLevelNPAcodeFundingSourceassignment_infocodePartKMSZ" Then
            MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
            xlsR.Close()
            Exit Sub
        End If

        SQLExeQuery("DELETE FROM DictMSZ; VACUUM;")
        strQ = "INSERT INTO DictMSZ (codeMSZ, Title, codeCategoryKMSZ, codeLevelNPA, codeFundingSource, assignment_info, codePartKMSZ) VALUES ('"
        Row = 0

        ' mRowT is the first filtered row itself, not a copy, so carrying values forward also
        ' rewrites that row; on the first pass mRow and mRowT are the same row.
        mRowT = dt.Rows(0) 'строка, на случай пустой ячейки в которой продолжаем строку запроса в следующий insert

        For Each mRow As DataRow In dt.Rows
            ' For each of the seven columns, a value of one character or less is replaced by the
            ' last longer value, and a longer value becomes the new carried value; after "0101" a
            ' blank codeMSZ cell also gets "0101".
            If Len(mRow(0).ToString) > 1 Then mRowT(0) = mRow(0) Else mRow(0) = mRowT(0)
            If Len(mRow(1).ToString) > 1 Then mRowT(1) = mRow(1) Else mRow(1) = mRowT(1)

            If Len(mRow(2).ToString) > 1 Then mRowT(2) = mRow(2) Else mRow(2) = mRowT(2)
            ' The character class removes every "(", ":" and ")", so "(01:02)" becomes "0102"
            ' before the pattern check and the insert.
            mRow(2) = Text.RegularExpressions.Regex.Replace(mRow(2), "[(:)]", "")

            If Len(mRow(3).ToString) > 1 Then mRowT(3) = mRow(3) Else mRow(3) = mRowT(3)

            If Len(mRow(4).ToString) > 1 Then mRowT(4) = mRow(4) Else mRow(4) = mRowT(4)

            If Len(mRow(5).ToString) > 1 Then mRowT(5) = mRow(5) Else mRow(5) = mRowT(5)

            If Len(mRow(6).ToString) > 1 Then mRowT(6) = mRow(6) Else mRow(6) = mRowT(6)

            ' The pattern is not anchored, so it passes when four two-digit groups separated by
            ' whitespace occur anywhere, such as "01 02 03 04". A failing row is only printed to
            ' debug output with column 7 and Row, and is still inserted.
            If blnRegExp(mRow(2).ToString, "\d{2}\s\d{2}\s\d{2}\s\d{2}") = False Then
                Debug.Print(mRow(7) & "; " + CStr(Row))
            End If

            query = strQ & SQLStr(mRow(0))
            For i = 1 To MaxCol - 2
                query = query & "', '" & SQLStr(mRow(i))
            Next
            query = query & "', '" & SQLStr(mRow(MaxCol - 1)) & "')"

            SQLExeQuery(query)

            Row += 1

        Next


        xlsR.Close()
        ' Reached only on the normal path; the header-mismatch exit returns without this call.
        frmMain.SetPBValue(0)
    End Sub

    ''' <summary>
    ''' Loads four columns from rows with a non-empty CodeR, ordered by CodeR, replacing the whole
    ''' OKTMO table.
    ''' </summary>
    Sub ImportOKTMO(ByVal tableName As String)
        Dim strQ As String = ""
        Dim MaxCol As Integer = 4
        Dim strHead As String = ""

        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)
        xlsR.IsFirstRowAsColumnNames = True

        Dim dt As DataTable
        Try
            dt = xlsR.AsDataSet().Tables(tableName).Select("CodeR <> ''", "CodeR").CopyToDataTable
        Catch
            xlsR.Close()
            Throw
        End Try
        Dim i As Integer

        For i = 0 To MaxCol - 1
            strHead = strHead & dt.Columns(i).Caption
        Next
        If strHead <> "CodeROKTMONameDescription" Then
            MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
            xlsR.Close()
            Exit Sub
        End If

        SQLExeQuery("DELETE FROM OKTMO; VACUUM;")
        strQ = "INSERT INTO OKTMO(CodeR, OKTMO, Name, Description) VALUES ('"
        Row = 0

        For Each mRow As DataRow In dt.Rows

            query = strQ & SQLStr(mRow(0))
            For i = 1 To MaxCol - 2
                query = query & "', '" & SQLStr(mRow(i))
            Next
            query = query & "', '" & SQLStr(mRow(MaxCol - 1)) & "');"

            SQLExeQuery(query)
            Row += 1
        Next

        xlsR.Close()
        frmMain.SetPBValue(0)
    End Sub

    ''' <summary>
    ''' Loads five columns from rows with a non-empty CODE, ordered by CODE, replacing the whole
    ''' OKSM table.
    ''' </summary>
    Sub ImportOKSM(ByVal tableName As String)
        Dim strQ As String = ""
        Dim MaxCol As Integer = 5
        Dim strHead As String = ""

        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)
        xlsR.IsFirstRowAsColumnNames = True

        Dim dt As DataTable
        Try
            dt = xlsR.AsDataSet().Tables(tableName).Select("CODE <> ''", "CODE").CopyToDataTable
        Catch
            xlsR.Close()
            Throw
        End Try
        Dim i As Integer

        For i = 0 To MaxCol - 1
            strHead = strHead & dt.Columns(i).Caption
        Next
        If strHead <> "CodeNameFullNameCODE2CODE3" Then
            MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
            xlsR.Close()
            Exit Sub
        End If

        SQLExeQuery("DELETE FROM OKSM; VACUUM;")
        strQ = "INSERT INTO OKSM(CODE, Name, FullName, CODE2, CODE3) VALUES ('"
        Row = 0

        For Each mRow As DataRow In dt.Rows

            query = strQ & SQLStr(mRow(0))
            For i = 1 To MaxCol - 2
                ' The middle values are quoted with a direct quote-doubling replace instead of
                ' SQLStr; for string cells the result is the same.
                query = query & "', '" & RegularExpressions.Regex.Replace(mRow(i).ToString, "'", "''")
            Next
            query = query & "', '" & SQLStr(mRow(MaxCol - 1)) & "');"

            SQLExeQuery(query)
            Row += 1
        Next

        xlsR.Close()
        frmMain.SetPBValue(0)
    End Sub


    ''' <summary>
    ''' Loads six columns from rows with a non-empty OSZCode, ordered by OSZCode, replacing the
    ''' whole OSZCODE table.
    ''' </summary>
    Sub ImportOSZCODE(ByVal tableName As String)
        Dim strQ As String = ""
        Dim MaxCol As Integer = 6
        Dim strHead As String = ""

        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)
        xlsR.IsFirstRowAsColumnNames = True

        Dim dt As DataTable
        Try
            dt = xlsR.AsDataSet().Tables(tableName).Select("OSZCode <> ''", "OSZCode").CopyToDataTable
        Catch
            xlsR.Close()
            Throw
        End Try
        Dim i As Integer

        For i = 0 To MaxCol - 1
            strHead = strHead & dt.Columns(i).Caption
        Next
        If strHead <> "NameOSZCodeINNOGRNKPPOSZName" Then
            MsgBox("Структура таблицы " & Chr(34) & tableName & Chr(34) & " не соответствует шаблону", vbExclamation)
            xlsR.Close()
            Exit Sub
        End If

        SQLExeQuery("DELETE FROM OSZCODE; VACUUM;")
        strQ = "INSERT INTO OSZCODE(Name, OSZCode, INN, OGRN, KPP, OSZName) VALUES ('"
        Row = 0

        For Each mRow As DataRow In dt.Rows

            query = strQ & SQLStr(mRow(0))
            For i = 1 To MaxCol - 2
                query = query & "', '" & RegularExpressions.Regex.Replace(mRow(i).ToString, "'", "''")
            Next
            query = query & "', '" & SQLStr(mRow(MaxCol - 1)) & "');"

            SQLExeQuery(query)
            Row += 1
        Next

        xlsR.Close()
        frmMain.SetPBValue(0)
    End Sub

    ''' <summary>
    ''' Looks the name up in sqlite_master, so any schema object of that name counts; any error,
    ''' including a failed connection, yields False.
    ''' </summary>
    Function blnTbl(ByVal tableName As String) As Boolean
        Try
            If connection.State = ConnectionState.Closed Then checkConnect()
            ' Replaces the shared command, which SQLExeQuery then keeps using.
            command = connection.CreateCommand
            command.CommandText = "SELECT * FROM sqlite_master WHERE Name = '" & SQLStr(tableName) & "'"
            Dim reader = command.ExecuteReader
            blnTbl = reader.HasRows
            reader.Close()

        Catch
            blnTbl = False
        End Try

        Return blnTbl
    End Function

    ''' <summary>
    ''' Loads the whole workbook into a DataSet just to compare sheet names, ignoring case through
    ''' UCase.
    ''' </summary>
    Function blnTableinXLSX(ByVal TableName As String) As Boolean
        Dim fStream As FileStream = File.Open("EGISSO.xlsx", FileMode.Open, FileAccess.Read)
        Dim xlsR As Excel.IExcelDataReader
        xlsR = ExcelReaderFactory.CreateOpenXmlReader(fStream)

        For Each table As DataTable In xlsR.AsDataSet.Tables
            If UCase(table.TableName) = UCase(TableName) Then
                xlsR.Close()
                Return True
            End If
        Next

        xlsR.Close()

        Return False
    End Function

    ''' <summary>
    ''' True when tableName has at least one row with the given OSZCode; errors give False.
    ''' tableName is placed into the SQL as is, so it must be a plain existing table name.
    ''' </summary>
    Function blnGUID(ByVal tableName As String, ByVal OSZCode As String, ByVal GUID As String) As Boolean
        Try
            If connection.State = ConnectionState.Closed Then checkConnect()
            command = connection.CreateCommand
            command.CommandText = "SELECT * FROM " & tableName & " WHERE OSZCode = '" & SQLStr(OSZCode) & "'"
            Dim reader = command.ExecuteReader
            blnGUID = reader.HasRows
            reader.Close()

        Catch
            blnGUID = False
        End Try

        Return blnGUID
    End Function

    ''' <summary>
    ''' True when tableName holds a row whose CODE equals OKSMCode; errors give False, the same as
    ''' not found.
    ''' </summary>
    Function blnOKSM(ByVal tableName As String, ByVal OKSMCode As String) As Boolean
        Try
            If connection.State = ConnectionState.Closed Then checkConnect()
            command = connection.CreateCommand
            command.CommandText = "SELECT * FROM " & tableName & " WHERE CODE = '" & SQLStr(OKSMCode) & "'"
            Dim reader = command.ExecuteReader
            blnOKSM = reader.HasRows
            reader.Close()

        Catch
            blnOKSM = False
        End Try

        Return blnOKSM
    End Function

    ''' <summary>
    ''' True when tableName holds a row whose OSZCode matches; errors give False, the same as not
    ''' found.
    ''' </summary>
    Function blnOSZCode(ByVal tableName As String, ByVal OSZCode As String) As Boolean
        Try
            If connection.State = ConnectionState.Closed Then checkConnect()
            command = connection.CreateCommand
            command.CommandText = "SELECT * FROM " & tableName & " WHERE OSZCode = '" & SQLStr(OSZCode) & "'"
            Dim reader = command.ExecuteReader
            blnOSZCode = reader.HasRows
            reader.Close()

        Catch
            blnOSZCode = False
        End Try

        Return blnOSZCode
    End Function

    'значение для вставки в строковый литерал SQL (кавычки удваиваются)
    Function SQLStr(ByVal value As Object) As String
        ' Concatenating with "" turns Nothing into an empty string; O'Brien becomes O''Brien,
        ' which fits between the single quotes the callers place around it.
        Dim strValue As String = value & ""
        Return strValue.Replace("'", "''")
    End Function

End Module
