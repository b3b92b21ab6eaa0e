' Holds per-instance state for a partial page class: string defaults, an empty DataSet, change
' flags cleared to False, an interval count and three empty string-to-integer lookups, all set by
' field initializers each time a page object is constructed.
Imports System.Web.UI.WebControls
Imports WebSuite.Base
Imports WebSuite.BaseClass
Imports WebSuite.BQWS_EmployeeData
Imports BQTasks.ProjectPlanningDetails
Imports BQTasks.FilteredTaskList
Imports WebSuite.BQWS5_TimeOffDatabase
Imports BQTasks.ManageBQActivities
Imports System.Collections.Generic
Imports BQTasks.ManageBQTasks
Imports System.Web.Configuration
Imports Microsoft.Web.UI.WebControls
Imports System.Data

Namespace AllocateHrsUnits
Partial Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

    Dim fs_FirstDay As String = "1"
    Dim fs_FromDateString As String = ""
    Dim fds_Allocation As New DataSet
    Dim fb_ChangePredecessorTask As Boolean = False
    Dim fb_DelayChanged As Boolean = False
    ''' <summary>
    ''' No initializer, so this starts at 0 until assigned.
    ''' </summary>
    Dim fn_DelayValue As Integer
    Dim fb_EndDateChanged As Boolean = False
    Dim fi_NumberofIntervals As Int16 = 5

    ''' <summary>
    ''' Keys are case-sensitive by default, and Add throws on a duplicate key.
    ''' </summary>
    Dim colCalViewGrid As New Dictionary(Of String, Integer)
    Dim colCalViewGridChild As New Dictionary(Of String, Integer)
    Dim colEmpControlDataGrid As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' The initializers above still run before this empty body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
