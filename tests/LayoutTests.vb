' The screen layouts Prime1.XML and Prime2.XML, the tabs' fields and the .PVZ files.
Public Class LayoutTests

    <Theory>
    <InlineData("prime1.state", "Status Device Heater Vent Log", "23.50 C", False)>
    <InlineData("prime2.state", "Status Device Bench1 Bench2 Mist Log", "75.20 F", True)>
    Sub SelectingADeviceBuildsItsTabsAndTheSubPanelFollowsItsSelector(ByVal State As String, ByVal Titles As String, ByVal Temperature As String, ByVal Timer As Boolean)
        Using Prime As New Device(State)
            Dim Main As frmMain = StartSynced(Prime)
            ' Building the tabs and reading the temperature happen after sync, so the test waits
            ' up to 5 more seconds for both.
            Dim Shown As Boolean = Pump(Function() TabTitles(Main) = Titles AndAlso CurrentTab.Controls("RTemp").Text = Temperature, 5)
            Main.SelectTab("R")
            Dim Panel As Control = CurrentTab.Controls("RMode2Panel")
            Dim Visible As Boolean = Panel.Visible
            Dim Fields As String() = Panel.Controls.OfType(Of TextBox).Select(Function(T) T.Name).ToArray
            ' Timer gives the panel's starting visibility. Selecting the opposite mode must flip
            ' it, with "Auto" hiding the panel and "Timer" showing it.
            CType(CurrentTab.Controls("RMode"), ComboBox).SelectedItem = If(Timer, "Auto", "Timer")
            Dim Followed As Boolean = Pump(Function() Panel.Visible = Not Timer)
            Main.Close()
            Assert.True(Shown, TabTitles(Main))
            Assert.Equal(Timer, Visible)
            Assert.True(Followed)
            Assert.Equal({"ROn", "ROff"}, Fields)
        End Using
    End Sub

    ' The values of Prime1.XML with a device memory of zeros; Round stands for the device taking
    ' the edits and the worker merging them back.
    Sub LoadLayout()
        ScreenData = New DataSet
        ScreenData.ReadXml("Prime1.XML", XmlReadMode.ReadSchema)
        ' The sizes match the device's areas: 40 settings, 6 readings, 4 header bytes.
        PrimeData = New PData With {.Name = "", .Settings = New Byte(39) {}, .Readings = New Byte(5) {}, .LogHdr = New Byte(3) {}}
        LocalData = New PData With {.Name = "", .Settings = New Byte(39) {}, .Readings = New Byte(5) {}, .LogHdr = New Byte(3) {}}
    End Sub

    Function Round(ByVal Name As String, ByVal Typed As String) As String
        SetValueString(Name, Typed)
        PrimeData.Options = LocalData.Options
        ' The clones give PrimeData its own arrays, so a later SetValueString on LocalData cannot
        ' reach it. Name and Readings are not copied.
        PrimeData.Settings = LocalData.Settings.Clone
        PrimeData.LogHdr = LocalData.LogHdr.Clone
        Return GetValueString(Name)
    End Function

    <Fact>
    Sub TemperaturesShowInCAndFAndAreTypedInEither()
        LoadLayout()
        PrimeData.Readings = New Byte() {0, &H19, 0, 0, 0, 0}
        ' The reading's second byte, &H19, is 25, shown with two decimals and the C unit.
        Assert.Equal("25.00 C", GetValueString("RTemp"))
        LocalData.Settings(9) = 1 ' RMode Auto: the setpoint is a temperature
        Assert.Equal("1.00 C", Round("RBand", "1"))
        ' A band is a difference, so F converts without the 32 offset: 0.9 / 1.8 = 0.5.
        Assert.Equal("0.50 C", Round("RBand", "0.9 F"))
        ' A setpoint converts with the offset: (68 - 32) / 1.8 = 20.
        Assert.Equal("20.00 C", Round("RSetpoint", "68F"))
        PrimeData.Options = 128
        LocalData.Options = 128
        Assert.Equal("77.00 F", GetValueString("RTemp"))
        Assert.Equal("77.00 F", Round("RSetpoint", "77"))
        ' The setpoint is still stored as 25 C, in bytes 11 and 12, whatever the display unit is.
        Assert.Equal(New Byte() {0, &H19}, LocalData.Settings.Skip(11).Take(2))
        Assert.Equal("1.80 F", Round("RBand", "1.8"))
        Assert.Equal("1.80 F", Round("RBand", "1 C"))
    End Sub

    <Fact>
    Sub SetpointAndOutputFollowModeAndMethod()
        LoadLayout()
        Assert.Equal("ON", Round("RSetpoint", "on"))
        Assert.Equal("OFF", Round("RSetpoint", "0"))
        ' In on/off mode any non-zero number reads as ON.
        Assert.Equal("ON", Round("RSetpoint", "7"))
        LocalData.Settings(10) = 1 ' RMethod Proportional: the setpoint is a percentage
        Assert.Equal("100.00 %", Round("RSetpoint", "150"))
        ' A percentage setpoint is held between 0 and 100.
        Assert.Equal("0.00 %", Round("RSetpoint", "-5"))
        Assert.Equal("40.00 %", Round("RSetpoint", "40 %"))
        LocalData.Readings(2) = 128
        ' An output byte of 128 is 128 / 255, which shows as 50.20 %.
        Assert.Equal("50.20 %", GetValueString("ROutput"))
        LocalData.Settings(10) = 0
        Assert.Equal("ON", GetValueString("ROutput"))
        LocalData.Readings(2) = 127
        ' With the other method the output is ON from 128 and OFF at 127.
        Assert.Equal("OFF", GetValueString("ROutput"))
    End Sub

    <Fact>
    Sub TimesAreCheckedForFormatAndRange()
        LoadLayout()
        Assert.Equal("09:30", Round("ROn", "0930"))
        ' Minutes are stored before hours, in settings bytes 16 and 17.
        Assert.Equal(New Byte() {30, 9}, LocalData.Settings.Skip(16).Take(2))
        Dim Messages As List(Of String) = Answer(
            Sub()
                SetValueString("ROn", "24:00")
                SetValueString("ROn", "12:60")
                SetValueString("ROn", "930")
            End Sub)
        ' Each bad entry raises its own message and leaves the stored time as it was.
        Assert.Equal({"Time - hours out of range", "Time - minutes out of range", "Bad format for time"}, Messages)
        Assert.Equal("09:30", Round("ROn", "9:30"))
        SetValueString("Time", "0815")
        Assert.Equal("08:15", GetValueString("Time"))
    End Sub

    <Fact>
    Sub SelectSignedStringAndUnsignedValuesRoundTrip()
        LoadLayout()
        Assert.Equal("Timer", Round("RMode", "timer"))
        ' Choices match without regard to case, and a text that is no choice keeps the current
        ' one.
        Assert.Equal("Timer", Round("RMode", "Never"))
        LocalData.Options = 5
        Assert.Equal("F", Round("Units", "F"))
        Assert.Equal(133, CInt(LocalData.Options))
        Assert.Equal("-0.50", Round("RCal", "-0.5"))
        ' Calibration is stored as signed tenths: -0.5 becomes -5, which is &HFB.
        Assert.Equal(&HFB, CInt(LocalData.Settings(15)))
        Assert.Equal("1.50", Round("RCal", "1.5"))
        ' The loop name keeps its first eight characters.
        Assert.Equal("Propagat", Round("RName", "Propagator"))
        ' Byte 8, right after the name, must stay 0 when the name fills all eight bytes.
        Assert.Equal(0, CInt(LocalData.Settings(8)))
        SetValueString("Name", "Shed")
        Assert.Equal("Shed", LocalData.Name)
        Assert.Equal("600", Round("LogPeriod", "600"))
    End Sub

    <Fact>
    Sub SavedValuesLoadBackOntoTheDevice()
        Dim Saved As String = Path.GetTempFileName & ".PVZ"
        Using Prime As New Device("prime1.state")
            Dim Main As frmMain = StartSynced(Prime)
            ' The save captures the device's values before the two edits below change them on the
            ' device.
            Answer(Sub() Main.SaveToolStripMenuItem.PerformClick(), Saved)
            SetValueString("RSetpoint", "30")
            SetValueString("RCal", "-1")
            Dim Changed As Boolean = Pump(Function() GetValueString("RSetpoint") = "30.00 C" AndAlso GetValueString("RCal") = "-1.00")
            Answer(Sub() Main.LoadToolStripMenuItem.PerformClick(), Saved)
            ' Loading the file must write the saved values back to the device and read them back
            ' from it.
            Dim Restored As Boolean = Pump(Function() GetValueString("RSetpoint") = "25.00 C" AndAlso GetValueString("RCal") = "0.50")
            Main.Close()
            Assert.True(Changed, "changed")
            Assert.True(Restored, GetValueString("RSetpoint") & " " & GetValueString("RCal"))
        End Using
        Dim Lines As String() = File.ReadAllLines(Saved)
        ' The file begins with a commented heading for each tab, followed by "Name = display
        ' value" lines.
        Assert.Equal({"'", "' *** Status ***", "'", "' RTemp = 23.50 C"}, Lines.Take(4))
        Assert.Contains("' *** R ***", Lines)
        Assert.Contains("RSetpoint = 25.00 C", Lines)
        Assert.Contains("ROn = 06:30", Lines)
    End Sub

End Class
