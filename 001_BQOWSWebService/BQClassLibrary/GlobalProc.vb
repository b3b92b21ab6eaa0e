Imports System.IO
Imports System.Text

Public Enum QueryType
    QueryString = 0
    StoredProcedure = 1
End Enum

Public Enum UsingDataSet
    UseDataSet = 0
    UseSENTable = 1
End Enum

' Shared helpers of the web service: settings (INI file and data file), security strings, web users, RTF memos,
' attachments and plain data-table reads.
Public Module GlobalProc

    ' Row cap of the list reads (TOP n); 0 = no cap.
    Public maxNumberOfRecords As Integer

    ' Security strings are flags between pipes ("|1|1|0|"), an empty slot counting as 1.
    ' Time entry (8) and expense log (10): 0 use, 1 change, 2 add, 3 delete, 4 print, 5 apply employee control.
    Public Const SEC_USE As Integer = 0
    Public Const SEC_EMPLOYEECONTROL As Integer = 5

    ' Reads key of [section] from an INI file (the GetPrivateProfileString rules: names without case, "" when absent).
    Public Function ff_GetSettings(ByVal pSection As String, ByVal pKey As String, ByVal pIniFile As String) As String
        If Not File.Exists(pIniFile) Then Return ""
        Dim inSection As Boolean = False
        For Each rawLine As String In File.ReadAllLines(pIniFile)
            Dim line As String = rawLine.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), pSection, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                Dim eq As Integer = line.IndexOf("=")
                If String.Equals(line.Substring(0, eq).Trim(), pKey, StringComparison.OrdinalIgnoreCase) Then
                    Dim value As String = line.Substring(eq + 1).Trim()
                    If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
                    Return value
                End If
            End If
        Next
        Return ""
    End Function

    ' Security is on when the data file's Miscellaneous.SecurityOn is set (-1).
    Public Function CheckIsSecurityOn(ByVal cn As SqlConnection) As Boolean
        Dim cm As New SqlCommand("SELECT SecurityOn FROM Miscellaneous", cn)
        Dim value As Object = cm.ExecuteScalar()
        Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CInt(value) <> 0
    End Function

    Public Function getTimeEntrySecurity(ByVal pEmployeeID As String, ByVal cn As SqlConnection) As String
        Return GetModuleSecurity(8, pEmployeeID, cn)
    End Function

    Public Function getExpenseLogSecurity(ByVal pEmployeeID As String, ByVal cn As SqlConnection) As String
        Return GetModuleSecurity(10, pEmployeeID, cn)
    End Function

    ' The rights of a module when security is off: everything allowed, no employee control.
    Public Function getDefaultSecuritySettings(ByVal pModuleID As Integer) As String
        Return "|1|1|1|1|1|0|"
    End Function

    ' The employee's security string of a module (SecurityTable); a user without a row has no rights.
    Private Function GetModuleSecurity(ByVal pModuleID As Integer, ByVal pEmployeeID As String, ByVal cn As SqlConnection) As String
        Dim cm As New SqlCommand("SELECT Settings FROM SecurityTable WHERE ModuleID=@ModuleID AND EmployeeID=@EmployeeID", cn)
        cm.Parameters.AddWithValue("@ModuleID", pModuleID)
        cm.Parameters.AddWithValue("@EmployeeID", If(pEmployeeID, ""))
        Dim value As Object = cm.ExecuteScalar()
        If value Is Nothing OrElse IsDBNull(value) Then Return "|0|0|0|0|0|1|"
        Return CStr(value)
    End Function

    ' True when flag pPosition of a security string is allowed (an empty or missing slot counts as allowed).
    Public Function SecurityFlag(ByVal pSecurity As String, ByVal pPosition As Integer) As Boolean
        Dim flags As String() = If(pSecurity, "").Trim("|"c).Split("|"c)
        Return pPosition >= flags.Length OrElse flags(pPosition).Trim() = "" OrElse flags(pPosition).Trim() = "1"
    End Function

    ' A user may work on the web when his Employee record exists, is active and is marked for web use.
    Public Function IsWebUser(ByVal pUserID As String, ByVal pProdCode As String, ByRef pMessage As String, ByVal cn As SqlConnection) As Boolean
        Dim dt As DataTable = GetEmployeeRow(pUserID, cn)
        If dt.Rows.Count = 0 Then
            pMessage = "Invalid User ID."
            Return False
        End If
        Dim row As DataRow = dt.Rows(0)
        If Not IsDBNull(row("Status")) AndAlso Not String.Equals(CStr(row("Status")), "Active", StringComparison.OrdinalIgnoreCase) Then
            pMessage = "This user is inactive."
            Return False
        End If
        If IsDBNull(row("IsWebUser")) OrElse CInt(row("IsWebUser")) = 0 Then
            pMessage = "This user is not allowed to use the web."
            Return False
        End If
        Return True
    End Function

    ' The password is kept as plain text in Employee.EmpPassword and compared exactly (case-sensitive); NULL is "".
    Public Function IsValidBQPassword(ByVal pUserID As String, ByVal pPassword As String, ByRef pMessage As String, ByVal cn As SqlConnection) As Boolean
        Dim dt As DataTable = GetEmployeeRow(pUserID, cn)
        If dt.Rows.Count > 0 AndAlso String.Equals(If(dt.Rows(0)("EmpPassword").ToString(), ""), If(pPassword, ""), StringComparison.Ordinal) Then
            Return True
        End If
        pMessage = "Invalid Password."
        Return False
    End Function

    Private Function GetEmployeeRow(ByVal pUserID As String, ByVal cn As SqlConnection) As DataTable
        Dim cm As New SqlCommand("SELECT Status, IsWebUser, EmpPassword FROM Employee WHERE EmployeeID=@EmployeeID", cn)
        cm.Parameters.AddWithValue("@EmployeeID", If(pUserID, ""))
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter(cm)
        da.Fill(dt)
        Return dt
    End Function

    ' Plain text of an RTF memo; text that is not RTF comes back as it is.
    Public Function CRTF2Text(ByVal pRTF As String) As String
        If pRTF Is Nothing OrElse Not pRTF.TrimStart().StartsWith("{\rtf") Then Return If(pRTF, "")
        Dim sb As New StringBuilder()
        Dim skipDepth As New Stack(Of Boolean)
        Dim skipping As Boolean = False
        Dim i As Integer = 0
        Dim ucSkip As Integer = 0
        While i < pRTF.Length
            Dim c As Char = pRTF(i)
            If c = "{"c Then
                skipDepth.Push(skipping)
                i += 1
                If i + 1 < pRTF.Length AndAlso pRTF(i) = "\"c AndAlso pRTF(i + 1) = "*"c Then skipping = True
            ElseIf c = "}"c Then
                If skipDepth.Count > 0 Then skipping = skipDepth.Pop()
                i += 1
            ElseIf c = "\"c AndAlso i + 1 < pRTF.Length Then
                Dim n As Char = pRTF(i + 1)
                If n = "\"c OrElse n = "{"c OrElse n = "}"c Then
                    If Not skipping Then sb.Append(n)
                    i += 2
                ElseIf n = "'"c AndAlso i + 3 < pRTF.Length Then
                    If Not skipping Then sb.Append(Encoding.GetEncoding(1252).GetString(New Byte() {Convert.ToByte(pRTF.Substring(i + 2, 2), 16)}))
                    i += 4
                ElseIf Char.IsLetter(n) Then
                    Dim j As Integer = i + 1
                    While j < pRTF.Length AndAlso Char.IsLetter(pRTF(j))
                        j += 1
                    End While
                    Dim word As String = pRTF.Substring(i + 1, j - i - 1)
                    Dim k As Integer = j
                    If k < pRTF.Length AndAlso pRTF(k) = "-"c Then k += 1
                    While k < pRTF.Length AndAlso Char.IsDigit(pRTF(k))
                        k += 1
                    End While
                    Dim arg As String = pRTF.Substring(j, k - j)
                    If k < pRTF.Length AndAlso pRTF(k) = " "c Then k += 1
                    Select Case word
                        Case "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer"
                            skipping = True
                        Case "par", "line"
                            If Not skipping Then sb.Append(vbCrLf)
                        Case "tab"
                            If Not skipping Then sb.Append(vbTab)
                        Case "u"
                            If Not skipping Then sb.Append(ChrW(CInt(arg) And &HFFFF))
                            If k < pRTF.Length AndAlso pRTF(k) = "?"c Then k += 1
                    End Select
                    i = k
                Else
                    i += 2
                End If
            ElseIf c = vbCr OrElse c = vbLf Then
                i += 1
            Else
                If Not skipping Then sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString().TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    ' The physical path of an attachment (LinkedFiles.FileURL); "" when there is none.
    Public Function GetAttachementFilePath(ByVal pLinkedFileID As String, ByVal cn As SqlConnection) As String
        Try
            Dim cm As New SqlCommand("SELECT FileURL FROM LinkedFiles WHERE LinkedFileID=@LinkedFileID", cn)
            cm.Parameters.AddWithValue("@LinkedFileID", New Guid(pLinkedFileID))
            Dim value As Object = cm.ExecuteScalar()
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CStr(value)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function gf_GetDataTableSQL(ByVal pSQL As String, ByVal cn As SqlConnection) As DataTable
        Return gf_GetDataTable(cn, pSQL, QueryType.QueryString, 0)
    End Function

    ' Fills a table from SQL text (or a stored procedure), at most pMaxRows rows when pMaxRows > 0.
    Friend Function gf_GetDataTable(ByVal cn As SqlConnection, ByVal pSQL As String, ByVal pQueryType As Short, ByVal pMaxRows As Integer, ByVal ParamArray pParameters As SqlParameter()) As DataTable
        Dim cm As New SqlCommand(pSQL, cn)
        cm.CommandType = If(pQueryType = QueryType.StoredProcedure, CommandType.StoredProcedure, CommandType.Text)
        cm.Parameters.AddRange(pParameters)
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter(cm)
        If pMaxRows > 0 Then
            da.Fill(0, pMaxRows, dt)
        Else
            da.Fill(dt)
        End If
        Return dt
    End Function

    ' Runs a parameterised statement; the number of rows it touched.
    Friend Function gf_Execute(ByVal cn As SqlConnection, ByVal pSQL As String, ByVal pParameters As Dictionary(Of String, Object)) As Integer
        Dim cm As New SqlCommand(pSQL, cn)
        For Each p As KeyValuePair(Of String, Object) In pParameters
            cm.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
        Next
        Return cm.ExecuteNonQuery()
    End Function

    ' A global setting of the data file (Settings row with UserID ''), pDefaultValue when absent.
    Public Function GetSettings(ByVal pParamID As String, ByVal pDefaultValue As String, ByVal cn As SqlConnection) As String
        Dim cm As New SqlCommand("SELECT SettingValue FROM Settings WHERE SettingID=@SettingID AND UserID=''", cn)
        cm.Parameters.AddWithValue("@SettingID", If(pParamID, ""))
        Dim value As Object = cm.ExecuteScalar()
        If value Is Nothing OrElse IsDBNull(value) Then Return pDefaultValue
        Return CStr(value)
    End Function

End Module
