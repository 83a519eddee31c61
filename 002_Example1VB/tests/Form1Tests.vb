' Drives the real Form1 on one end of a stubs/null-modem cable and uses the other end itself.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Temporary paths that the null-modem stub links to the two ends of its cable; the form is
    ''' given portLink, while the test reads from otherLink.
    ''' </summary>
    Private ReadOnly portLink As String = Path.GetTempPath() & "example1vb-tests-port"
    Private ReadOnly otherLink As String = Path.GetTempPath() & "example1vb-tests-other"
    Private ReadOnly nullModem As Process
    Private ReadOnly other As FileStream
    Private ReadOnly mainForm As New Example1VB.Form1()
    Private ReadOnly answerer As New Timer()
    Private ReadOnly answers As New Queue(Of String)()
    Private ReadOnly messages As New List(Of String)()

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries' folder, one parent at a time, until a folder containing
        ' stubs/null-modem is found.
        While Not File.Exists(dir & "/stubs/null-modem")
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        ' Removes any leftover link so the wait below only succeeds once the new stub has created
        ' it.
        File.Delete(otherLink)
        nullModem = Process.Start(dir & "/stubs/null-modem", portLink & " " & otherLink)
        ' Waits at most 50 × 100 ms = 5 s for the stub to create the link.
        For i As Integer = 1 To 50
            If File.Exists(otherLink) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Reads at the other end give up after 2 s, so bytes that never come fail the test.
        Process.Start("stty", "-F " & otherLink & " min 0 time 20").WaitForExit()
        ' A buffer size of 1 keeps the stream from holding back bytes, so Read returns what has
        ' arrived on the port.
        other = New FileStream(otherLink, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)

        ' Modal dialogs run their own message loop, so this timer still ticks every 200 ms while a
        ' dialog blocks the click below.
        answerer.Interval = 200
        AddHandler answerer.Tick, AddressOf AnswerDialog
        answerer.Start()
        mainForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Dispose()
        mainForm.Dispose()
        other.Dispose()
        nullModem.Kill()
    End Sub

    ' Answers each dialog in turn: a queued text is typed and accepted, Nothing (or nothing
    ' queued) presses Escape. What a message box said is kept.
    Private Sub AnswerDialog(ByVal sender As Object, ByVal e As EventArgs)
        ' The last open form is taken as the current dialog; if it is the main form, no dialog is
        ' up.
        Dim dialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If dialog Is mainForm Then Return
        ' Only forms with a private msgbox_text field count as message boxes.
        Dim message As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If message IsNot Nothing Then messages.Add(message.GetValue(dialog))
        Dim answer As String = If(answers.Count > 0, answers.Dequeue(), Nothing)
        If answer IsNot Nothing Then dialog.ActiveControl.Text = answer
        ' Escape is the cancel button, used when there is no answer and one exists; otherwise the
        ' accept button is pressed.
        CType(If(answer Is Nothing AndAlso dialog.CancelButton IsNot Nothing, dialog.CancelButton, dialog.AcceptButton), IButtonControl).PerformClick()
    End Sub

    Private Function Click(ByVal name As String) As Control
        CType(mainForm.Controls(name), Button).PerformClick()
        ' Returns the control after the click so a test can check the Text its handler set.
        Return mainForm.Controls(name)
    End Function

    <Fact>
    Public Sub OpensSendsATypedStringAndCloses()
        answers.Enqueue(portLink)
        Assert.Equal("&ClosePort", Click("OpenClose").Text)
        answers.Enqueue("Hello, port")
        Click("PutString")
        Dim received(31) As Byte
        ' A single Read of up to 32 bytes must hold the whole string.
        Assert.Equal("Hello, port", System.Text.Encoding.ASCII.GetString(received, 0, other.Read(received, 0, 32)))
        Assert.Equal("&OpenPort", Click("OpenClose").Text)
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub CancelledPortDialogShowsTheErrorAndLeavesThePortClosed()
        answers.Enqueue(Nothing)
        Assert.Equal("&OpenPort", Click("OpenClose").Text)
        Assert.Equal({"Error Opening Port"}, messages)
    End Sub

    <Fact>
    Public Sub PutStringOnAClosedPortShowsTheError()
        ' The port was never opened here, so sending this text fails.
        answers.Enqueue("lost")
        Click("PutString")
        Assert.Equal({"Error sending string"}, messages)
    End Sub
End Class
