' The start, the dialogs of the main form and the exit.
Public Class ProgramTests

    <Fact>
    Sub StartsTheMainFormReadyAndExitStopsTheWorker()
        ' Points the port list at a path the test never creates, so the program starts against it
        ' with no device set up.
        My.Settings.Ports = New StringCollection From {"/tmp/prime-test-none"}
        Dim Main As frmMain = Nothing
        Dim Status As String = ""
        ' My.Application.Run blocks until the main form closes, so this timer does the test's work
        ' from inside the message loop once it is running.
        Dim Clock As New Timer With {.Interval = 1000}
        AddHandler Clock.Tick,
            Sub()
                ' Stopping first makes the handler run just once.
                Clock.Stop()
                Main = PmGlobals.MainForm
                ' The status text is read here because the form is disposed by the time Run
                ' returns.
                Status = Main.StatusText.Text
                Main.ExitToolStripMenuItem.PerformClick()
            End Sub
        Clock.Start()
        My.Application.Run(New String() {})
        Assert.Equal("MICROClimate Prime", Main.Text)
        Assert.Equal("Ready", Status)
        Assert.NotNull(Main.BackgroundImage)
        Assert.NotNull(Main.Icon)
        Assert.True(Main.IsDisposed)
        ' Exiting through the menu must leave Worker as Nothing.
        Assert.Null(Worker)
    End Sub

    <Fact>
    Sub AboutShowsTheProgramAndItsVersion()
        Dim Main As frmMain = StartMain("/tmp/prime-test-none")
        Dim Shown As String = ""
        Answer(Sub() Main.AboutToolStripMenuItem.PerformClick(), Other:=
            Sub(Dialog)
                ' The dialog arrives as a Form and is narrowed to its own type by implicit
                ' conversion.
                Dim About As frmAbout = Dialog
                Shown = About.lblTitle.Text & " " & About.lblVersion.Text
                About.btnOK.PerformClick()
            End Sub)
        Main.Close()
        Assert.Contains("MICROClimate Prime", Shown)
        Assert.Contains("Version 1.0.0", Shown)
    End Sub

    <Fact>
    Sub CommunicationsOkAppliesThePortListAndAnEmptyListIsAuto()
        Dim Main As frmMain = StartMain("/tmp/prime-test-a")
        Dim Shown As String = ""
        Dim Typed As String = "/tmp/prime-test-b" & vbCrLf & " /tmp/prime-test-c "
        Dim Edit As Action(Of Form) =
            Sub(Dialog)
                Dim Comms As frmComms = Dialog
                Shown = Comms.txtPorts.Text
                Comms.txtPorts.Text = Typed
                Comms.btnOK.PerformClick()
            End Sub
        Answer(Sub() Main.CommunicationsToolStripMenuItem.PerformClick(), Other:=Edit)
        Assert.Equal("/tmp/prime-test-a", Shown.Trim)
        ' Saving and reloading shows the list reached the stored settings, not only memory.
        My.Settings.Save()
        My.Settings.Reload()
        Assert.Equal({"/tmp/prime-test-b", "/tmp/prime-test-c"}, My.Settings.Ports.Cast(Of String))
        Assert.Equal({"/tmp/prime-test-b", "/tmp/prime-test-c"}, PmGlobals.Ports.Cast(Of String))

        ' An empty list must come back as the single entry "Auto".
        Typed = ""
        Answer(Sub() Main.CommunicationsToolStripMenuItem.PerformClick(), Other:=Edit)
        Main.Close()
        Assert.Equal("Auto", PmGlobals.Ports(0))
    End Sub

End Class
