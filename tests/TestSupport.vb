' Helpers shared by the tests: the data file through SqlClient, and a browser that keeps its cookies and posts a
' Web Forms page's own form back.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.RegularExpressions

Public Module Support
    Public ReadOnly Top As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Browser).Assembly.Location), "..", ".."))
    ''' <summary>
    ''' The port comes from BQ_HTTP_PORT and falls back to 8080.
    ''' </summary>
    Public ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("BQ_HTTP_PORT"), "8080")
    Public Const DataFile As String = "BQDATA"

    Public Function ConnStr(Optional catalog As String = DataFile) As String
        ' The port comes from BQ_SQL_PORT and falls back to 1433. With pooling off, every Open is
        ' a fresh login.
        Return "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("BQ_SQL_PORT"), "1433") &
            ";Initial Catalog=" & catalog & ";User ID=bqsa;Password=bqsa;Pooling=false"
    End Function

    ''' <summary>Runs SQL on a data file; values go in as @p0, @p1, …</summary>
    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        Return TableIn(DataFile, sql, values)
    End Function

    Public Function TableIn(catalog As String, sql As String, ParamArray values() As Object) As DataTable
        Using cn As New SqlConnection(ConnStr(catalog)), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                ' AddWithValue with Nothing would leave the parameter without a value, so Nothing
                ' is sent as DBNull.Value.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cn.Open()
            Dim dt As New DataTable
            ' Statements that return no rows are also run through a reader; they yield an empty
            ' table.
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        End Using
    End Function

    Public Sub Exec(sql As String, ParamArray values() As Object)
        ' Exec runs the statement through Table and discards the returned table.
        Table(sql, values)
    End Sub

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Dim dt = Table(sql, values)
        ' Scalar returns Nothing when there is no row, and DBNull when the first cell is null.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>A name no other test uses, for the rows a test makes.</summary>
    Public Function Unique(prefix As String) As String
        ' The result is the prefix plus 8 upper-case hex characters of a new GUID, e.g. "SV"
        ' followed by 8 characters.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function
End Module

''' <summary>An HTTP client that keeps cookies and fills a Web Forms page's form as a browser would.</summary>
Public Class Browser
    ''' <summary>
    ''' Cookies persist across every request made by one Browser, so a session lasts across pages.
    ''' </summary>
    Public Cookies As New CookieContainer
    Public Url As String
    ''' <summary>
    ''' Send overwrites Url, Html and Status after each response, and PostBack builds the next
    ''' request from the first two.
    ''' </summary>
    Public Html As String
    Public Status As Integer

    Public Function [Get](path As String) As String
        Return Send(path, Nothing, Nothing)
    End Function

    ''' <summary>Posts the current page's form back: its inputs as they stand, with the changed fields and the
    ''' clicked button (or __EVENTTARGET) added.</summary>
    Public Function PostBack(changes As Dictionary(Of String, String), Optional button As String = Nothing, Optional eventTarget As String = "") As String
        ' Starts from the fields of the last page received, as its inputs stand.
        Dim f = FormFields(Html)
        f("__EVENTTARGET") = eventTarget
        f("__EVENTARGUMENT") = ""
        For Each kv In changes
            f(kv.Key) = kv.Value
        Next
        ' Only the clicked button is sent, under its name. Its value comes from changes if given,
        ' otherwise the button name itself.
        If button IsNot Nothing Then f(button) = If(changes.ContainsKey(button), changes(button), button)
        ' The action attribute is HTML-decoded so that &amp; in the URL becomes &.
        Dim action = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
        ' An empty action posts back to the current page. A relative action is resolved against
        ' the current Url.
        Dim target = If(action = "", Url, New Uri(New Uri(Url), WebUtility.HtmlDecode(action)).ToString())
        Return Send(target, f, "application/x-www-form-urlencoded")
    End Function

    Public Function Post(path As String, fields As Dictionary(Of String, String)) As String
        Return Send(path, fields, "application/x-www-form-urlencoded")
    End Function

    Public Function Send(path As String, fields As Dictionary(Of String, String), contentType As String, Optional body As String = Nothing) As String
        ' Absolute http URLs are used as given. Paths are appended to BaseUrl.
        Dim req = CType(WebRequest.Create(If(path.StartsWith("http"), path, BaseUrl & path)), HttpWebRequest)
        req.CookieContainer = Cookies
        ' 300000 ms is five minutes.
        req.Timeout = 300000
        ' The request is a POST when fields or a body are given. A body, when present, is sent
        ' instead of the encoded fields.
        If fields IsNot Nothing OrElse body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = contentType
            If body Is Nothing Then
                Dim parts As New List(Of String)
                For Each kv In fields
                    ' Null values are sent as empty strings.
                    parts.Add(Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, "")))
                Next
                body = String.Join("&", parts)
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Dim r As New IO.StreamReader(resp.GetResponseStream())
            Status = CInt(resp.StatusCode)
            ' ResponseUri reflects any redirect that was followed.
            Url = resp.ResponseUri.ToString()
            Html = r.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>The successful controls of the first form: inputs, checked boxes, selected options, text areas.</summary>
    Public Shared Function FormFields(html As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        ' Every input tag in the HTML is scanned by regex.
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name = Attr(m.Value, "name"), type = Attr(m.Value, "type").ToLower()
            ' Buttons are skipped because PostBack adds only the clicked one.
            If name = "" OrElse type = "submit" OrElse type = "image" OrElse type = "button" Then Continue For
            ' Unchecked boxes and radios are not sent, as in a browser.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' A checkbox without a value attribute sends "on", as browsers do.
            f(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Groups(1).Value, "name")
            Dim opts = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If name = "" OrElse opts.Count = 0 Then Continue For
            ' With no option marked selected, the first option is used, as a browser would; a
            ' later selected option wins over an earlier one.
            Dim chosen = opts(0).Value
            For Each o As Match In opts
                If Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase) Then chosen = o.Value
            Next
            f(name) = Attr(chosen, "value")
        Next
        For Each m As Match In Regex.Matches(html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Groups(1).Value, "name")
            ' A leading CR or LF after the opening tag is dropped before decoding, as HTML parsing
            ' drops it.
            If name <> "" Then f(name) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
        Next
        Return f
    End Function

    Public Shared Function Attr(tag As String, name As String) As String
        ' Only double- or single-quoted values match; otherwise "" comes back. For example,
        ' value="x &amp; y" gives "x & y".
        Dim m = Regex.Match(tag, "\b" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        Return WebUtility.HtmlDecode(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value))
    End Function
End Class
