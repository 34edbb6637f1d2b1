Imports System.Configuration

Public Class ConnectionTest
    Inherits System.Web.UI.Page
    Protected WithEvents LblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents btnTest As System.Web.UI.WebControls.Button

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
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        Dim cn As New SqlClient.SqlConnection

        Try
            cn.ConnectionString = ConfigurationSettings.AppSettings("Datasource")
            '--- open Connection
            cn.Open()
            LblStatus.Text = "Connection Established..."

            '--- Close Connection
            cn.Close()
        Catch ex As Exception
            LblStatus.Text = "Connection Error:" & ex.ToString
        End Try
    End Sub
End Class
