Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Web page for running SQL against the database named by the "DataSource" app setting. On the
''' first request it fills DrpTables with the names of the user tables. Run and grid paging send the
''' query text box through PopulateData into DataGrid1. Execute runs the DDL text box without
''' reading results, and Structure shows the column schema of the selected table. Each handler puts
''' any exception message into LblError, and Page_Load must give the shared connection its
''' connection string before any handler uses it.
''' </summary>
Public Class DBClient
    Inherits System.Web.UI.Page
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtQuery As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnRun As System.Web.UI.WebControls.Button
    Protected WithEvents txtDDL As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents BtnExecute As System.Web.UI.WebControls.Button
    Protected WithEvents LblError As System.Web.UI.WebControls.Label
    Protected WithEvents lblTable As System.Web.UI.WebControls.Label
    Protected WithEvents DrpTables As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LblTableCount As System.Web.UI.WebControls.Label
    Protected WithEvents BtnStructure As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LblTime As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' This connection has no connection string until Page_Load sets one, and BtnExecute_Click and
    ''' PopulateData both use it.
    ''' </summary>
    Dim oConDB As New SQLClient.SQLConnection
    Dim StrSql As String
    Dim Adap As SQLClient.SQLDataAdapter
    Dim DR As SQLClient.SQLDataReader
    ''' <summary>
    ''' Holds the latest result filled by PopulateData, which the paging handler binds again.
    ''' </summary>
    Dim DS As DataSet

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        DrpTables.Attributes.Add("OnClick", "javascript:ShowSql();")
        ' This is set on every request, postbacks included, because the page object and its fields
        ' are created anew each time.
        oConDB.ConnectionString = ConfigurationSettings.AppSettings("DataSource")
        LblTime.Text = DateTime.Now

        ' Only the first request queries the table list.
        If Not IsPostBack Then
            ' Type 'u' limits the list to user tables.
            Dim strSqlTable As String = "Select name from SysObjects where type='u'"
            Dim oDacTable As New SqlClient.SqlDataAdapter(strSqlTable, oConDB)
            Dim oDtTable As New DataTable
            ' Fill opens and closes the closed connection itself, so no Open call is needed here.
            oDacTable.Fill(oDtTable)
            LblTableCount.Text = "Total Tables :" & oDtTable.Rows.Count
            DrpTables.DataSource = oDtTable
            '-- Table Name has no Column so assume first column is table name 
            DrpTables.DataTextField = oDtTable.Columns(0).Caption
            ' The value is the table name, which BtnStructure_Click reads as SelectedValue.
            DrpTables.DataValueField = oDtTable.Columns(0).Caption
            ' The page-wide DataBind is what binds the drop-down to its data source.
            Me.DataBind()

        End If
    End Sub

    Private Sub BtnExecute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExecute.Click
        LblError.Text = "" ''-- Clear Error

        Try
            Dim StrSql As String
            StrSql = txtDDL.Text
            Dim cmdString As New SQLClient.SqlCommand(StrSql, oConDB)
            ' The explicit Open is needed because ExecuteNonQuery, unlike Fill, does not open the
            ' connection.
            oConDB.Open()
            cmdString.ExecuteNonQuery()

        Catch ex As Exception
            LblError.Text = ex.Message
        Finally
            ' This runs even when Open or the command fails, so the shared connection is not left
            ' open.
            oConDB.Close()
        End Try
    End Sub
    '-- For Select Statement

    Private Sub PopulateData(ByVal sql)
        Try
            LblError.Text = "" ''-- Clear Error
            DS = New DataSet
            Adap = New SQLClient.SQLDataAdapter(sql, oConDB)

            'Initialize DataSet
            Adap.Fill(DS)

            'Show DataGrid
            DataGrid1.AutoGenerateColumns = True
            ' Only the first result set is shown. A statement that returns none makes Tables(0)
            ' throw, and the message goes to LblError.
            DataGrid1.DataSource = DS.Tables(0)
            DataGrid1.DataBind()
        Catch ex As Exception
            LblError.Text = ex.Message
        End Try
    End Sub

    Private Sub BtnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRun.Click
        PopulateData(txtQuery.Text)
    End Sub

    Private Sub BtnStructure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnStructure.Click
        Dim oConn As New SqlClient.SqlConnection
        Try
            oConn.ConnectionString = ConfigurationSettings.AppSettings("DataSource")

            oConn.Open()
            Dim StrSql As String

            ' The name is bracketed and each "]" is doubled, so a table named a]b becomes [a]]b].
            StrSql = "Select * from [" & Replace(DrpTables.SelectedValue, "]", "]]") & "]"
            Dim oCommand As New SqlClient.SqlCommand(StrSql, oConn)
            Dim oDt As New DataTable


            ' SchemaOnly returns column metadata without rows, and KeyInfo adds key details.
            Dim oreader As SqlClient.SqlDataReader = oCommand.ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)

            '--- Get Schema Table Object   
            oDt = oreader.GetSchemaTable()

            DataGrid1.DataSource = oDt
            Me.DataBind()

        Catch ex As Exception

            LblError.Text = ex.Message

        Finally
            oConn.Close()
        End Try
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        PopulateData(txtQuery.Text)
        ' PopulateData has already bound the grid at the old page, so the new index is set and the
        ' grid is bound again.
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        ' With a DataSet and no DataMember, the grid shows the first table, the same one
        ' PopulateData bound.
        DataGrid1.DataSource = DS
        DataGrid1.DataBind()

    End Sub
End Class
