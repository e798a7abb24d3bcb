Imports System.ServiceProcess

Public Class frmControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'NOTE:  the service name may be different on another system...but the command number would be the same logically
    '  This order will be correct as long as the service code does NOT change.  However, if the service code is changed by
    '  inserting a constant in the middle of the list, this will break.
    Dim moSC As New ServiceController("FileChangeMonitor", ".")
    Dim msCommands() As String = New String() {"Run File Check", "Run Summary Check", "Send Test Email", "Toggle Trace Logging", "Reset Summary Counts", "Reset Service"}


    ' The main entry point for the application.
    <STAThread()> Shared Sub Main()
        Application.Run(New frmControl)
    End Sub

    Private Sub frmControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cboCommand.DataSource = msCommands
        Dim sLabel As String
        sLabel = "Service Name: " & moSC.ServiceName & vbCrLf
        sLabel &= "Display Name: " & moSC.DisplayName & vbCrLf
        sLabel &= "Status: " & moSC.Status.ToString
        lblControlInfo.Text = sLabel
    End Sub

    Private Sub btnAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAction.Click
        ' Status is cached by ServiceController, so without Refresh a stale Running value could
        ' send a command to a stopped service.
        moSC.Refresh()
        ' When not running, the click does nothing and shows nothing.
        If moSC.Status = ServiceControllerStatus.Running Then
            ' Windows gives custom service commands the codes 128 to 255, so list position maps
            ' straight to a code: "Run File Check" at index 0 sends 128, "Reset Service" at index
            ' 5 sends 133.
            moSC.ExecuteCommand(cboCommand.SelectedIndex + 128)
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        moSC.Refresh()
        Dim sLabel As String
        sLabel = "Service Name: " & moSC.ServiceName & vbCrLf
        sLabel &= "Display Name: " & moSC.DisplayName & vbCrLf
        sLabel &= "Status: " & moSC.Status.ToString
        lblControlInfo.Text = sLabel
    End Sub
End Class
