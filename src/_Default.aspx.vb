Public Class _Default
    Inherits System.Web.UI.Page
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

    ''' <summary>
    ''' This page renders nothing. The session settings must be stored before the redirect, because
    ''' Response.Redirect ends the response and no later code runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        cgWebQuerySupportRoutines.cgWebQuerySessionVariables(Me.Page, "", "Northwind", "", True, True, "", "", "", "")
        Response.Redirect("cgWebQuery.aspx")
    End Sub

End Class
