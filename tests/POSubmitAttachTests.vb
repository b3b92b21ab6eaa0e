' The Submit form, the workflow window and the attach-files window of a purchase order (TimeExpense/SubmitForm.aspx,
' Workflow/frmWorkflow.aspx, FileAttach/FileAttach.aspx), each reached from the Purchase Order page over HTTP.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Xunit

Public Class POSubmitAttachTests
    ''' <summary>
    ''' Shared empty field set for postbacks that change no field. Every test in the class passes
    ''' the same instance, so nothing may ever add to it.
    ''' </summary>
    Private Shared ReadOnly None As New Dictionary(Of String, String)

    ''' <summary>A new web user with password "pw".</summary>
    Private Shared Function NewUser() As String
        Dim user = Unique("U")
        ' IsWebUser -1 with the password "pw" matches what PurchaseOrderTests' login posts, so
        ' Open(user) can sign this user in.
        Exec("INSERT INTO Employee (EmployeeID, EmpPassword, IsWebUser, Status) VALUES (@p0, 'pw', -1, 'Active')", user)
        Return user
    End Function

    ''' <summary>Submit on the PO page opens the Submit form; the button given is pressed there.</summary>
    Private Shared Sub Submit(b As Browser, number As String, button As String)
        PurchaseOrderTests.OpenPO(b, number)
        ' The assertion after this postback shows it ended on the Submit form. An alert left on
        ' the PO page instead would fail there, before any button is pressed.
        b.PostBack(None, eventTarget:="lnkSubmit")
        Assert.Contains("/WebSuite/TimeExpense/SubmitForm.aspx?", b.Url)
        ' The Submit form's button goes as the second argument, unlike the PO page's links above,
        ' which are sent as eventTarget.
        b.PostBack(None, button)
    End Sub

    ''' <summary>A window opened by the PO page's script, in the same session.</summary>
    Private Shared Function Popup(b As Browser, page As String) As Browser
        ' Decoding first turns &#39; and &amp; in the inline script into plain characters, so the
        ' pattern can find the quoted "../page?..." address and its whole query string.
        Dim url = Regex.Match(Net.WebUtility.HtmlDecode(b.Html), "window.open\('(\.\./" & page & "[^']*)'").Groups(1).Value
        ' Sharing the cookie container runs the window in the opener's logged-in session. The
        ' window sees the same PO and user without logging in again.
        Dim w As New Browser With {.Cookies = b.Cookies}
        ' The relative link is resolved against the page's own address. For example,
        ' "../FileAttach/FileAttach.aspx?ID=..." from /WebSuite/PurchaseOrder/PurchaseOrder.aspx
        ' becomes /WebSuite/FileAttach/FileAttach.aspx?ID=...
        w.Get(New Uri(New Uri(b.Url), url).ToString())
        Assert.Equal(200, w.Status)
        Return w
    End Function

    <Fact>
    Public Sub SubmitThenApproveSetTheStatus()
        Dim d = PurchaseOrderTests.Seed(), user = NewUser()
        Dim b = PurchaseOrderTests.Open(user)
        Dim number = PurchaseOrderTests.CreatePO(b, d), id = PurchaseOrderTests.POID(number)
        Submit(b, number, "btnSubmit")
        Assert.Contains("/WebSuite/PurchaseOrder/PurchaseOrder.aspx?FromSubmit=true", b.Url)
        Assert.Equal(number, PurchaseOrderTests.Value(b, "TxtBxAjxListPON"))
        ' After Submit the status image is 1.png; after Approve further down it is 2.png.
        Assert.Contains("images/Buttons/1.png", b.Html)
        Assert.Equal(user, Scalar("SELECT SubmittedBy FROM PurchaseOrder WHERE POID = @p0", id))
        ' Exactly one message from this user to ADMIN must exist, so a Submit that wrote two
        ' messages fails here.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Messages WHERE FromEmployeeID = @p0 AND ToEmployeeID = 'ADMIN'", user)))
        ' Submit on a PO already submitted opens the form again, now showing its number, vendor
        ' and the Submitted state.
        b.PostBack(None, eventTarget:="lnkSubmit")
        Assert.Contains(">" & number & "<", b.Html)
        Assert.Contains(">" & d.Vendor & "<", b.Html)
        Assert.Contains(">Submitted<", b.Html)
        b.PostBack(None, "btnApprove")
        Assert.Contains("images/Buttons/2.png", b.Html)
        ' ApprovalStatus 2 is required by the query, so a missing approval makes Scalar find no
        ' row.
        Assert.Equal(user, Scalar("SELECT ApprovedBy FROM PurchaseOrder WHERE POID = @p0 AND ApprovalStatus = 2", id))
        b.PostBack(None, eventTarget:="LinkBtnRI")
        ' An approved PO gives no alert on Receive Items. HandOversGoToTheirPagesWithThisPO shows
        ' the alert for an unapproved one.
        Assert.Equal("", PurchaseOrderTests.Alerts(b))
        Assert.Contains("/WebSuite/PurchaseOrder/RecieveItemsCreateVendorBill.aspx?ParamPONumber=" & number, b.Url)
    End Sub

    <Fact>
    Public Sub WorkflowWindowListsTheSteps()
        Dim d = PurchaseOrderTests.Seed(), user = NewUser()
        Dim b = PurchaseOrderTests.Open(user)
        Dim number = PurchaseOrderTests.CreatePO(b, d)
        Submit(b, number, "btnSubmit")
        Submit(b, number, "btnReject")
        ' A Submit followed by a Reject leaves ApprovalStatus at 4.
        Assert.Equal(4, CInt(Scalar("SELECT ApprovalStatus FROM PurchaseOrder WHERE PONumber = @p0", number)))
        Dim w = Popup(b, "Workflow/frmWorkflow.aspx")
        ' Line breaks are stripped so ".*", which does not cross a newline here, can span table
        ' rows. The Submitted row must come before the Rejected row.
        Assert.Matches("<td>" & user & "</td><td>Submitted</td>.*<td>" & user & "</td><td>Rejected</td>", w.Html.Replace(vbLf, "").Replace(vbCr, ""))
    End Sub

    ''' <summary>Posts the attach-files window back with a file chosen and Upload pressed, as a browser sends it.</summary>
    Private Shared Sub Upload(w As Browser, name As String, content As String)
        ' A boundary from a GUID in "N" format (32 hex digits) is unlikely to occur inside any
        ' field value or the file content.
        Dim boundary = "----" & Guid.NewGuid().ToString("N"), body As New Text.StringBuilder
        Dim f = Browser.FormFields(w.Html)
        ' The file box is scraped as an ordinary field. It is removed here and written last as a
        ' file part with a filename, and btnUpload is added so the server sees Upload pressed.
        f.Remove("fuFile")
        f("btnUpload") = "Upload"
        For Each kv In f
            ' Each form field becomes one part: boundary line, Content-Disposition header, blank
            ' line, value and CRLF.
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        ' The closing boundary carries a trailing "--", which ends the multipart body after the
        ' file part.
        body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""fuFile""; filename=""" & name & """" & vbCrLf &
                    "Content-Type: text/plain" & vbCrLf & vbCrLf & content & vbCrLf & "--" & boundary & "--" & vbCrLf)
        w.Send(w.Url, Nothing, "multipart/form-data; boundary=" & boundary, body.ToString())
        ' The upload counts as done only when the window lists the file name as an option.
        Assert.Contains(">" & name & "</option>", w.Html)
    End Sub

    <Fact>
    Public Sub AttachedFileIsCountedDownloadedAndRemoved()
        Dim d = PurchaseOrderTests.Seed(), user = NewUser()
        Dim b = PurchaseOrderTests.Open(user)
        Dim number = PurchaseOrderTests.CreatePO(b, d), id = PurchaseOrderTests.POID(number)
        PurchaseOrderTests.OpenPO(b, number)
        b.PostBack(None, eventTarget:="lnkAttachFiles")
        Dim w = Popup(b, "FileAttach/FileAttach.aspx")
        Upload(w, "note.txt", "hello " & number)
        ' EntryType 8 matches the Type=8 in the attach link, and LinkedRecordID holds the POID.
        ' Rows(0) throws if the upload stored no row.
        Dim file = Table("SELECT LinkedFileID, FileURL FROM LinkedFiles WHERE EntryType = 8 AND LinkedRecordID = @p0", id).Rows(0)
        PurchaseOrderTests.OpenPO(b, number)
        Assert.Contains("1 file(s) linked", b.Html)

        ' The file is fetched through the web service: ValidateUser gives a TokenString, and
        ' DownloadFile takes that token with the LinkedFileID. The body must equal the uploaded
        ' text.
        Dim login = New Browser().Get("/BQOWSWebService/BQOService.svc/ValidateUser?pUserID=" & user & "&pPassword=pw&pBaseUrl=x")
        Dim token = CStr(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(login)("TokenString"))
        Dim download = BaseUrl & "/BQOWSWebService/BQOService.svc/DownloadFile?pTokenID=" & token & "&pEmployeeID=" & user & "&pBaseUrl=x&pLinkedFileID="
        Assert.Equal("hello " & number, New Net.WebClient().DownloadString(download & file("LinkedFileID").ToString()))

        ' Remove posts the chosen LinkedFileID as the list's value. The row, the listed name and
        ' the stored file at FileURL must all be gone.
        w.PostBack(PurchaseOrderTests.F("lstFiles", file("LinkedFileID").ToString()), "btnRemove")
        Assert.DoesNotContain("note.txt", w.Html)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM LinkedFiles WHERE LinkedRecordID = @p0", id)))
        Assert.False(IO.File.Exists(CStr(file("FileURL"))))

        Upload(w, "again.txt", "again")
        Dim again = CStr(Scalar("SELECT FileURL FROM LinkedFiles WHERE LinkedRecordID = @p0", id))
        ' Deleting a PO with a linked file asks twice. cmdPnlOk first brings up the linked-files
        ' warning, then the postback with hid_f set to "1" completes the delete.
        b.PostBack(None, eventTarget:="lnkDelete")
        b.PostBack(None, "cmdPnlOk")
        Assert.Contains("There are one or more files linked", b.Html)
        b.PostBack(PurchaseOrderTests.F("hid_f", "1"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM LinkedFiles WHERE LinkedRecordID = @p0", id)))
        ' Only the rows are checked after the PO delete, and the stored file of the second upload
        ' is removed by the test itself.
        IO.File.Delete(again)
    End Sub
End Class
