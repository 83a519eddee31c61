' Shows a window whose single button opens a communications port through the driver library's own
' selection dialog and then closes it, and whose other button sends a user-typed string over that
' port. The button caption is the only record of whether the port is open.
Imports WCSC.Commdrv

Public Class Form1
    Inherits System.Windows.Forms.Form
    Private Port As New WCSC.Commdrv.CdrvLibNet()

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <STAThread()> Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Private Sub OpenClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenClose.Click
        ' The caption doubles as the open/closed state flag, and the ampersand sets the keyboard
        ' shortcut, so this text must match the assigned captions exactly.
        If OpenClose.Text = "&OpenPort" Then
            Dim resp As CdrvLibNet.CommStatus

            resp = Port.OpenComPortDialog(1 * 1024, 1 * 1024)
            If resp <> CdrvLibNet.CommStatus.CsOK Then
                MessageBox.Show("Error Opening Port")
            Else
                ' Reached only when the status is CsOK, so a failed open leaves the button ready
                ' to open again.
                OpenClose.Text = "&ClosePort"
            End If
        Else
            ' No status is checked here, so the caption always returns to the open state.
            Port.CloseComPort()
            OpenClose.Text = "&OpenPort"
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub PutString_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PutString.Click
        Dim resp As CdrvLibNet.CommStatus
        Dim outval As String

        outval = InputBox("String to output")
        ' Cancelling the input box yields an empty string, which is still passed to the port.
        resp = Port.PutString(outval)
        If resp <> CdrvLibNet.CommStatus.CsOK Then
            MsgBox("Error sending string")
        End If
    End Sub
End Class
