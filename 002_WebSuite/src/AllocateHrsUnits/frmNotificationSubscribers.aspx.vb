Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The notification subscribers of one allocation (frmNotificationSubscribers.aspx?LineID=<LineID>), opened by the
' Allocate page's notifications icon: the NotificationMembers rows of the allocation (EntryType 0, LinkedRecordID =
' the LineID), each an employee or an employee group, notified by message (0), e-mail (1) or both (2), on update (1)
' or on completion (2). A member is added or removed here; without a LineID nothing is listed or added.
Namespace AllocateHrsUnits
Partial Public Class frmNotificationSubscribers
    Inherits BasePage

    Protected WithEvents lblMessage As Label
    Protected WithEvents gridMembers As DataGrid
    Protected WithEvents pnlAdd As Panel
    Protected WithEvents ddMember As DropDownList
    Protected WithEvents ddMethod As DropDownList
    Protected WithEvents ddNotifyUpon As DropDownList
    Protected WithEvents btnAdd As Button

    Private fs_LineID As String = ""

    Private ReadOnly Property cn As OleDbConnection
        Get
            Return CType(Session("cnGlobal"), OleDbConnection)
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session check runs first, so with no login the response ends before any query
        ' touches the connection.
        gp_EndIfSessionExpired()
        ' The LineID is read again on each request, postbacks included, since the field is not
        ' kept between requests. It holds the normalized GUID text, or "" when the query string
        ' lacks one or holds a malformed one, so the later New Guid(fs_LineID) calls get
        ' well-formed text.
        fs_LineID = gf_IsGuidMalformed(Request.QueryString("LineID"))
        ' Without an allocation the add panel is hidden and the grid is never bound.
        If fs_LineID = "" Then
            pnlAdd.Visible = False
            lblMessage.Text = "Select an allocation first."
            Exit Sub
        End If
        ' The member list is filled only on the first load and relies on view state to keep its
        ' items on postbacks, so filling it again would list every member twice.
        If Not IsPostBack Then
            For Each ldr As DataRow In gf_GetParamTable(cn, "SELECT EmployeeID FROM Employee ORDER BY EmployeeID").Rows
                ' The value is "<IsGroup>|<ID>": "0|" for an employee, "1|" for a group; for
                ' example a group with ID "Sales" has the value "1|Sales". btnAdd_Click splits it
                ' back into these two parts.
                ddMember.Items.Add(New ListItem(CStr(ldr(0)), "0|" & CStr(ldr(0))))
            Next
            For Each ldr As DataRow In gf_GetParamTable(cn, "SELECT EGID FROM EmployeeGroup ORDER BY EGID").Rows
                ddMember.Items.Add(New ListItem(CStr(ldr(0)) & " (Group)", "1|" & CStr(ldr(0))))
            Next
            ' After the first load the grid is rebound only by the add and remove handlers.
            fp_BindMembers()
        End If
    End Sub

    ' Lists the members of the allocation with their kind, method and time as words.
    Private Sub fp_BindMembers()
        ' Rows are matched on EntryType 0 (Allocation) and this LineID.
        Dim ldt As DataTable = gf_GetParamTable(cn, "SELECT EmployeeID, IsGroup, NotificationMethod, NotifyUpon FROM NotificationMembers WHERE EntryType=? AND LinkedRecordID=? ORDER BY EmployeeID", CInt(NotificationType.Allocation), New Guid(fs_LineID))
        ' These string columns hold display text and a row key that the grid shows alongside the
        ' stored values.
        For Each ls_Column As String In New String() {"MemberKey", "Kind", "Method", "Upon"}
            ldt.Columns.Add(ls_Column, GetType(String))
        Next
        For Each ldr As DataRow In ldt.Rows
            ' The key is IsGroup|Method|Upon|EmployeeID, with the ID last so that a split into
            ' four parts keeps any "|" inside the ID. For example, a group "Sales" notified by
            ' e-mail on completion gives "1|1|2|Sales".
            ldr("MemberKey") = gf_ValueToText(ldr("IsGroup")) & "|" & gf_ValueToText(ldr("NotificationMethod")) & "|" & gf_ValueToText(ldr("NotifyUpon")) & "|" & CStr(ldr("EmployeeID"))
            ' Any value other than "0" shows as Group, including the "-1" that gf_ValueToText
            ' gives for a true Boolean.
            ldr("Kind") = If(gf_ValueToText(ldr("IsGroup")) = "0", "Employee", "Group")
            ' The labels come from the text of the method and notify-upon lists, so a stored value
            ' with no matching list item gets no label.
            ldr("Method") = ddMethod.Items.FindByValue(gf_ValueToText(ldr("NotificationMethod")))?.Text
            ldr("Upon") = ddNotifyUpon.Items.FindByValue(gf_ValueToText(ldr("NotifyUpon")))?.Text
        Next
        gridMembers.DataSource = ldt
        gridMembers.DataBind()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        If fs_LineID = "" OrElse ddMember.SelectedValue = "" Then Exit Sub
        ' The value is split into at most two parts so that an ID containing "|" stays whole.
        ' la_Member(0) is the 0/1 group flag and la_Member(1) is the ID.
        Dim la_Member() As String = ddMember.SelectedValue.Split(New Char() {"|"c}, 2)
        gf_ExecuteParamQuery(cn, "INSERT INTO NotificationMembers (EmployeeID, IsGroup, NotificationMethod, NotifyUpon, EntryType, LinkedRecordID) VALUES (?, ?, ?, ?, ?, ?)", _
                             la_Member(1), CInt(la_Member(0)), CInt(ddMethod.SelectedValue), CInt(ddNotifyUpon.SelectedValue), CInt(NotificationType.Allocation), New Guid(fs_LineID))
        ' The grid is rebound so the new member shows at once.
        fp_BindMembers()
    End Sub

    Private Sub gridMembers_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridMembers.ItemCommand
        If e.CommandName <> "Remove" OrElse fs_LineID = "" Then Exit Sub
        ' The grid's data key for the clicked row is split in the MemberKey order built by
        ' fp_BindMembers, giving IsGroup, method, upon and ID.
        Dim la_Key() As String = CStr(gridMembers.DataKeys(e.Item.ItemIndex)).Split(New Char() {"|"c}, 4)
        ' All four member fields plus the allocation must match, so only rows equal in every field
        ' are deleted; rows that are identical in all of them are deleted together.
        gf_ExecuteParamQuery(cn, "DELETE FROM NotificationMembers WHERE EntryType=? AND LinkedRecordID=? AND EmployeeID=? AND IsGroup=? AND NotificationMethod=? AND NotifyUpon=?", _
                             CInt(NotificationType.Allocation), New Guid(fs_LineID), la_Key(3), CInt(la_Key(0)), CInt(la_Key(1)), CInt(la_Key(2)))
        fp_BindMembers()
    End Sub

End Class
End Namespace
