Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports cgWebQuery.cgWebQuerySupportRoutines

Public Class Oracle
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

    Protected WithEvents btnGO As System.Web.UI.WebControls.Button
    Protected WithEvents rbDataBase As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents grdCustomers As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' The query runs on every load, postbacks included, so the grid always reflects the radio
    ''' selection posted with that request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Dim oConn As Object
            Dim sSQL As String


            ' FindByText returns Nothing when no item has the text "Oracle"; reading Selected then
            ' throws, and the general catch below shows that as a message.
            If rbDataBase.Items.FindByText("Oracle").Selected Then
                ' RowNum < 25 returns at most 24 rows; the SQL Server branch returns at most 10.
                sSQL = "SELECT * FROM SCF_Bank Where RowNum < 25"
                oConn = GetConnectionToCSI00WSP02()
            Else
                sSQL = "SELECT TOP 10 * FROM SUN_SAP_VENDORS"
                oConn = GetConnectionToSSI()
            End If

            cgWebQueryBindDataGridToDataTable(grdCustomers, Nothing)  'THIS PAGE WILL NEVER EXPORT TO EXCEL

            ' oConn is typed Object so that either an OleDbConnection or a SqlConnection can be
            ' passed to the same helper.
            cgWebQueryBindDataGridToDataTable(grdCustomers, cgWebQueryGetDataTableFromSqlText(sSQL, oConn, Nothing, False))

        Catch oleExc As OleDb.OleDbException
            ' The specific catches must stay ahead of the general Exception catch. Each one only
            ' shows the error text in a message box.
            cgWebQueryWebMsgBox(Page, oleExc.Message)
        Catch sqlExc As SqlException
            cgWebQueryWebMsgBox(Page, sqlExc.Message)
        Catch exc As Exception
            cgWebQueryWebMsgBox(Page, exc.Message)
        Finally

        End Try


    End Sub

#Region " Data Connectors "

    ''' <summary>
    ''' New OleDbConnection does not open the connection; opening and disposing it are left to the
    ''' caller.
    ''' </summary>
    Public Function GetConnectionToBSS() As System.Data.OleDb.OleDbConnection

        Dim sData As String
        Dim sProvider As String
        Dim sUser As String
        Dim sPass As String

        sProvider = "Provider=OraOLEDB.Oracle;" '(MS OLE DB for Oracle for efficiency use "OraOLEDB.Oracle;" for Microsoft use "MSDAORA") 
        sData = "Data Source=bss;"       'your database source on the oracle lister??? instance
        sUser = "User ID=support;"
        sPass = "Password=YOUR_PASSWORD"

        Return New System.Data.OleDb.OleDbConnection(sProvider & sData & _
                                                    sUser & sPass)

    End Function

    Public Function GetConnectionToCSI00WSP02() As System.Data.OleDb.OleDbConnection

        Dim sData As String
        Dim sProvider As String
        Dim sUser As String
        Dim sPass As String

        sProvider = "Provider=OraOLEDB.Oracle;" '(MS OLE DB for Oracle for efficiency use "OraOLEDB.Oracle;" for Microsoft use "MSDAORA") 
        sData = "Data Source=scf;"       'your database source on the oracle lister??? instance
        sUser = "User ID=SYSTEM;"
        sPass = "Password=YOUR_PASSWORD"

        Return New System.Data.OleDb.OleDbConnection(sProvider & sData & _
                                                    sUser & sPass)

    End Function

    ''' <summary>
    ''' This returns a SqlClient connection, a different type from the OLE DB connections above.
    ''' </summary>
    Public Function GetConnectionToSSI() As System.Data.SqlClient.SqlConnection

        Dim sPath As String

        sPath = "Data Source=LocalHost;Initial Catalog=SSI;" & _
            "User Id=sa;Password=YOUR_PASSWORD"

        Return New System.Data.SqlClient.SqlConnection(sPath)

    End Function


#End Region

End Class
