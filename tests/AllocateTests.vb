Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Xunit

' The Allocate Hours & Units page (AllocateHrsUnits/Project_AllocateHrsUnits.aspx) over HTTP: each test logs in,
' makes its own projects, employees and items, drives the page's own form and checks the rows, mails or page.
Public Class AllocateTests
    ''' <summary>
    ''' Open appends its query string to this path, and the employee-screen case in the first test
    ''' fetches it again with its own query string.
    ''' </summary>
    Private Const PageUrl As String = "/WebSuite/AllocateHrsUnits/Project_AllocateHrsUnits.aspx"
    ''' <summary>
    ''' Open writes this password into the chosen user's row before every login, so any user id a
    ''' test logs in as accepts it.
    ''' </summary>
    Private Const Password As String = "alloc-pw"

    ' The rows one test works on.
    Private Class Data
        ''' <summary>
        ''' Seed fills every field with a fresh Unique id. P and P2 are the two projects, E1 and E2
        ''' the two mailed employees, and V the vendor (IsSub -1, no e-mail). G is the group holding
        ''' E1 and E2, A the activity, X the expense and XG the expense group.
        ''' </summary>
        Public P, P2, E1, E2, V, G, A, X, XG As String
    End Class

    ''' <summary>
    ''' Tests pick rows by these ids and never by counting the whole table, so rows left by earlier
    ''' tests do not change their results.
    ''' </summary>
    Private Shared Function Seed() As Data
        Dim d As New Data With {.P = Unique("P"), .P2 = Unique("P"), .E1 = Unique("E"), .E2 = Unique("E"), .V = Unique("V"),
                                .G = Unique("G"), .A = Unique("A"), .X = Unique("X"), .XG = Unique("XG")}
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus) VALUES (@p0, 'Allocated project', 'Active'), (@p1, 'Other project', 'Active')", d.P, d.P2)
        ' The parameters are numbered by argument position, so the two addresses are @p3 and @p4
        ' even though they are written into the first two rows. The vendor row gets a NULL address
        ' and IsSub -1, which is what the vendor pick-list checks depend on.
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpEmail, Status, IsSub) VALUES (@p0, 'Ann', 'One', @p3, 'Active', 0), " &
             "(@p1, 'Bob', 'Two', @p4, 'Active', 0), (@p2, 'Vic', 'Vendor', NULL, 'Active', -1)", d.E1, d.E2, d.V, Mail(d.E1), Mail(d.E2))
        Exec("INSERT INTO EmployeeGroup (EGID, EGName) VALUES (@p0, 'Team')", d.G)
        ' This insert comes after both the group and the employees it links. Later assertions
        ' count the group's members as exactly these two employees.
        Exec("INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES (@p0, @p1), (@p0, @p2)", d.G, d.E1, d.E2)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription) VALUES (@p0, 'Design')", d.A)
        Exec("INSERT INTO Expense (ExpID, ExpDescription) VALUES (@p0, 'Travel')", d.X)
        Exec("INSERT INTO ExpenseGroup (XGID, XGName) VALUES (@p0, 'Trips')", d.XG)
        Return d
    End Function

    Private Shared Function Mail(id As String) As String
        Return id.ToLower() & "@example.com"
    End Function

    ''' <summary>
    ''' This writes one allocation with the expense and group flags, Delay, PercentComplete and
    ''' Priority all at 0. It returns the new LineID so a test can pass it as another row's
    ''' predecessor or as a notification's LinkedRecordID.
    ''' </summary>
    Private Shared Function Alloc(p As String, e As String, id As String, units As Double, start As Date, [end] As Date, Optional pred As Object = Nothing) As Guid
        Dim g = Guid.NewGuid()
        Exec("INSERT INTO EmployeeProjectData (LineID, ProjectID, EmployeeID, ID, Units, StartDate, EndDate, PredecessorTask, IsExpense, IsItemGroup, IsEmployeeGroup, Delay, PercentComplete, Priority) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 0, 0, 0, 0, 0, 0)", g, p, e, id, units, start, [end], pred)
        Return g
    End Function

    ''' <summary>
    ''' This formats a date in the en-US short pattern whatever the machine culture is; for example,
    ''' 7 April 2031 gives "4/7/2031". Dates are posted in this form and page fields are compared
    ''' against it.
    ''' </summary>
    Private Shared Function Us(value As Date) As String
        Return value.ToString("d", CultureInfo.GetCultureInfo("en-US"))
    End Function

    ' Logs in (making the user with this test's password) and opens the page.
    Private Shared Function Open(Optional user As String = "SUPERVISOR", Optional query As String = "") As Browser
        ' The row is created only when it is missing, so the same user can be opened many times in
        ' one run.
        If CInt(Scalar("SELECT COUNT(*) FROM Employee WHERE EmployeeID = @p0", user)) = 0 Then
            Exec("INSERT INTO Employee (EmployeeID, EmpFName, Status, IsSub) VALUES (@p0, 'User', 'Active', 0)", user)
        End If
        ' The password and address are reset on every call, so logging in works and mail to the
        ' user matches Mail(user).
        Exec("UPDATE Employee SET EmpPassword = @p0, EmpEmail = @p1 WHERE EmployeeID = @p2", Password, Mail(user), user)
        Dim b As New Browser
        ' The login page is fetched first so that the postback that follows has that page's form
        ' to send.
        b.Get("/WebSuite/Default.aspx")
        b.PostBack(New Dictionary(Of String, String) From {{"txtUserID", user}, {"txtPassword", Password}}, "btnLogin")
        b.Get(PageUrl & query)
        Return b
    End Function

    ' Posts the form back with the given fields changed (name, value, name, value, …) for eventTarget.
    Private Shared Function Post(b As Browser, target As String, ParamArray pairs() As String) As String
        Dim c As New Dictionary(Of String, String)
        ' The pairs list must have an even length: an odd count makes pairs(i + 1) run past the
        ' end.
        For i = 0 To pairs.Length - 1 Step 2
            ' A name given twice keeps its last value. Form fields not named here are posted with
            ' whatever value the page currently shows.
            c(pairs(i)) = pairs(i + 1)
        Next
        Return b.PostBack(c, Nothing, target)
    End Function

    Private Shared Function Field(b As Browser, name As String) As String
        ' This returns Nothing when the current page's form does not carry the name. The vendor
        ' test uses that to tell whether chk_Vendor is set.
        Dim f = Browser.FormFields(b.Html)
        Return If(f.ContainsKey(name), f(name), Nothing)
    End Function

    ' The rows (cell texts, nested grids included) of a grid's own table.
    Private Shared Function Rows(html As String, Optional grid As String = "gridEmpControlData") As List(Of String)
        Dim l As New List(Of String)
        ' The text is cut from the grid's id attribute onward, which is already inside the grid's
        ' own table tag, so that tag is never counted and depth 0 means a direct child of the
        ' grid. When the id is missing, IndexOf gives -1 and the whole page is scanned.
        Dim rest = html.Substring(Math.Max(0, html.IndexOf("id=""" & grid & """")))
        Dim depth = 0, rowStart = 0
        For Each m As Match In Regex.Matches(rest, "<(/?)(table|tr)\b[^>]*>")
            Dim open = m.Groups(1).Value = ""
            If m.Groups(2).Value = "table" Then
                ' A table opened inside a row raises the depth, so its tr tags do not split rows
                ' and its text becomes part of the outer row.
                depth += If(open, 1, -1)
                ' Dropping below zero means the grid's own closing tag has been passed, so any
                ' later tables on the page are ignored.
                If depth < 0 Then Exit For
            ElseIf depth = 0 AndAlso open Then
                rowStart = m.Index
            ElseIf depth = 0 Then
                ' The row's tags become spaces and runs of whitespace become one space; for
                ' example, "<tr><td>E1</td><td> 5</td></tr>" gives "E1 5".
                l.Add(Regex.Replace(Regex.Replace(rest.Substring(rowStart, m.Index - rowStart), "<[^>]+>", " "), "\s+", " ").Trim())
            End If
        Next
        Return l
    End Function

    ' The postback target of the link with that text, or of the grid row holding that cell text.
    Private Shared Function Target(html As String, text As String) As String
        ' The first attempt looks for a link whose whole text equals text, such as a sortable
        ' column header like "Units".
        Dim link = Regex.Match(html, "<a [^>]*>" & Regex.Escape(text) & "</a>").Value
        ' The fallback finds the first row that has a cell whose text is exactly text, such as an
        ' employee id. The tempered (?!</tr>) part stops the match from running on into a later
        ' row.
        If link = "" Then link = Regex.Match(html, "<tr[^>]*>(?:(?!</tr>).)*>" & Regex.Escape(text) & "<.*?</tr>", RegexOptions.Singleline).Value
        ' The first __doPostBack argument is read whether its quote is written raw or as &#39;.
        ' The result is "" when nothing matched, and posting "" sends no event target.
        Return Regex.Match(link, "__doPostBack\((?:'|&#39;)([^'&]+)").Groups(1).Value
    End Function

    Private Shared Sub HasRow(r As List(Of String), start As String)
        ' The failure message joins every row with " | ", so a mismatch shows what the grid
        ' actually held.
        Assert.True(r.Exists(Function(x) x.StartsWith(start)), "No row starts with " & start & " in: " & String.Join(" | ", r))
    End Sub

    ' The rows of the page's pick list (Session key) that begin with text.
    Private Shared Function Lookup(b As Browser, key As String, text As String) As String
        ' A second Browser shares the cookies, so the handler sees the same session pick list
        ' while b keeps its current page. The tests expect "" when nothing matches and "id |. name
        ' |. kind" lines otherwise.
        Return New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/GetItems.ashx?key=" & key & "&text=" & text & "&start=1&field=0")
    End Function

    Private Shared Function MailsTo(address As String) As List(Of String)
        Dim l As New List(Of String)
        ' Mail files are only read here, never removed, so counts add up over a test. In the first
        ' save test E1 has 1 file after the first save and 2 after the group save.
        Dim dir = IO.Path.Combine(Top, "run", "mail", "new")
        If IO.Directory.Exists(dir) Then
            For Each f In IO.Directory.GetFiles(dir)
                Dim text = IO.File.ReadAllText(f)
                ' A file counts when its X-RcptTo header names the address; a missing folder gives
                ' an empty list.
                If text.Contains("X-RcptTo: " & address) Then l.Add(text)
            Next
        End If
        Return l
    End Function

    <Fact>
    Public Sub ViewByProjectAndByEmployeeListsTheAllocations()
        Dim d = Seed()
        Dim day = New Date(2031, 3, 3)
        Alloc(d.P, d.E1, d.A, 5, day, day.AddDays(2))
        Alloc(d.P, d.E2, d.A, 6, day, day.AddDays(2))
        Alloc(d.P2, d.E1, d.A, 7, day, day.AddDays(2))
        Dim b = Open()
        ' With no query string the page opens in the Project view, and New is enabled for
        ' SUPERVISOR.
        Assert.Contains("<option selected=""selected"" value=""Project"">Project</option>", b.Html)
        Assert.DoesNotContain("aspNetDisabled", Regex.Match(b.Html, "<input[^>]*id=""btnNew""[^>]*>").Value)

        ' Posting txtProject both as the event target and as the changed field acts like the text
        ' box's own auto-postback.
        Post(b, "txtProject", "txtProject", d.P)
        Dim r = Rows(b.Html)
        Assert.Equal(3, r.Count)
        Assert.Contains(r, Function(x) x.Contains(d.E1 & " " & d.P & " " & d.A & " 5"))
        Assert.Contains(r, Function(x) x.Contains(d.E2 & " " & d.P & " " & d.A & " 6"))

        Post(b, "ddViewBy", "ddViewBy", "Employee", "txtEmployee", d.E1)
        r = Rows(b.Html)
        Assert.Equal(3, r.Count)
        Assert.Contains(r, Function(x) x.Contains(d.E1 & " " & d.P2 & " " & d.A & " 7"))
        ' In the Employee view of E1 no row mentions E2, even though E2 shares project P.
        Assert.DoesNotContain(r, Function(x) x.Contains(d.E2))

        ' Opened from the employee screen: employee view of that employee.
        b.Get(PageUrl & "?FromEmployee=True&EmployeeID=" & d.E2)
        Assert.Contains("<option selected=""selected"" value=""Employee"">Employee</option>", b.Html)
        r = Rows(b.Html)
        ' Opened with FromEmployee, the grid shows the header plus E2's one allocation, which is
        ' why r(1) holds it.
        Assert.Equal(2, r.Count)
        Assert.Contains(d.E2 & " " & d.P & " " & d.A & " 6", r(1))
    End Sub

    <Fact>
    Public Sub PickListsFollowProjectControlAndTheVendorSwitch()
        ' After this row, ProjectControl ties P2 to E2 alone, while P has no control rows and so
        ' offers everyone.
        Dim d = Seed()
        Exec("INSERT INTO ProjectControl (ProjectID, ControlType, ControlID) VALUES (@p0, 1, @p1)", d.P2, d.E2)
        Dim b = Open()
        ' The vendor choice is stored per user, so an earlier run may have left it on; it is
        ' cleared first so vendors start out hidden.
        If Field(b, "chk_Vendor") IsNot Nothing Then Post(b, "chk_Vendor", "chk_Vendor", "")

        ' A project without project control offers every employee and group; one with it only its members.
        Post(b, "txtProject", "txtProject", d.P)
        Assert.Contains(d.E1 & " |. Ann One |. EMP", Lookup(b, "ProjCtrl2EV", d.E1))
        Assert.Contains(d.E2 & " |. Bob Two |. EMP", Lookup(b, "ProjCtrl2EV", d.E2))
        Assert.Contains(d.G & " |. Team |. IsGroup", Lookup(b, "ProjCtrl2EV", d.G))
        ' The vendor is missing from the list while vendors are hidden.
        Assert.Equal("", Lookup(b, "ProjCtrl2EV", d.V))
        Assert.Contains(d.A & " |. Design", Lookup(b, "ProjCtrl2Act", d.A))
        Assert.Contains(d.P2 & " |. Other project", Lookup(b, "ProjCtrl2Proj", d.P2))
        Post(b, "txtProject", "txtProject", d.P2)
        Assert.Contains(d.E2, Lookup(b, "ProjCtrl2EV", d.E2))
        ' On P2 only its controlled employee E2 is offered, so looking up E1 returns nothing.
        Assert.Equal("", Lookup(b, "ProjCtrl2EV", d.E1))

        ' Show vendors: the list gains the vendors, and the choice is kept for the user.
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, "chk_Vendor", "chk_Vendor", "on")
        Assert.Contains(d.V & " |. Vic Vendor |. VEN", Lookup(b, "ProjCtrl2EV", d.V))
        ' Turning vendors on is saved as "1" in the user's CHECK_SHOW_VENDOR_ALLOCATE setting, and
        ' reopening the page shows the box checked.
        Assert.Equal("1", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'CHECK_SHOW_VENDOR_ALLOCATE' AND UserID = 'SUPERVISOR'"))
        b = Open()
        Assert.Equal("on", Field(b, "chk_Vendor"))
        Post(b, "chk_Vendor", "chk_Vendor", "")
        ' Clearing the box saves "0", and the vendor drops out of the pick list again.
        Assert.Equal("0", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'CHECK_SHOW_VENDOR_ALLOCATE' AND UserID = 'SUPERVISOR'"))
        Assert.Equal("", Lookup(b, "ProjCtrl2EV", d.V))
    End Sub

    <Fact>
    Public Sub AllocateSavesEveryFieldWarnsOfConflictsAndMailsTheEmployee()
        Dim d = Seed()
        Dim day = New Date(2031, 4, 7)
        Dim pred = Alloc(d.P, d.E2, d.A, 2, day.AddDays(-7), day.AddDays(-3))
        ' E1 already works on P2 from day to day+4, which overlaps the new task's day+1 to day+3
        ' and so triggers the conflict warning.
        Alloc(d.P2, d.E1, d.A, 3, day, day.AddDays(4))
        Exec("DELETE FROM Settings WHERE SettingID = 'SUPERVISOR_NOTIFY_ALLOCATE_VIA_EMAIL'")
        ' The old row is deleted first so exactly one global (empty UserID) row turns the
        ' allocation mails on.
        Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES ('SUPERVISOR_NOTIFY_ALLOCATE_VIA_EMAIL', '', '1')")
        Dim b = Open()
        Post(b, "chk_Conflict", "chk_Conflict", "on")
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, "lnkNew")
        Assert.Contains("value=""" & pred.ToString() & """", b.Html)

        ' The hdnEmployee and hdnActivity values are the kinds the pick lists give (EMP,
        ' Activity), and they decide which flags are saved.
        Post(b, "lnkSave", "txtEmployee", d.E1, "hdnEmployee", "EMP", "txtActivity", d.A, "hdnActivity", "Activity", "txtControlUnits", "12.5",
             "txtStartDate", Us(day.AddDays(1)), "txtEndDate", Us(day.AddDays(3)), "ddPriority", "80", "txtDelay", "2", "txtPercentComplete", "10",
             "ddPredecessorTask", pred.ToString(), "txtAllocateMemo", "Plan the work")
        Assert.Contains("There is already a task assigned to " & d.E1 & " that conflicts with the date of this task.", b.Html)
        ' The conflict is only a warning: the row is still saved.
        Assert.Contains("Data saved successfully", b.Html)
        Dim row = Table("SELECT * FROM EmployeeProjectData WHERE ProjectID = @p0 AND EmployeeID = @p1", d.P, d.E1).Rows(0)
        Assert.Equal(Tuple.Create(d.A, 12.5, day.AddDays(1), day.AddDays(3), 80, 2),
                     Tuple.Create(CStr(row("ID")), CDbl(row("Units")), CDate(row("StartDate")), CDate(row("EndDate")), CInt(row("Priority")), CInt(row("Delay"))))
        Assert.Equal(Tuple.Create(10.0, pred, "Plan the work", 0, 0, 0),
                     Tuple.Create(CDbl(row("PercentComplete")), CType(row("PredecessorTask"), Guid), CStr(row("TextMemo")), CInt(row("IsExpense")), CInt(row("IsItemGroup")), CInt(row("IsEmployeeGroup"))))
        Assert.Contains("SUPERVISOR has allocated Hours to you", Assert.Single(MailsTo(Mail(d.E1))))
        ' Saving put the form back to New.
        Assert.Equal(Tuple.Create("", "0", "0", ""), Tuple.Create(Field(b, "txtActivity"), Field(b, "txtDelay"), Field(b, "txtPercentComplete"), Field(b, "txtAllocateMemo")))

        ' An expense group to an employee group: both group flags, the expense flag, and a mail to every member.
        Post(b, "lnkSave", "txtEmployee", d.G, "hdnEmployee", "IsGroup", "txtActivity", d.XG, "hdnActivity", "ExpenseGroup", "txtControlUnits", "4",
             "txtStartDate", Us(day), "txtEndDate", Us(day))
        row = Table("SELECT * FROM EmployeeProjectData WHERE ProjectID = @p0 AND EmployeeID = @p1", d.P, d.G).Rows(0)
        Assert.Equal(Tuple.Create(d.XG, -1, -1, -1), Tuple.Create(CStr(row("ID")), CInt(row("IsExpense")), CInt(row("IsItemGroup")), CInt(row("IsEmployeeGroup"))))
        ' E1 now has 2 mails (the first save plus the group save), while E2 has only the group
        ' one.
        Assert.Equal(2, MailsTo(Mail(d.E1)).Count)
        Assert.Single(MailsTo(Mail(d.E2)))
        ' The global mail setting is removed so later tests start without it.
        Exec("DELETE FROM Settings WHERE SettingID = 'SUPERVISOR_NOTIFY_ALLOCATE_VIA_EMAIL'")
    End Sub

    <Fact>
    Public Sub SaveAndUpdateRefuseAMissingEmployeeOrProjectAndAStartAfterTheEnd()
        Dim d = Seed()
        Dim day = New Date(2031, 5, 5)
        Dim b = Open()
        Post(b, "txtProject", "txtProject", d.P)
        ' This save lacks an employee. The next one lacks a project, and the third has a start two
        ' days after its end.
        Post(b, "lnkSave", "txtEmployee", "", "txtActivity", d.A, "hdnActivity", "Activity", "txtControlUnits", "1")
        Post(b, "lnkSave", "txtProject", "", "txtEmployee", d.E1, "txtActivity", d.A, "hdnActivity", "Activity", "txtControlUnits", "1")
        Post(b, "lnkSave", "txtProject", d.P, "txtEmployee", d.E1, "txtActivity", d.A, "hdnActivity", "Activity", "txtControlUnits", "1",
             "txtStartDate", Us(day.AddDays(2)), "txtEndDate", Us(day))
        Assert.Contains("alert('Start Date of the Task cannot be after End Date')", b.Html)
        ' A count of zero for P or for E1 shows that none of the three saves wrote a row.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM EmployeeProjectData WHERE ProjectID = @p0 OR EmployeeID = @p1", d.P, d.E1)))

        Alloc(d.P, d.E1, d.A, 1, day, day)
        Post(b, "txtProject", "txtProject", d.P)
        ' Target finds the grid row whose cell is E1's id, and posting it selects that allocation.
        Post(b, Target(b.Html, d.E1))
        Post(b, "lnkUpdate", "txtStartDate", Us(day.AddDays(2)))
        Assert.Contains("alert('Start Date of the Task cannot be after End Date')", b.Html)
        ' After the refused update, the start stored in the database is still the original day.
        Assert.Equal(day, CDate(Scalar("SELECT StartDate FROM EmployeeProjectData WHERE ProjectID = @p0", d.P)))
    End Sub

    <Fact>
    Public Sub SelectUpdateNotifyMoveDependentTasksAndDelete()
        Dim d = Seed()
        ' 2 June 2031 is a Monday. Allocation a runs Monday to Wednesday, and s runs Thursday to
        ' Friday with a as its predecessor.
        Dim mon = New Date(2031, 6, 2)
        Dim a = Alloc(d.P, d.E1, d.A, 8, mon, mon.AddDays(2))
        Dim s = Alloc(d.P, d.E2, d.A, 4, mon.AddDays(3), mon.AddDays(4), a)
        ' E2 subscribes to a with method 1 and NotifyUpon 1; the subscriber page shows these same
        ' values as "E-mail" and "On Update".
        Exec("INSERT INTO NotificationMembers (EmployeeID, IsGroup, NotificationMethod, NotifyUpon, EntryType, LinkedRecordID) VALUES (@p0, 0, 1, 1, 0, @p1)", d.E2, a)
        Dim b = Open()
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, Target(b.Html, d.E1))
        Assert.Equal(Tuple.Create(d.E1, d.A, "8", Us(mon), Us(mon.AddDays(2)), a.ToString()),
                     Tuple.Create(Field(b, "txtEmployee"), Field(b, "txtActivity"), Field(b, "txtControlUnits"), Field(b, "txtStartDate"), Field(b, "txtEndDate"), Field(b, "lineid")))
        Assert.Contains("id=""lnkUpdate""", b.Html)
        Assert.DoesNotContain("id=""lnkSave""", b.Html)
        ' The notifications icon counts the subscribers and opens them.
        Dim icon = Regex.Match(b.Html, "<input[^>]*id=""ImgNotifications""[^>]*>").Value
        Assert.Contains("This Allocation has 1 Notification(s)", icon)
        Assert.Contains("frmNotificationSubscribers.aspx?LineID=" & a.ToString(), icon)
        ' An image button posts its click coordinates as name.x and name.y; the page answers with
        ' a window.open script.
        b.PostBack(New Dictionary(Of String, String) From {{"ImgNotifications.x", "3"}, {"ImgNotifications.y", "3"}})
        Assert.Contains("window.open('frmNotificationSubscribers.aspx?LineID=" & a.ToString() & "'", b.Html)

        ' Update (% complete cleared): the end moves onto the dependent task, the subscriber gets a mail and the user is asked to move it.
        Post(b, "lnkUpdate", "txtEndDate", Us(mon.AddDays(3)), "txtAllocateMemo", "Longer", "txtPercentComplete", "")
        Assert.Contains("Data updated successfully", b.Html)
        Assert.Contains("hid_UpdateDependentTasks", b.Html)
        Assert.Equal(Tuple.Create(mon.AddDays(3), "Longer"), Tuple.Create(CDate(Scalar("SELECT EndDate FROM EmployeeProjectData WHERE LineID = @p0", a)), CStr(Scalar("SELECT TextMemo FROM EmployeeProjectData WHERE LineID = @p0", a))))
        Dim m = Assert.Single(MailsTo(Mail(d.E2)))
        Assert.Contains("Subject: Web Suite Tasks", m)
        Assert.Contains("End Date: " & Us(mon.AddDays(3)), m)
        ' Accepting moves the dependent task after the new end (Friday), keeping its length.
        Post(b, "", "hid_UpdateDependentTasks", "1")
        Dim moved = Table("SELECT StartDate, EndDate FROM EmployeeProjectData WHERE LineID = @p0", s).Rows(0)
        ' s moves from Thu–Fri to Fri–Mon: two working days as before, with the weekend skipped.
        Assert.Equal(Tuple.Create(mon.AddDays(4), mon.AddDays(7)), Tuple.Create(CDate(moved(0)), CDate(moved(1))))

        ' New puts the form back; Delete removes the selected allocation.
        Post(b, Target(b.Html, d.E2))
        ' Selecting s shows a as its predecessor.
        Assert.Equal(a.ToString(), Field(b, "ddPredecessorTask"))
        Post(b, "lnkNew")
        Assert.Contains("id=""lnkSave""", b.Html)
        Assert.Equal("", Field(b, "txtActivity"))
        Post(b, Target(b.Html, d.E2))
        Post(b, "lnkDelete")
        Assert.Contains("Data deleted successfully", b.Html)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM EmployeeProjectData WHERE LineID = @p0", s)))
        ' Only a's row still mentions P after s is deleted.
        Assert.Single(Rows(b.Html).FindAll(Function(x) x.Contains(d.P)))
    End Sub

    <Fact>
    Public Sub DelayMovesARowWithoutEndDateAfterItsPredecessor()
        Dim d = Seed()
        Dim mon = New Date(2031, 10, 6)
        ' 6 October 2031 is a Monday, so a ends on Wednesday the 8th.
        Dim a = Alloc(d.P, d.E1, d.A, 8, mon, mon.AddDays(2))
        Dim s = Alloc(d.P, d.E2, d.A, 4, mon.AddDays(3), mon, a)
        Exec("UPDATE EmployeeProjectData SET EndDate = NULL WHERE LineID = @p0", s)
        Dim b = Open()
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, Target(b.Html, d.E1))
        Post(b, Target(b.Html, d.E2))
        ' The end date is stored as NULL, so the selected row shows an empty end field.
        Assert.Equal("", Field(b, "txtEndDate"))
        ' Delay 2 after Wednesday: Friday, and with no end date the task lasts that one day.
        Post(b, "lnkUpdate", "txtDelay", "2")
        Assert.Contains("Data updated successfully", b.Html)
        Dim row = Table("SELECT StartDate, EndDate FROM EmployeeProjectData WHERE LineID = @p0", s).Rows(0)
        ' A delay of 2 after Wednesday gives Friday (mon+4), and with no end date the end is set
        ' to that same Friday.
        Assert.Equal(Tuple.Create(mon.AddDays(4), mon.AddDays(4)), Tuple.Create(CDate(row(0)), CDate(row(1))))
    End Sub

    <Fact>
    Public Sub TasksThatAreEachOthersPredecessorCanBeSelectedAndMoved()
        Dim d = Seed()
        Dim mon = New Date(2031, 11, 3)
        Dim a = Alloc(d.P, d.E1, d.A, 8, mon, mon.AddDays(2))
        ' The new allocation names a as its predecessor, and a is then set to name the new one, so
        ' each is the other's predecessor.
        Exec("UPDATE EmployeeProjectData SET PredecessorTask = @p0 WHERE LineID = @p1", Alloc(d.P, d.E2, d.A, 4, mon.AddDays(3), mon.AddDays(4), a), a)
        Dim b = Open()
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, Target(b.Html, d.E1))
        Assert.Equal(a.ToString(), Field(b, "lineid"))
        ' Accepting the dependent move on this cycle must still return the page with its grid.
        Post(b, "", "hid_UpdateDependentTasks", "1")
        Assert.Contains("id=""gridEmpControlData""", b.Html)
    End Sub

    <Fact>
    Public Sub CalendarViewByEmployeeAndByProjectMovesBySevenWeeksAndByMonth()
        Dim d = Seed()
        ' 14 January 2032 is a Wednesday, so its week starts Sunday 11 January (wed-3). E2's
        ' allocation falls in the next week.
        Dim wed = New Date(2032, 1, 14)
        Alloc(d.P, d.E1, d.A, 6, wed, wed.AddDays(1))
        Alloc(d.P, d.E2, d.A, 4, wed.AddDays(7), wed.AddDays(8))
        Exec("INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours) VALUES (@p0, @p1, @p2, @p3, @p4, 3)", Guid.NewGuid(), d.E1, d.P, d.A, wed)
        Dim b = Open()
        Post(b, "lnkCalView")
        Post(b, "lnkRefresh", "ddViewByCalView", "Employee", "ddInterval", "Week", "txtPeriodIncluding", Us(wed))
        ' Week of Sunday 11 Jan: E1 has 6 units in the first week and 3 actual hours; E2 4 units in the second.
        Dim r = Rows(b.Html, "gridCalview")
        Assert.True(r(0).Contains(Us(wed.AddDays(-3))), String.Join(" | ", r) & " / " & Field(b, "txtPeriodIncluding") & " " & Field(b, "ddInterval") & " " & Field(b, "ddViewByCalView"))
        ' Rows folds nested tables into the outer row's text, so the employee row carries its
        ' project and activity sub-row too.
        HasRow(r, d.E1 & " " & d.E1 & " Ann One &nbsp; 3 6 6 0 0 0 0 " & d.P & " " & d.A & " Design 3 6 6 0")
        HasRow(r, d.E2 & " " & d.E2 & " Bob Two &nbsp; 0 4 0 4 0 0 0")

        Post(b, "ddViewByCalView", "ddViewByCalView", "Project")
        r = Rows(b.Html, "gridCalview")
        ' P's total of 10 is E1's 6 plus E2's 4, split as 6 in the first week and 4 in the second.
        HasRow(r, d.P & " Allocated project &nbsp; 0 3 10 6 4 0 0 0 ")
        Dim row = r.Find(Function(x) x.StartsWith(d.P & " "))
        Assert.Contains("Ann One " & d.A & " Design 3 6 6 0 0 0 0", row)
        Assert.Contains("Bob Two " & d.A & " Design 0 4 0 4 0 0 0", row)

        Post(b, "lnkNext7Weeks")
        ' The next 7 weeks move the period on by 49 days, after P's allocations, so no row
        ' mentions P.
        Assert.Equal(Us(wed.AddDays(49)), Field(b, "txtPeriodIncluding"))
        Assert.DoesNotContain(Rows(b.Html, "gridCalview"), Function(x) x.Contains(d.P))
        b.PostBack(New Dictionary(Of String, String) From {{"cmdPrevious7Weeks.x", "2"}, {"cmdPrevious7Weeks.y", "2"}})
        Assert.Equal(Us(wed), Field(b, "txtPeriodIncluding"))
        HasRow(Rows(b.Html, "gridCalview"), d.P & " ")

        Post(b, "ddInterval", "ddInterval", "Month")
        r = Rows(b.Html, "gridCalview")
        Assert.Contains(Us(New Date(2032, 1, 1)) & " " & Us(New Date(2032, 2, 1)), r(0))
        ' In the Month view both allocations fall in January, so the first month holds all 10.
        HasRow(r, d.P & " Allocated project &nbsp; 0 3 10 10 0 0 0 0")
        ' The chosen interval is saved in the user's ALLOCATE_CALVIEW_INTERVAL setting.
        Assert.Equal("Month", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'ALLOCATE_CALVIEW_INTERVAL' AND UserID = 'SUPERVISOR'"))

        ' Refresh reads the allocations again.
        Alloc(d.P, d.E1, d.A, 5, wed.AddDays(20), wed.AddDays(20))
        Post(b, "lnkRefresh")
        HasRow(Rows(b.Html, "gridCalview"), d.P & " Allocated project &nbsp; 0 3 15 10 5 0 0 0")
        ' Weeks start on the day the WEEK_WEEKBEGINDAY setting names.
        Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES ('WEEK_WEEKBEGINDAY', '', 'Monday')")
        Try
            Post(b, "ddInterval", "ddInterval", "Week")
            ' With weeks beginning on Monday, the first two week columns start on 12 January
            ' (wed-2) and 19 January (wed+5).
            Assert.Contains(Us(wed.AddDays(-2)) & " " & Us(wed.AddDays(5)), Rows(b.Html, "gridCalview")(0))
        Finally
            ' The setting is removed in Finally so that a failed assertion does not change other
            ' tests' weeks.
            Exec("DELETE FROM Settings WHERE SettingID = 'WEEK_WEEKBEGINDAY'")
        End Try
        ' An emptied period moves on from today.
        Post(b, "lnkNext7Weeks", "txtPeriodIncluding", "")
        ' An empty period counts from today, so the next 7 weeks give today plus 49 days.
        Assert.Equal(Us(Date.Today.AddDays(49)), Field(b, "txtPeriodIncluding"))
        Post(b, "lnkAllocationView")
        Assert.Contains("id=""gridEmpControlData""", b.Html)
        Assert.DoesNotContain("id=""gridCalview""", b.Html)
    End Sub

    <Fact>
    Public Sub SortingOrdersTheGridByTheClickedColumnAndBack()
        Dim d = Seed()
        Dim day = New Date(2031, 7, 7)
        Alloc(d.P, d.E1, d.A, 3, day, day)
        Alloc(d.P, d.E2, d.A, 1, day.AddDays(1), day.AddDays(1))
        ' The units are 3, 1 and 2 in insertion order, so no ordering can come from insertion
        ' alone.
        Alloc(d.P, d.V, d.A, 2, day.AddDays(2), day.AddDays(2))
        Dim b = Open()
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, Target(b.Html, "Units"))
        ' This skips the header row and takes the fifth space-separated token of each of the three
        ' data rows as its units.
        Dim units = Function() Rows(b.Html).GetRange(1, 3).ConvertAll(Function(x) x.Split(" "c)(4))
        Assert.Equal({"1", "2", "3"}, units())
        Post(b, Target(b.Html, "Units"))
        ' A second click on the same header reverses the order.
        Assert.Equal({"3", "2", "1"}, units())
    End Sub

    <Fact>
    Public Sub PrintLinksOpenTheViewerWithTheChosenProjectOrEmployee()
        Dim d = Seed()
        Dim b = Open()
        ' The viewer is fetched in the same session, so what it shows depends on the print link
        ' posted just before.
        Dim viewer = Function() New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/ReportCenter/Report_View.aspx")
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, "lnkPrintAllocation1")
        Assert.Contains("window.open('../ReportCenter/Report_View.aspx','ProjectAllocationUnitsSummary'", b.Html)
        Dim v = viewer()
        Assert.Contains("Project Allocation Units Summary", v)
        ' The report's selection formula holds the chosen project id in quotes written as &#39;.
        Assert.Contains("{EmployeeProjectData.ProjectID}=&#39;" & d.P & "&#39;", v)
        Post(b, "lnkPrintAllocation2")
        Assert.Contains("window.open('../ReportCenter/Report_View.aspx','ProjectAllocationCalendar'", b.Html)
        Assert.Contains("MonthWeekSelector", viewer())
        ' In the Employee view, the third print link builds a formula on the employee id instead.
        Post(b, "ddViewBy", "ddViewBy", "Employee", "txtEmployee", d.E1)
        Post(b, "lnkPrintAllocation3")
        Assert.Contains("window.open('../ReportCenter/Report_View.aspx','EmployeeAllocationCalendarSummarized'", b.Html)
        v = viewer()
        Assert.Contains("Employee Allocation Calendar Summarized", v)
        Assert.Contains("{EmployeeProjectData.EmployeeID}=&#39;" & d.E1 & "&#39;", v)
    End Sub

    <Fact>
    Public Sub NotificationSubscribersAreAddedCountedNotifiedAndRemoved()
        Dim d = Seed()
        Dim mon = New Date(2031, 9, 1)
        Dim a = Alloc(d.P, d.E1, d.A, 8, mon, mon.AddDays(2))
        Dim b = Open()
        Dim w As New Browser With {.Cookies = b.Cookies}
        ' Without an allocation nothing is listed or added.
        w.Get("/WebSuite/AllocateHrsUnits/frmNotificationSubscribers.aspx?LineID=")
        Assert.Contains("Select an allocation first.", w.Html)
        Assert.DoesNotContain("btnAdd", w.Html)
        w.Get("/WebSuite/AllocateHrsUnits/frmNotificationSubscribers.aspx?LineID=" & a.ToString())
        ' The first ddMember entry pairs 0 with E2, which the grid shows as "Employee"; the second
        ' pairs 1 with G, shown as "Group". Method 1 is listed as E-mail and method 0 as Message.
        w.PostBack(New Dictionary(Of String, String) From {{"ddMember", "0|" & d.E2}, {"ddMethod", "1"}, {"ddNotifyUpon", "1"}}, "btnAdd")
        w.PostBack(New Dictionary(Of String, String) From {{"ddMember", "1|" & d.G}, {"ddMethod", "0"}, {"ddNotifyUpon", "1"}}, "btnAdd")
        Dim r = Rows(w.Html, "gridMembers")
        HasRow(r, d.E2 & " Employee E-mail On Update")
        HasRow(r, d.G & " Group Message On Update")

        ' The Allocate page counts both; an update mails the employee and messages each member of the group.
        Post(b, "txtProject", "txtProject", d.P)
        Post(b, Target(b.Html, d.E1))
        Assert.Contains("This Allocation has 2 Notification(s)", Regex.Match(b.Html, "<input[^>]*id=""ImgNotifications""[^>]*>").Value)
        Post(b, "lnkUpdate", "txtAllocateMemo", "Notify")
        Assert.Single(MailsTo(Mail(d.E2)))
        ' The group's Message subscription writes one message to each member, E1 and E2, giving 2.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM Messages WHERE ToEmployeeID IN (@p0, @p1) AND MessageText LIKE 'Below Task has been updated%'", d.E1, d.E2)))
        ' Completing it notifies its own subscribers, not those "on completion" of another allocation.
        Exec("INSERT INTO NotificationMembers (EmployeeID, IsGroup, NotificationMethod, NotifyUpon, EntryType, LinkedRecordID) VALUES (@p0, 0, 1, 2, 0, @p1)", d.E1, Alloc(d.P2, d.E2, d.A, 1, mon, mon))
        Post(b, Target(b.Html, d.E1))
        Post(b, "lnkUpdate", "txtPercentComplete", "100")
        Assert.Equal(2, MailsTo(Mail(d.E2)).Count)
        ' Completing a sends E2 its second update mail, while E1 gets none because its
        ' subscription is on the other allocation.
        Assert.Empty(MailsTo(Mail(d.E1)))

        ' Remove takes out the member of its row only.
        w.PostBack(New Dictionary(Of String, String), Nothing, Target(w.Html, "Remove"))
        Assert.Equal(d.G, CStr(Scalar("SELECT EmployeeID FROM NotificationMembers WHERE LinkedRecordID = @p0", a)))
        ' The member grid is left with its header and G's row.
        Assert.Equal(2, Rows(w.Html, "gridMembers").Count)
    End Sub

    <Fact>
    Public Sub SecurityAppliesTheUsersRights()
        Dim d = Seed()
        Dim noView = Unique("U"), noAdd = Unique("U")
        ' The two users differ only in their rights strings. The test shows the first is refused
        ' the screen, and the second sees New, Save and Delete disabled but Update enabled.
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (54, @p0, '|0|1|1|1|1|1|1|1|1|1|1|'), (54, @p1, '|1|0|1|0|1|1|1|1|1|1|1|')", noView, noAdd)
        Alloc(d.P, d.E1, d.A, 1, New Date(2031, 8, 4), New Date(2031, 8, 4))
        ' Security off: a user who manages no project sees every project in the calendar.
        Dim b = Open(noAdd)
        Post(b, "lnkCalView")
        ' The literal 08/04/2031 is 4 August 2031 in the en-US form, the day of the allocation.
        Post(b, "lnkRefresh", "ddViewByCalView", "Project", "ddInterval", "Week", "txtPeriodIncluding", "08/04/2031")
        HasRow(Rows(b.Html, "gridCalview"), d.P & " ")
        ' This switches security on for everyone, and the Finally block switches it off even when
        ' an assertion fails.
        Exec("UPDATE Miscellaneous SET SecurityOn = -1")
        Try
            Assert.Contains("You do not have permission to access this screen.", Open(noView).Html)
            b = Open(noAdd)
            Assert.Contains("aspNetDisabled", Regex.Match(b.Html, "<input[^>]*id=""btnNew""[^>]*>").Value)
            Assert.Contains("aspNetDisabled", Regex.Match(b.Html, "<input[^>]*id=""btnSave""[^>]*>").Value)
            Post(b, "txtProject", "txtProject", d.P)
            Post(b, Target(b.Html, d.E1))
            Assert.Contains("aspNetDisabled", Regex.Match(b.Html, "<input[^>]*id=""cmddelete""[^>]*>").Value)
            Assert.DoesNotContain("aspNetDisabled", Regex.Match(b.Html, "<input[^>]*id=""cmdUpdate""[^>]*>").Value)
        Finally
            Exec("UPDATE Miscellaneous SET SecurityOn = 0")
        End Try
    End Sub
End Class
