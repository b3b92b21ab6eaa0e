' Declares the code-behind page class for a purchase order form. It holds per-request working
' fields, one shared flag, and WithEvents references to its server controls: image buttons paired
' with link buttons for each toolbar command, a total-amount label, a data grid inside a panel,
' and an alert panel with OK and cancel buttons. Because the controls are declared WithEvents,
' handler methods in the class can bind to their events through Handles clauses. The Imports bring
' the SqlClient, Crystal Reports, charting and drawing namespaces into scope for the class's code.
#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing

#End Region

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage


#Region "Page Constants"

    ''' <summary>
    ''' Instance fields like this one last for a single request only, because ASP.NET creates a new
    ''' page object for every request, so values set here are gone on the next postback unless they
    ''' are saved somewhere else, such as view state or session.
    ''' </summary>
    Dim dtPoDet As DataTable
    Dim lsTemp As String
    Dim dt As DataTable
    ''' <summary>
    ''' With no As clause this field has type Object and starts as Nothing, so any use of it is
    ''' late-bound.
    ''' </summary>
    Dim OldPNum
    ''' <summary>
    ''' This starts as an empty string rather than Nothing, so concatenating it or checking its
    ''' length works before anything is assigned.
    ''' </summary>
    Dim msg As String = ""
    Dim sortfield As String = ""
    ''' <summary>
    ''' Because this is Shared, a single value is held for the whole application domain. Every page
    ''' instance and every user's request read and change it at the same time, and it is not reset
    ''' when a new request starts.
    ''' </summary>
    Private Shared toggle As Boolean
    ''' <summary>
    ''' Like OldPNum, this is typed Object and stays Nothing until it is assigned.
    ''' </summary>
    Dim POGuidID
    ''' <summary>
    ''' DateTime is a value type, so until it is assigned this holds DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Dim ls_PODate2 As DateTime
#End Region

    '''<summary>form1 control.</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>CommandPanel control.</summary>
    Protected WithEvents CommandPanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>cmdHelp control.</summary>
    Protected WithEvents cmdHelp As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkHelp control.</summary>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdPrint control.</summary>
    Protected WithEvents cmdPrint As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkPrint control.</summary>
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdDelete control.</summary>
    Protected WithEvents cmdDelete As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkDelete control.</summary>
    Protected WithEvents lnkDelete As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdWorkFlow control.</summary>
    Protected WithEvents cmdWorkFlow As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkWorkFlow control.</summary>
    Protected WithEvents lnkWorkFlow As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdRI control.</summary>
    Protected WithEvents cmdRI As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>LinkBtnRI control.</summary>
    Protected WithEvents LinkBtnRI As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdSubmit control.</summary>
    Protected WithEvents cmdSubmit As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkSubmit control.</summary>
    Protected WithEvents lnkSubmit As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdCancel control.</summary>
    Protected WithEvents cmdCancel As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkCancel control.</summary>
    Protected WithEvents lnkCancel As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>CmdClone control.</summary>
    Protected WithEvents CmdClone As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>LnkClone control.</summary>
    Protected WithEvents LnkClone As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdUpdate control.</summary>
    Protected WithEvents cmdUpdate As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>lnkUpdate control.</summary>
    Protected WithEvents lnkUpdate As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdSave control.</summary>
    Protected WithEvents cmdSave As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>LnkSave control.</summary>
    Protected WithEvents LnkSave As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdNew control.</summary>
    Protected WithEvents cmdNew As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>LnkNewRecord control.</summary>
    Protected WithEvents LnkNewRecord As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>cmdClose control.</summary>
    Protected WithEvents cmdClose As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>LnlClose control.</summary>
    Protected WithEvents LnlClose As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>lblTotAmt control.</summary>
    Protected WithEvents lblTotAmt As Global.System.Web.UI.WebControls.Label

    '''<summary>PanelViewGeneralPOTab control.</summary>
    Protected WithEvents PanelViewGeneralPOTab As Global.System.Web.UI.WebControls.Panel

    '''<summary>gridPreviousPO control.</summary>
    Protected WithEvents gridPreviousPO As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>PanelAlert control.</summary>
    Protected WithEvents PanelAlert As Global.System.Web.UI.WebControls.Panel

    '''<summary>lblTextDesc control.</summary>
    Protected WithEvents lblTextDesc As Global.System.Web.UI.WebControls.Label

    '''<summary>cmdPnlOk control.</summary>
    Protected WithEvents cmdPnlOk As Global.System.Web.UI.WebControls.Button

    '''<summary>cmdAlertCancel control.</summary>
    Protected WithEvents cmdAlertCancel As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' The constructor adds nothing, so only the implicit call to BasePage's parameterless
    ''' constructor runs.
    ''' </summary>
    Public Sub New()
    End Sub

End Class 'PurchaseOrder_PurchaseOrder
