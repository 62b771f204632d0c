' What talks to the device: search, values, the worker and the data log, against the stand-in on a
' pseudo-terminal.
Public Class DeviceTests

    <Fact>
    Sub SearchFindsTheDeviceAndLeavesOutPortsWithNoDevice()
        ' Each test opens its own device process on a fresh link and disposes it at the end of the
        ' Using block.
        Using Prime As New Device("prime1.state")
            Dim Quiet As String = Prime.Link & "-quiet"
            ' socat creates a pseudo-terminal whose far side runs sleep, which never answers a
            ' frame. The search must therefore give up on this port rather than list it.
            Dim Silent As Process = Process.Start("socat", "PTY,link=" & Quiet & ",raw,echo=0 EXEC:""sleep 20""")
            ' The link appears only once socat has set it up. Searching before then would treat
            ' Quiet like the missing path.
            Pump(Function() File.Exists(Quiet), 5)
            ' The list mixes "Auto", a path with no file, a silent terminal and the real device.
            ' Only the device may come back, as "link,version,name".
            PmGlobals.Ports = New StringCollection From {"Auto", "/tmp/prime-test-none", Quiet, Prime.Link}
            Dim Found As ArrayList = FindPrimes()
            ' Cleanup runs before the assertion so that a failed check does not leave the silent
            ' socat running or its link file behind.
            CommsClose()
            Silent.Kill()
            File.Delete(Quiet)
            Assert.Equal({Prime.Link & ",12.05,Greenhouse"}, Found.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Sub WorkerMergesTheDeviceMemoryAndQueuesUpdates()
        Using Prime As New Device("prime1.state")
            PrimeData = New PData
            LocalData = New PData
            UpdQueue.Clear()
            ' The data holders and queue are reset first so the worker starts from empty. The list
            ' holds the one device in the same "link,version,name" form that the search returns.
            CommsInit(Prime.Link)
            Primes = New ArrayList From {Prime.Link & ",12.05,Greenhouse"}
            UpdInit()
            ' A four-byte log header is the sign that the worker has read the device. The test
            ' waits up to 10 seconds for it.
            Dim Synced As Boolean = Pump(Function() PrimeData.LogHdr.Length = 4, 10)
            ' The worker is stopped and the port closed inside the Using block, before the device
            ' process is killed. The asserts come after, so a failure still cleans up.
            UpdStop()
            CommsClose()
            Primes.Clear()
            Assert.True(Synced)
        End Using
        ' The device answers domain 1 at address version(0) * 256 + version(1). Version bytes 12
        ' and 05 therefore read back as &H1205.
        Assert.Equal(&H1205, CInt(PrimeData.Version))
        Assert.Equal("Greenhouse", LocalData.Name)
        Assert.Equal({10, 30}, {LocalData.Hours, LocalData.Minutes})
        Assert.Equal({16, 12, 26}, {LocalData.DayOfMonth, LocalData.Month, LocalData.Year})
        Assert.Equal(40, PrimeData.Settings.Length)
        Assert.Equal("Heater", Text.Encoding.ASCII.GetString(LocalData.Settings, 0, 6))
        ' The merge must have copied all 40 setting bytes into the local copy unchanged.
        Assert.Equal(PrimeData.Settings, LocalData.Settings)
        Assert.Equal(New Byte() {&H80, &H17, &H80, &H40, &H15, 0}, PrimeData.Readings)
        ' From the header layout: count 3, next record 1, and period bytes 2C and 01, which make
        ' 300.
        Assert.Equal(New Byte() {3, 1, &H2C, 1}, LocalData.LogHdr)
        ' Each domain may be queued more than once, so only the distinct ones are compared: 1 and
        ' 3 to 7, with no log domain 8.
        Assert.Equal(New Byte() {1, 3, 4, 5, 6, 7}, UpdQueue.Cast(Of Byte).Distinct.OrderBy(Function(D) D))
    End Sub

    ' A device asked for settings past its last, as after a switch from a larger one, answers an
    ' empty block: that ends the domain as any block shorter than 16 does.
    <Fact>
    Sub AnEmptySettingsBlockEndsTheDomain()
        Dim State As String = Path.GetTempFileName
        ' Dropping these eight bytes leaves 32 in settings. The blocks at 0 and 16 are then both
        ' full, so the next request is at 32. There Last = Min(32, 48) = 32, and Take(Max(0, 0))
        ' sends no data.
        File.WriteAllText(State, File.ReadAllText(Path.Combine(Root, "stubs", "prime1.state")).Replace("01 80 00 FD 00 07 1E 13", ""))
        Using Prime As New Device(State)
            ' StartSynced asserts that the header arrived and the queue emptied, so the test fails
            ' if the empty block stalls the worker.
            StartSynced(Prime).Close()
        End Using
    End Sub

    <Fact>
    Sub EditsAreWrittenToTheDeviceAndComeBack()
        Using Prime As New Device("prime1.state")
            Dim Main As frmMain = StartSynced(Prime)
            Main.SelectTab("R")
            ' The edit starts a countdown; leaving the tab is what sends it.
            CurrentTab.Controls("RSetpoint").Text = "26.5"
            ' Leaving the tab sends the edit at once; the other is sent when typing pauses.
            Main.SelectTab("Log")
            CurrentTab.Controls("LogPeriod").Text = "600"
            ' Both values must come back through the device's memory, in the display forms "26.50
            ' C" and "600".
            Dim Back As Boolean = Pump(Function() GetValueString("RSetpoint") = "26.50 C" AndAlso GetValueString("LogPeriod") = "600")
            Main.Close()
            Assert.True(Back)
        End Using
    End Sub

    ' Opens the data log on the stand-in playing State, as Data Logging does, hands its first view
    ' to Check, then updates it once and returns the rows. A Silent device does not answer for a
    ' while: the first upload's header request, then the update's first record request.
    Function UploadRows(ByVal State As String, Optional ByVal Check As Action(Of frmDatalog) = Nothing, Optional ByVal Silent As Boolean = False) As DataRow()
        Using Prime As New Device(State)
            Dim Main As frmMain = StartSynced(Prime)
            If Silent Then
                ' The worker is held and earlier answers are dropped. The device is then frozen
                ' with SIGSTOP while the data log opens, so the log's first request waits 1.5
                ' seconds.
                HoldWorker()
                Prime.Silence(1.5)
            End If
            Main.btnDatalog.PerformClick()
            Dim Log As frmDatalog = LogForm
            ' The heading is read before Check runs, because Check may load or clear the grid.
            Dim Heading As String = Log.LogView.Columns("Temp0").HeaderText
            If Check IsNot Nothing Then Check(Log)
            If Silent Then
                ' The answers to a header and a day request (9 and 11 bytes) wait on the line.
                HoldWorker()
                ' These two requests are answered but never read by the worker. The wait for 20
                ' buffered bytes makes sure both are queued before the second freeze.
                CommsTxRecord(7, 0)
                CommsTxRecord(4, 0)
                Pump(Function() CommsRxReady() >= 20)
                Prime.Silence(1.5)
            End If
            Log.UpdateToolStripMenuItem.PerformClick()
            ' The rows come from the "Log" table of the DataSet bound to the grid after the
            ' update.
            Dim Rows As DataRow() = CType(Log.LogView.DataSource, DataSet).Tables("Log").Select
            Log.ExitToolStripMenuItem.PerformClick()
            Main.Close()
            ' The first temperature column is titled with the RName value plus " Temp".
            Assert.Equal(GetStringByName("=RName") & " Temp", Heading)
            Return Rows
        End Using
    End Function

    ''' <summary>
    ''' Each row becomes its time as HH:mm, then for each of Loops channels the temperature as "
    ''' 0.00" and the output as " 0.0". Rows are joined by "|", for example "09:55 22.00 100.0 20.50
    ''' 0.0".
    ''' </summary>
    Function Show(ByVal Rows As DataRow(), ByVal Loops As Integer) As String
        Return String.Join("|", Rows.Select(Function(Row) CDate(Row("Time")).ToString("HH:mm") & String.Concat(Enumerable.Range(0, Loops).Select(
            Function(J) Format(Row("Temp" & J), " 0.00") & Format(CDbl(Row("Output" & J)), " 0.0")))))
    End Function

    <Fact>
    Sub EachListedDeviceShowsItsOwnLayoutAndValues()
        Using Prime1 As New Device("prime1.state"), Prime2 As New Device("prime2.state")
            Dim Main As frmMain = StartMain(Prime1.Link, Prime2.Link)
            ' Both devices must be found before either can be selected.
            Dim Listed As Boolean = Pump(Function() Main.DeviceList.Items.Count = 2)
            Dim Names As String = String.Join(" ", Main.DeviceList.Items.Cast(Of String))
            ' An edit still counting down is not carried over to the other device's fields.
            Main.SelectTab("R")
            ' Typing starts a countdown on the first device's field. Switching device before it
            ' fires must neither write it to the second device nor raise a message.
            CurrentTab.Controls("RCal").Text = "1"
            Dim Second As Boolean
            Dim Messages As List(Of String) = Answer(
                Sub()
                    Main.DeviceList.SelectedIndex = 1
                    ' The second device has three loops and shows Fahrenheit, so its tabs and
                    ' reading differ from the first device's.
                    Second = Pump(Function() TabTitles(Main) = "Status Device Bench1 Bench2 Mist Log" AndAlso CurrentTab.Controls("RTemp").Text = "75.20 F")
                End Sub)
            Main.DeviceList.SelectedIndex = 0
            ' Switching back must rebuild the first device's two-loop layout in Celsius.
            Dim First As Boolean = Pump(Function() TabTitles(Main) = "Status Device Heater Vent Log" AndAlso CurrentTab.Controls("RTemp").Text = "23.50 C")
            Main.Close()
            Assert.True(Listed)
            Assert.Equal("Greenhouse Nursery", Names)
            Assert.Empty(Messages)
            Assert.True(Second, "second")
            Assert.True(First, "first")
        End Using
    End Sub

    <Fact>
    Sub DataLogUploadsTheRecordsInCAndF()
        Dim Hidden As Boolean
        ' This run uses the silent path, so both the first upload and the update meet a device
        ' that is briefly cut off. The device has two loops, so Temp2 must be hidden.
        Dim Rows As DataRow() = UploadRows("prime1.state", Sub(Log) Hidden = Not Log.LogView.Columns("Temp2").Visible, Silent:=True)
        Assert.True(Hidden)
        ' Three records five minutes apart, each showing two temperature and output pairs.
        Assert.Equal("09:55 22.00 100.0 20.50 0.0|10:00 22.75 75.3 21.00 0.0|10:05 23.50 50.2 21.25 0.0", Show(Rows, 2))
        Rows = UploadRows("prime2.state", Sub(Log) Hidden = Not Log.LogView.Columns("Temp2").Visible)
        Assert.False(Hidden)
        ' The three-loop device shows Temp2 and reads in Fahrenheit.
        Assert.Equal("08:00 75.20 100.0 72.50 25.1 68.00 0.0|08:10 75.65 50.2 72.95 12.5 68.90 50.2", Show(Rows, 3))
    End Sub

    ' A full log of 168 records is read from its oldest, SampleNo (2 here), on, and a record from a
    ' day of the week later than the device's today (3) is from before the week wrapped.
    <Fact>
    Sub DataLogReadsAFullLogOldestFirstAcrossTheWeek()
        Dim State As String = Path.GetTempFileName
        Dim Newest As DateTime = Today.AddHours(9.5)
        ' The 168 times run 30 minutes apart, ending at 09:30 today.
        Dim Times As DateTime() = Enumerable.Range(0, 168).Select(Function(K) Newest.AddMinutes(-30 * (167 - K))).ToArray
        Dim Log As New List(Of String)
        For Record As Integer = 0 To 167
            ' Record r holds Times((r + 166) Mod 168). Record 0 is Times(166), record 1 is the
            ' newest (167) and record 2 is the oldest (0), so record 2 is where reading must
            ' start.
            Dim Sample As DateTime = Times((Record + 166) Mod 168)
            ' Day of week in bits 13 and up, hour in bits 8 to 12, minute below. The oldest time
            ' is 74 hours before 09:30, which is 22:00 four days back. Its day is (3 - 4 + 7) Mod
            ' 7 = 6, which is later than today's 3.
            Dim Word As Integer = ((3 + (Sample.Date - Today).Days + 7) Mod 7) << 13 Or Sample.Hour << 8 Or Sample.Minute
            ' The word is written low byte first, as the log format requires; the channel bytes
            ' are the same on every record.
            Log.Add(String.Format("log = {0:X2} {1:X2} 00 14 80 00 14 00 00 00 00", Word And 255, Word >> 8))
        Next
        ' The original log lines are replaced. The header is rewritten with count A8 (168) and
        ' next record 02, so the log is full.
        File.WriteAllLines(State, File.ReadAllLines(Path.Combine(Root, "stubs", "prime1.state")).Where(Function(L) Not L.StartsWith("log =")).
            Select(Function(L) L.Replace("loghdr = 03 01", "loghdr = A8 02")).Concat(Log))
        ' The upload must give every time exactly once, oldest first.
        Assert.Equal(Times, UploadRows(State).Select(Function(Row) CDate(Row("Time"))))
    End Sub

    ' An empty log, and no device at all, say so; an empty log is not exported or saved.
    <Fact>
    Sub DataLogSaysSoWhenTheLogIsEmpty()
        Dim State As String = Path.GetTempFileName
        ' A header count of 00 makes the device's log empty.
        File.WriteAllText(State, File.ReadAllText(Path.Combine(Root, "stubs", "prime1.state")).Replace("loghdr = 03", "loghdr = 00"))
        Dim Messages As List(Of String) = Nothing
        Using Prime As New Device(State)
            Dim Main As frmMain = StartSynced(Prime)
            Messages = Answer(Sub() Main.btnDatalog.PerformClick())
            ' Export and save are attempted with real file names; any messages they raise are not
            ' collected.
            Answer(Sub() LogForm.ExportToolStripMenuItem.PerformClick(), Path.GetTempFileName & ".CSV")
            Answer(Sub() LogForm.SaveToolStripMenuItem.PerformClick(), Path.GetTempFileName & ".XML")
            LogForm.Close()
            Main.Close()
        End Using
        ' No device exists at this path, so the data log has nothing to upload.
        Dim Alone As frmMain = StartMain("/tmp/prime-test-none")
        Messages.AddRange(Answer(Sub() Alone.btnDatalog.PerformClick()))
        LogForm.Close()
        Alone.Close()
        Assert.Equal({"No samples available", "No samples available"}, Messages)
    End Sub

    <Fact>
    Sub DataLogExportsCsvAndXml()
        Dim Csv As String = Path.GetTempFileName & ".CSV"
        Dim Xml As String = Path.GetTempFileName & ".XML"
        ' Both exports run on the first view of the log, before the update.
        UploadRows("prime1.state", Sub(Log)
                                       Answer(Sub() Log.ExportToolStripMenuItem.PerformClick(), Csv)
                                       Answer(Sub() Log.ExportToolStripMenuItem.PerformClick(), Xml)
                                   End Sub)
        Dim Lines As String() = File.ReadAllLines(Csv)
        ' The CSV quotes every heading and lists the Vent loop before the Heater loop.
        Assert.Equal("""Time"",""Vent Temp"",""Vent Output"",""Heater Temp"",""Heater Output""", Lines(0))
        ' The first record's values appear with the loops in the same order as the header row.
        Assert.EndsWith(" 09:55:00"",20.5,0,22,100", Lines(1))
        Dim Exported As New DataSet
        Exported.ReadXml(Xml)
        Assert.Equal(3, Exported.Tables("Log").Rows.Count)
    End Sub

    <Fact>
    Sub DataLogSaveThenLoadShowsTheSameRows()
        Dim Saved As String = Path.GetTempFileName & ".XML"
        Dim Before As String = "", After As String = ""
        UploadRows("prime1.state", Sub(Log)
                                       ' The rows are captured, the grid is emptied, and the saved
                                       ' file is loaded back. Rows that matched only because the
                                       ' grid was never cleared cannot pass.
                                       Before = Show(CType(Log.LogView.DataSource, DataSet).Tables("Log").Select, 2)
                                       Answer(Sub() Log.SaveToolStripMenuItem.PerformClick(), Saved)
                                       Log.LogView.DataSource = Nothing
                                       Answer(Sub() Log.LoadToolStripMenuItem.PerformClick(), Saved)
                                       After = Show(CType(Log.LogView.DataSource, DataSet).Tables("Log").Select, 2)
                                   End Sub)
        Assert.Equal(Before, After)
    End Sub

End Class
