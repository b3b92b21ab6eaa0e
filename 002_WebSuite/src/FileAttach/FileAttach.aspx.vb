Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.UI.WebControls

' The attach-files window (FileAttach/FileAttach.aspx?ID=<PO number>&Type=8, opened by the Purchase Order page):
' the files linked to the purchase order of that number (LinkedFiles of that EntryType, LinkedRecordID = its POID).
' Upload saves a file in the folder of appSettings LinkedFilesPath and links it (FileURL = the saved file's path,
' which the service's DownloadFile opens); Remove deletes the chosen link and its file.
Partial Public Class FileAttach
    Inherits BasePage

    Protected WithEvents lblID As Label
    Protected WithEvents lstFiles As ListBox
    Protected WithEvents btnRemove As Button
    Protected WithEvents fuFile As FileUpload
    Protected WithEvents btnUpload As Button

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()

        If Not IsPostBack Then
            lblID.Text = Server.HtmlEncode(ff_PONumber())
            fp_BindFiles()
        End If
    End Sub

    Private Function ff_PONumber() As String
        Return (Request.QueryString("ID") & "").Trim
    End Function

    Private Function ff_EntryType() As Integer
        Return CInt((Request.QueryString("Type") & "").Trim)
    End Function

    ' The POID of the PO number; "" when no PO has that number (yet).
    Private Function ff_RecordID() As String
        Dim ldt As DataTable = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT POID FROM PurchaseOrder WHERE PONumber=?", ff_PONumber())
        If ldt.Rows.Count = 0 Then Return ""
        Return gf_ValueToText(ldt.Rows(0)(0))
    End Function

    Private Sub fp_BindFiles()
        Dim ls_RecordID As String = ff_RecordID()
        If ls_RecordID = "" Then Exit Sub
        lstFiles.DataSource = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT LinkedFileID, Description FROM LinkedFiles WHERE EntryType=? AND LinkedRecordID=? ORDER BY LastUpdated", _
                                               ff_EntryType(), New Guid(ls_RecordID))
        lstFiles.DataBind()
    End Sub

    ' Saves the chosen file as <LinkedFileID>_<file name> in the attachments folder and links it to the PO.
    Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        Dim ls_RecordID As String = ff_RecordID()
        If Not fuFile.HasFile Then Exit Sub
        If ls_RecordID = "" Then
            Alert.Show("Save the " & Session("PurchaseOrder_CustomLabel") & " before attaching files.", "alert")
            Exit Sub
        End If
        Dim lg_FileID As Guid = Guid.NewGuid()
        Dim ls_Name As String = Path.GetFileName(fuFile.FileName)
        Dim ls_Folder As String = ConfigurationManager.AppSettings("LinkedFilesPath")
        If ls_Folder.StartsWith("~") Then ls_Folder = Server.MapPath(ls_Folder)
        Dim ls_File As String = Path.Combine(ls_Folder, lg_FileID.ToString() & "_" & ls_Name)
        Directory.CreateDirectory(ls_Folder)
        fuFile.SaveAs(ls_File)
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "INSERT INTO LinkedFiles (LinkedFileID, LinkedRecordID, EntryType, FileURL, Description, LastUpdated) VALUES (?, ?, ?, ?, ?, ?)", _
                             lg_FileID, New Guid(ls_RecordID), ff_EntryType(), ls_File, ls_Name, DateTime.UtcNow)
        fp_BindFiles()
    End Sub

    ' Deletes the chosen file's link and the file itself.
    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lstFiles.SelectedIndex < 0 Then Exit Sub
        Dim lg_FileID As New Guid(lstFiles.SelectedValue)
        Dim ldt As DataTable = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT FileURL FROM LinkedFiles WHERE LinkedFileID=?", lg_FileID)
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "DELETE FROM LinkedFiles WHERE LinkedFileID=?", lg_FileID)
        If ldt.Rows.Count > 0 Then File.Delete(gf_ValueToText(ldt.Rows(0)(0)))
        fp_BindFiles()
    End Sub

End Class
