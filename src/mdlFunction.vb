''' <summary>
''' Shared helpers for normalising and checking imported spreadsheet values, such as dates, digit
''' strings, amounts and SNILS check digits, and for sniffing a file's format. checkXLSX sets the
''' module flags blnLibre and blnOpenOffice from the file's first line; Date4Str reads blnXls and
''' blnLibre later, so a file must be checked before its dates are converted. retamount reports
''' problems by appending to the shared strLog.
''' </summary>
Module mdlFunction
    Public blnXls As Boolean
    Public blnLibre As Boolean
    Public blnOpenOffice As Boolean
    Public chkNum As Integer


    Public Function Date4Str(ByVal str As String) As String
        Dim dteResult As Date
        ' A whole number from Excel or Libre input is taken as an OLE Automation serial date; for
        ' example, 1 gives 1899-12-31. Because And does not short-circuit, TryParse always runs
        ' and overwrites chkNum.
        If Integer.TryParse(str, chkNum) And (blnXls Or blnLibre) Then
            dteResult = Date.FromOADate(str)
            str = dteResult.ToString
        End If
        ' Text that IsDate rejects, including empty text, becomes an empty string.
        If Len(str) > 0 And IsDate(str) Then
            dteResult = CDate(str)
            Return dteResult.ToString("yyyy-MM-dd")
        Else
            Return ""
        End If
    End Function

    Public Function blnRegExp(ByVal str As String, ByVal strRegExp As String) As Boolean
        If Len(str) < 1 Then
            Return False
        Else
            ' The added anchors make the whole string match, not just a substring. Empty input
            ' never reaches the regex.
            Dim reg As New System.Text.RegularExpressions.Regex("^" + strRegExp + "$")
            Return reg.IsMatch(str)
        End If
    End Function

    Public Function strDelvbLf(ByVal str As String) As String
        If Len(str) > 0 Then
            ' Only CR+LF pairs are removed, and each run of spaces collapses to one space.
            Return System.Text.RegularExpressions.Regex.Replace(Trim(str).Replace(vbCrLf, ""), "[ ]+", " ")
        Else
            Return ""
        End If
    End Function

    Public Function strDel4Normal(ByVal str As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(str, "[\s\-.]", "")
    End Function

    Public Function str4Normal(ByVal str As String, ByVal Lng As Integer) As String
        If Len(str) < 1 Then
            Return ""
        Else
            str = System.Text.RegularExpressions.Regex.Replace(str, "[\s\-.]", "")
            ' The value is zero-padded and then its rightmost Lng characters are kept, so "12-3"
            ' with 5 gives "00123" and longer input is cut from the left.
            Return Microsoft.VisualBasic.Right(New String("0", Lng) + str, Lng)
        End If
    End Function

    Public Function retamount(ByVal stramount As String, ByVal Row As Integer, ByVal Col As Integer) As String
        Dim wsdbl As Double
        Dim wstr As String
        ' Negative amounts are still formatted but are logged. Unparseable non-empty text is
        ' logged and returned unchanged.
        If Double.TryParse(stramount, wsdbl) Then
            wstr = wsdbl.ToString("0.00")
            If wsdbl < 0 Then
                strLog = strLog & vbCrLf & "В строке " & Row & " столбца " & Col & " (amount) значение не соответствует шаблону"
            End If
        Else
            wstr = stramount
            If Len(wstr) > 0 Then
                strLog = strLog & vbCrLf & "В строке " & Row & " столбца " & Col & " (amount) значение не соответствует шаблону"
            End If
        End If
        Return wstr
    End Function

    Public Function checkXLSX(ByVal fileName As String) As Boolean
        Try
            blnLibre = False
            blnOpenOffice = False
            ' The first line of the file is matched against fixed byte patterns. An empty file
            ' makes ReadLine return Nothing, IsMatch throws, and the Catch returns False.
            Using wsFile As New System.IO.StreamReader(fileName, System.Text.Encoding.GetEncoding(1251))
                Dim wsStr As String = wsFile.ReadLine()
                If fileName.EndsWith(".xlsx") Then
                    If System.Text.RegularExpressions.Regex.IsMatch(wsStr, "PK[\s\S]*\[Content_Types\].xml[\s\S]*") Then
                        checkXLSX = True
                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(wsStr, "PK[\s\S]*rels/.rels[\s\S]*") Then
                        checkXLSX = True
                        blnLibre = True
                    End If
                ElseIf fileName.EndsWith(".xls") Then
                    checkXLSX = System.Text.RegularExpressions.Regex.IsMatch(wsStr, "РП[\s\S]*(?!\[Content_Types\].xml)[\s\S]*")
                    blnOpenOffice = System.Text.RegularExpressions.Regex.IsMatch(wsStr, "РП[\s\S]*;\x00\x03\x00юя[\s\S]*")
                Else
                    checkXLSX = False
                End If
            End Using
            Return checkXLSX
        Catch ex As Exception
            Diagnostics.Debug.Print(ex.Message)
            checkXLSX = False
        End Try
    End Function

    Public Function CheckSNILS(ByVal str As String) As String
        If str.Length < 9 Then
            Return ""
        End If
        Dim chksum As Integer = 0
        For i As Integer = 1 To 9
            ' The first nine digits are weighted 9 down to 1. For 123456789 the sum is 165, and
            ' 165 Mod 101 gives 64, so the result is 12345678964. A sum of 100 pads to "100",
            ' which keeps "00". A non-digit character throws.
            chksum = chksum + CDbl(str.Substring(i - 1, 1)) * (10 - i)
        Next
        Return str.Substring(0, 9) & str4Normal(chksum Mod 101, 2)
    End Function

    Public Function CheckThreadState() As Boolean
        ' The result is True when any of the three threads is neither unstarted nor stopped,
        ' meaning that thread is still running or blocked.
        If (frmMain.trdExport.ThreadState And (Threading.ThreadState.Unstarted Or Threading.ThreadState.Stopped)) = 0 Or _
            (frmMain.trdDePers.ThreadState And (Threading.ThreadState.Unstarted Or Threading.ThreadState.Stopped)) = 0 Or _
            (frmMain.trdLMSZ.ThreadState And (Threading.ThreadState.Unstarted Or Threading.ThreadState.Stopped)) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
End Module
