Imports System.Reflection

' What the tests share: the message loop, answers to modal dialogs, the device stand-in on a
' pseudo-terminal and the main form started on a port list.
Module Helpers

    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)

    Function FindRoot(ByVal Folder As String) As String
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Return Folder
    End Function

    ' Runs the message loop until Done is true or Seconds have passed; returns Done.
    Function Pump(ByVal Done As Func(Of Boolean), Optional ByVal Seconds As Double = 15) As Boolean
        Dim Start As DateTime = Now
        Do Until Done()
            If (Now - Start).TotalSeconds > Seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ' Runs Action while answering its modal dialogs as a user would: a message box is closed and
    ' its text returned, a file dialog gets FileName typed and its Save or Open button pressed, and
    ' any other dialog is handed to Other.
    Function Answer(ByVal Action As Action, Optional ByVal FileName As String = "", Optional ByVal Other As Action(Of Form) = Nothing) As List(Of String)
        Dim Messages As New List(Of String)
        Dim Clock As New Timer With {.Interval = 200}
        AddHandler Clock.Tick,
            Sub()
                For Each Dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.Modal).ToArray
                    If Dialog.GetType.Name = "MessageBoxForm" Then
                        Messages.Add(Dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialog))
                        Dialog.Close()
                    ElseIf Dialog.GetType.Name = "DialogForm" Then
                        Dialog.Controls.Cast(Of Control).Where(Function(C) C.GetType Is GetType(ComboBox))(1).Text = FileName
                        Dialog.Controls.OfType(Of Button).First(Function(B) B.Text = "Save" OrElse B.Text = "Open").PerformClick()
                    ElseIf Other IsNot Nothing Then
                        Other(Dialog)
                    End If
                Next
            End Sub
        Clock.Start()
        Try
            Action()
        Finally
            Clock.Dispose()
        End Try
        Return Messages
    End Function

    ' The stand-in plays the device from State (a file in stubs/) on the pseudo-terminal Link.
    Class Device
        Implements IDisposable
        Public ReadOnly Link As String = "/tmp/prime-test-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim Socat As Process
        Dim Ready As Boolean

        ' Waits until the stand-in says its memory is loaded, so that the first search finds it.
        Sub New(ByVal State As String)
            Dim Start As New ProcessStartInfo("bash", String.Format("{0}/stubs/device.sh {1} {2}", Root, Link, Path.Combine(Root, "stubs", State)))
            Start.UseShellExecute = False
            Start.RedirectStandardError = True
            Socat = Process.Start(Start)
            AddHandler Socat.ErrorDataReceived, Sub(Sender, E) If E.Data = "ready" Then Ready = True
            Socat.BeginErrorReadLine()
            Pump(Function() Ready AndAlso File.Exists(Link), 30)
        End Sub

        ' The stand-in stops answering for Seconds, as a device that is cut off for a while.
        Sub Silence(ByVal Seconds As Double)
            Process.Start("kill", "-STOP " & Socat.Id).WaitForExit()
            Threading.Tasks.Task.Delay(TimeSpan.FromSeconds(Seconds)).ContinueWith(Sub(T) Process.Start("kill", "-CONT " & Socat.Id))
        End Sub

        ' A test that failed may have left the worker polling the port, and the port open.
        Sub Dispose() Implements IDisposable.Dispose
            UpdStop()
            Try
                CommsClose()
            Catch
            End Try
            Socat.Kill()
            Socat.WaitForExit()
            File.Delete(Link)
        End Sub
    End Class

    ' Starts the main form as the program does, with the port list set first so that no other
    ' port is probed, and the device data of an earlier test cleared.
    Function StartMain(ByVal ParamArray Ports As String()) As frmMain
        My.Settings.Ports = New StringCollection
        My.Settings.Ports.AddRange(Ports)
        PrimeData = New PData
        LocalData = New PData
        UpdQueue.Clear()
        UpdPause = False
        Dim Main As New frmMain
        Main.Show()
        Return Main
    End Function

    ' Starts the main form on the stand-in and waits until the device is listed and read.
    Function StartSynced(ByVal Device As Device) As frmMain
        Dim Main As frmMain = StartMain(Device.Link)
        Assert.True(Pump(Function() Main.DeviceList.Items.Count > 0 AndAlso PrimeData.LogHdr IsNot Nothing AndAlso PrimeData.LogHdr.Length = 4 AndAlso UpdQueue.Count = 0))
        Return Main
    End Function

    ' Holds the worker and drops the answers it still had coming, so that only a test's own
    ' requests are answered.
    Sub HoldWorker()
        PauseUpdates(True)
        Threading.Thread.Sleep(200)
        CommsPort.DiscardInBuffer()
    End Sub

    ' The tab buttons' captions, as the main form shows them.
    Function TabTitles(ByVal Main As frmMain) As String
        Return String.Join(" ", Main.Controls.OfType(Of Button).Where(Function(B) B.Name.StartsWith("btnTab")).Select(Function(B) B.Text))
    End Function

    Function Worker() As Threading.Thread
        Return GetType(frmMain).Assembly.GetType("Prime_Setup.PmData").GetField("UpdThread", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

End Module
