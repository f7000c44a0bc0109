' frmIFP against the System Analyzer stand-in (stubs/), linked as COM3 in the test's folder.
' Message boxes are answered by a timer, and their texts kept in Messages.
Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' The form under test; every open form other than this one is taken to be a message box.
    ''' </summary>
    Private ReadOnly Window As New frmIFP
    ''' <summary>
    ''' A Windows Forms timer, so its ticks only run while the UI thread pumps messages, such as in
    ''' the form's DoEvents wait loops or a modal box's own loop.
    ''' </summary>
    Private ReadOnly Answerer As New Timer With {.Interval = 200}
    ''' <summary>
    ''' Set before a click to choose how every message box is closed; one test sets Cancel to
    ''' decline a prompt.
    ''' </summary>
    Private Answer As DialogResult = DialogResult.OK
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Keeps every text txtProgress takes, so passing messages such as "Upgrade complete." can
    ''' still be checked after later text replaces them.
    ''' </summary>
    Private ReadOnly Progress As New List(Of String)
    Private Device As Process

    Public Sub New()
        AddHandler Answerer.Tick, AddressOf AnswerMessageBoxes
        AddHandler Window.txtProgress.TextChanged, Sub() Progress.Add(Window.txtProgress.Text)
        Answerer.Start()
        Window.Show()
    End Sub

    Private Sub AnswerMessageBoxes()
        ' Copied with ToList because setting DialogResult closes the box and changes OpenForms
        ' during the loop; each box's text is read from its private msgbox_text field.
        For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Window).ToList()
            Messages.Add(CStr(Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)))
            Box.DialogResult = Answer
        Next
    End Sub

    Private Sub StartDevice(ByVal Options As String)
        ' The arguments are FOLDER ".", then the serial and both versions that the connect test
        ' expects in txtSerial, txtVer and txtRefver. Standard output is redirected so DeviceLog
        ' can read it.
        Device = Process.Start(New ProcessStartInfo("mono", "SystemAnalyzer.exe . SA-12345 1.20 R7 " & Options) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waiting for the first line ensures the COM3 link exists before the form opens the port,
        ' and keeps that line out of DeviceLog.
        Device.StandardOutput.ReadLine()    ' "ready at ./COM3"
    End Sub

    Private Sub Connect(Optional ByVal Options As String = "")
        StartDevice(Options)
        Window.cmdIOcheck.PerformClick()
    End Sub

    ' What the stand-in printed: each command it handled, "stored ADDRESS" for each record.
    Private Function DeviceLog() As String()
        Device.Kill()
        Device.WaitForExit()
        Return Device.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Dispose()
        Window.Dispose()
        If Device IsNot Nothing AndAlso Not Device.HasExited Then Device.Kill()
        ' Removing the link leaves no COM3 behind, which the no-device test relies on.
        File.Delete("COM3")
    End Sub

    <Fact>
    Public Sub ConnectShowsTheDevicesSerialNumberAndVersions()
        Connect()
        Assert.Equal("SA-12345", Window.txtSerial.Text)
        Assert.Equal("1.20", Window.txtVer.Text)
        Assert.Equal("R7", Window.txtRefver.Text)
        Assert.True(Window.btnWrite.Enabled)
        Assert.Equal("Disconnect", Window.cmdIOcheck.Text)
    End Sub

    <Fact>
    Public Sub ProgramWritesEveryRecordOfTheTableThenRestartsTheDevice()
        Connect()
        Window.btnWrite.PerformClick()
        Assert.Contains("Upgrade complete.", Progress)
        Assert.Equal("System restart.", Window.txtProgress.Text)
        Dim Log As String() = DeviceLog()
        Assert.Equal(File.ReadAllLines("REF_data.txt").Where(Function(l) l.StartsWith("@")).Select(Function(l) "stored " & l.Substring(1, 4)),
                     Log.SkipWhile(Function(l) l <> "Ef").Where(Function(l) l.StartsWith("stored ")))
        ' The last two-letter line is the last command handled, so the restart must come after
        ' every record.
        Assert.Equal("Rs", Log.Last(Function(l) l.Length = 2))
    End Sub

    <Fact>
    Public Sub DisconnectRestartsTheDeviceAndClearsTheFields()
        Connect()
        Window.cmdIOcheck.PerformClick()
        Assert.Equal("System restart.", Window.txtProgress.Text)
        Assert.Equal("", Window.txtSerial.Text & Window.txtVer.Text & Window.txtRefver.Text)
        Assert.Equal("Connect", Window.cmdIOcheck.Text)
        Assert.False(Window.btnWrite.Enabled)
    End Sub

    <Fact>
    Public Sub ConnectWithoutADeviceReportsItAndKeepsProgramDisabled()
        Window.cmdIOcheck.PerformClick()
        Assert.StartsWith("Can't find System Analyzer.", Messages.Single())
        Assert.False(Window.btnWrite.Enabled)
        Assert.Equal("Connect", Window.cmdIOcheck.Text)
    End Sub

    <Fact>
    Public Sub ConnectToADeviceOutsideItsMainMenuStopsAfterTheLinkCheck()
        Connect("--not-in-menu")
        Assert.Equal("System Analyzer not in Main menu.", Messages.Single())
        Assert.False(Window.btnWrite.Enabled)
        ' A refused link check must be followed by no other command.
        Assert.Equal({"Lk"}, DeviceLog())
    End Sub

    <Fact>
    Public Sub ConnectAsksAgainForAVersionAnsweredWithoutAFrame()
        ' The first "Va" gets a bare Chr(6); the version still appearing shows the form asked
        ' again.
        Connect("--ack-first-va")
        Assert.Equal("1.20", Window.txtVer.Text)
        Assert.Equal("R7", Window.txtRefver.Text)
    End Sub

    <Fact>
    Public Sub ProgramWritesNothingWhenTheEraseIsNotAcknowledged()
        Connect("--no-erase")
        Window.btnWrite.PerformClick()
        Assert.Contains("Time out.", Progress)
        Assert.DoesNotContain("Upgrade complete.", Progress)
        Assert.DoesNotContain("Sf", DeviceLog())
    End Sub

    <Fact>
    Public Sub ProgramCancelledErasesAndWritesNothing()
        Connect()
        Answer = DialogResult.Cancel
        Window.btnWrite.PerformClick()
        Dim Log As String() = DeviceLog()
        Assert.DoesNotContain("Ef", Log)
        Assert.DoesNotContain("Sf", Log)
    End Sub

    <Fact>
    Public Sub ProgramStopsAtARecordReadBackWrong()
        Connect("--bad-readback")
        Window.btnWrite.PerformClick()
        Assert.Contains("Writing error.", Progress)
        Assert.DoesNotContain("Upgrade complete.", Progress)
        ' The first record's read-back is altered, so writing must stop after one store.
        Assert.Single(DeviceLog().Where(Function(l) l.StartsWith("stored ")))
    End Sub
End Class
