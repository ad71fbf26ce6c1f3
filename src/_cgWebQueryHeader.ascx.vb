Imports System.Web
Imports System.Drawing
Imports cgWebQuery.cgWebQuerySupportRoutines

Public MustInherit Class cgWebQueryHeader
    Inherits System.Web.UI.UserControl

    Protected WithEvents lblSystemHelp As System.Web.UI.WebControls.Label
    Protected WithEvents MSLogo As System.Web.UI.WebControls.Image
    Protected WithEvents ddlHelp As System.Web.UI.WebControls.DropDownList
    Protected WithEvents imgGaldeTorLogo As System.Web.UI.WebControls.Image
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sets Cache-Control to private for the whole page response, not just this control, so
        ' shared proxies never store a page that carries the date.
        Response.Cache.SetCacheability(HttpCacheability.Private)

        ' Runs on every request, postbacks included, so the date stays current; the "Long Date"
        ' format follows the server culture.
        lblDate.Text = Format(Now(), "Long Date")
        lblDate.ForeColor = Color.White
        lblDate.Font.Bold = True

        ' Bind only on first load; view state restores the items, and rebinding on postback would
        ' reset the selection before SelectedIndexChanged runs.
        If Not IsPostBack Then
            ddlHelp.DataSource = cgWebQueryGetSystemHelpFile(Me.Page)
            ddlHelp.DataTextField = "Text"
            ddlHelp.DataValueField = "Value"
            ddlHelp.DataBind()
        End If

    End Sub

    Private Sub ddlHelp_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlHelp.SelectedIndexChanged
        ' Choosing the first entry opens nothing.
        If ddlHelp.SelectedIndex > 0 Then
            cgWebQueryOpenHelpInNewWindow(Me.Page, "SystemHelp", ddlHelp.SelectedItem.Value)
        End If
    End Sub

End Class
