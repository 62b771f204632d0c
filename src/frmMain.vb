''' <summary>
''' The main window for a set of devices. Timer1 drives it: it searches for devices with FindPrimes,
''' lists them, and selecting one opens its port and loads a layout file. The layout file builds a
''' row of tab buttons and, on demand, tab panels of labelled inputs taken from the XML Values
''' table. UpdateTab moves data between those inputs and the device values. It reads or writes
''' depending on the shared ChangeTimer countdown that user edits start. The Updating flag marks
''' programmatic changes to controls so their change events are not taken as user edits.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' UpdateTimer counts Timer1 ticks until the next device search while no device is known. While
    ''' ChangesMade is nonzero, UpdateTab leaves the controls alone.
    ''' </summary>
    Private UpdateTimer, ChangesMade As Integer
    ''' <summary>
    ''' Set around programmatic changes to controls and to the device list, so their change handlers
    ''' do not treat them as user actions. TextValueChanged clears it after one event.
    ''' </summary>
    Private Updating As Boolean = False

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The form registers itself in the shared MainForm and starts with an empty device list
        ' and UpdateTimer at 0, so the first tick searches at once.
        MainForm = Me
        Primes = New ArrayList
        UpdateTimer = 0

        ' Add any initialization after the InitializeComponent() call.
        Timer1.Enabled = True
        UpdatePorts()
        UpdInit()

    End Sub

    'Display the status
    Public Sub ShowStatus(ByVal Status As String)
        StatusText.Text = Status
        ' Update repaints the status strip immediately, so the text shows even while a long call
        ' on the UI thread, such as the device search, is running.
        StatusStrip1.Update()
    End Sub

    ''' <summary>
    ''' Replaces the name in the selected device's entry, kept as "port,address,name", keeping its
    ''' port and address, and renames its list item. Updating is raised so the list change does not
    ''' reselect the device and reopen the port. Its earlier value is restored rather than cleared,
    ''' so a caller that had it set keeps it.
    ''' </summary>
    Public Sub ChangeName(ByVal Name As String)
        Dim Current As Integer
        Dim Port, Address As String
        Dim OldState As Boolean

        OldState = Updating
        Updating = True
        Current = DeviceList.SelectedIndex
        Port = Primes(Current).split(",")(0)
        Address = Primes(Current).split(",")(1)
        ' Only a real change is written, so repeated updates carrying the same name leave the list
        ' untouched.
        If Primes(Current) <> Port & "," & Address & "," & Name Then
            Primes(Current) = Port & "," & Address & "," & Name
            DeviceList.Items(Current) = Name
        End If
        Updating = OldState
    End Sub

    ''' <summary>
    ''' Opens the selected device's port, unless Updating is set, and loads the layout file that
    ''' fits the device.
    ''' </summary>
    Public Sub SelectDevice()
        Dim Current As Integer
        Dim Address As String

        Current = DeviceList.SelectedIndex
        Address = Primes(Current).ToString.Split(",")(2)
        If Updating = False Then
            ' The worker is held while the port changes, so that only one thread uses it.
            PauseUpdates(True)
            CommsInit(Primes(Current).ToString.Split(",")(0))
            PauseUpdates(False)
        End If
        ' The second field picks the layout. For "COM3,25,Boiler" it is 25, so Prime2.XML is
        ' loaded. A value below 20, or text Val cannot read (giving 0), loads Prime1.XML.
        If Val(Primes(Current).ToString.Split(",")(1)) < 20 Then
            SetupTabs("Prime1.XML")
        Else
            SetupTabs("Prime2.XML")
        End If

    End Sub

    Public Sub TabClicked(sender As Object, e As EventArgs)
        ' Each tab button's Tag holds the tab name from the Tabs table, set in SetupTabs.
        SelectTab(CType(sender, Button).Tag)
    End Sub

    Public Sub TextValueChanged(sender As Object, e As EventArgs)
        'If the change did not come from some other means, then remember and record it!
        If Not Updating Then
            ' Starts or restarts the edit countdown that Timer1_Tick runs down, so an edit is
            ' written only once changes pause. Because Updating is cleared every time, a
            ' programmatic change suppresses just the one event it raises.
            ChangeTimer = CHANGE_TIME
        End If
        Updating = False
    End Sub

    ''' <summary>
    ''' Shows a panel of the current tab whose name ends in "Panel" only while a device value equals
    ''' the digit before that suffix. For "Mode2Panel" the name is cut to "Mode" and the sixth
    ''' character from the end gives 2, so the panel is visible only while GetValueByName("Mode")
    ''' returns 2. A character Val cannot read counts as 0.
    ''' </summary>
    Public Sub UpdatePanels()
        If CurrentTab IsNot Nothing Then
            For Each ctx In CurrentTab.Controls
                Dim tx As String = ctx.name.ToString
                If tx.EndsWith("Panel") Then
                    Dim nm As String = tx.Substring(0, tx.Length - 6)
                    Dim value As Integer = GetValueByName(nm)
                    Dim visval As Integer = Val(tx.Substring(tx.Length - 6, 1))
                    If visval = value Then
                        ctx.visible = True
                    Else
                        ctx.Visible = False
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs areas 1, 3, 5, 6 and 7 of the current tab through UpdateTab. Each area either commits
    ''' pending edits or reloads control values, depending on ChangeTimer. An exception skips the
    ''' remaining areas without being reported, and the cursor is restored either way.
    ''' </summary>
    Public Sub UpdateTabs()
        'Update stuff as you need to....
        Me.Cursor = Cursors.WaitCursor
        Try

            UpdateTab(1)
            UpdateTab(3)
            UpdateTab(5)
            UpdateTab(6)
            UpdateTab(7)


        Catch ex As Exception

        End Try
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Relabels the tab buttons with GetStringByName of each Title. It is called after every queued
    ''' update, so titles follow what that lookup returns then. Text is set only when it differs,
    ''' rows without a button are skipped, and errors are swallowed.
    ''' </summary>
    Public Sub UpdateTabNames()
        Try
            Dim tb As DataTable = ScreenData.Tables("Tabs")
            For i As Integer = 0 To tb.Rows.Count - 1
                Dim name As String = "btnTab" & tb.Rows(i)("Name")
                If Controls.ContainsKey(name) Then
                    Dim cmp As Button
                    cmp = Controls(Controls.IndexOfKey(name))
                    If cmp.Text <> GetStringByName(tb.Rows(i)("Title")) Then
                        cmp.Text = GetStringByName(tb.Rows(i)("Title"))
                    End If
                End If
            Next
            tb = Nothing
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Shows the named tab, building its panel from the Values table on the first visit and reusing
    ''' it afterwards.
    ''' </summary>
    Public Sub SelectTab(ByVal TabName As String)
        Dim TabCode As String = "Tab" & TabName
        If CurrentTab IsNot Nothing Then
            If CurrentTab.Tag <> TabName Then
                ' When leaving a tab with an edit still counting down, ChangeTimer is set to 1 so
                ' UpdateTabs takes its write path and commits the edit before the controls are
                ' hidden. The countdown then ends.
                If ChangeTimer > 0 Then
                    ChangeTimer = 1
                    UpdateTabs()
                    ChangeTimer = 0
                End If
                CurrentTab.Visible = False
            End If

        End If
        ' The selected tab's button gets a lime background with black text and all others the
        ' reverse. The match is on the end of the button name.
        For Each c In Me.Controls
            Dim tx As String = c.name.ToString
            If tx.StartsWith("btnTab") Then
                If tx.EndsWith(TabName) Then
                    CType(c, Button).BackColor = Color.Lime
                    CType(c, Button).ForeColor = Color.Black
                Else
                    CType(c, Button).BackColor = Color.Black
                    CType(c, Button).ForeColor = Color.Lime
                End If
            End If
        Next
        ' On a first visit a panel named "Tab" plus the tab name is built over TabPanel's area.
        ' Its Tag holds the tab name that UpdateTab compares with the Values table's Tab column.
        If Not Me.Controls.ContainsKey(TabCode) Then
            Dim ctx As New Panel
            Dim scrn As Panel
            Dim left As Integer
            Dim mt As Integer
            Dim tp As String
            Dim v As String
            Dim tb As DataTable

            ctx.Name = TabCode
            ctx.Tag = TabName
            ctx.Size = TabPanel.Size
            ctx.Location = TabPanel.Location
            ctx.BackColor = Color.Transparent
            ctx.BorderStyle = BorderStyle.Fixed3D

            ' mt is the top of the next row and left the left edge of the next control. Both are
            ' shared by the tab panel and its sub-panels.
            left = DeviceList.Left
            mt = 10

            'Get all the components associated with this tab from the XML and display them
            tb = ScreenData.Tables("Values")
            For i As Integer = 0 To tb.Rows.Count - 1
                If tb.Rows(i)("Tab") = TabName Then
                    ' A row naming a Panel goes into a sub-panel of that name. The sub-panel is
                    ' created on first use at TimeTemplate's position and size, stays hidden until
                    ' UpdatePanels shows it, and restarts the layout at 10,10.
                    If tb.Rows(i)("Panel") <> "" Then
                        If ctx.Controls.ContainsKey(tb.Rows(i)("Panel")) Then
                            scrn = ctx.Controls(ctx.Controls.IndexOfKey(tb.Rows(i)("Panel")))
                        Else
                            scrn = New Panel
                            scrn.Name = tb.Rows(i)("Panel")
                            scrn.Location = TimeTemplate.Location
                            scrn.Size = TimeTemplate.Size
                            scrn.BackColor = Color.FromArgb(128, 0, 0, 0)
                            scrn.BorderStyle = BorderStyle.Fixed3D
                            scrn.AutoScroll = True
                            scrn.Visible = False
                            ctx.Controls.Add(scrn)
                            mt = 10
                            left = 10
                        End If
                    Else
                        scrn = ctx
                    End If
                    Dim lbl As New Label
                    lbl.Top = mt
                    lbl.Left = left
                    lbl.Width = 150
                    lbl.Height = 22
                    lbl.BackColor = Color.Transparent
                    ' The label carries the value name in Tag, not Name, so lookups by Name in
                    ' UpdateTab find only the input control.
                    lbl.Tag = tb.Rows(i)("Name")
                    lbl.Text = tb.Rows(i)("Title")
                    scrn.Controls.Add(lbl)
                    'set up the controls here
                    left += 160

                    tp = tb.Rows(i)("Type")
                    Dim selist() As String = Nothing
                    ' A type such as "Select(Off,On,Auto)" yields the list. The closing bracket is
                    ' dropped, Substring(7) skips "Select(", and "Off,On,Auto" splits into three
                    ' items. tp then becomes plain "Select".
                    If tp.StartsWith("Select") Then
                        If tp.EndsWith(")") Then
                            tp = tp.Substring(0, tp.Length - 1)
                        End If
                        selist = tp.Substring(7).Split(",")
                        tp = "Select"
                    End If
                    ' The match ignores case. A type not listed gets only its label and no input
                    ' control.
                    Select Case tp.ToLower
                        Case "settime", "setpoint", "time", "signed", "unsigned", "output", "temp", "tempdiff"
                            Dim txv As New TextBox
                            txv.Top = mt
                            txv.Left = left
                            txv.Width = 100
                            txv.Height = 22
                            txv.Name = tb.Rows(i)("Name")
                            txv.BackColor = Color.Black
                            txv.ForeColor = Color.Lime
                            ' Every input control shares TextValueChanged, so any user change
                            ' starts the edit countdown.
                            AddHandler txv.TextChanged, AddressOf TextValueChanged
                            scrn.Controls.Add(txv)

                        Case "string"
                            Dim txv As New TextBox
                            txv.Top = mt
                            txv.Left = left
                            txv.Width = 200
                            txv.Height = 22
                            txv.Name = tb.Rows(i)("Name")
                            txv.BackColor = Color.Black
                            txv.ForeColor = Color.Lime
                            AddHandler txv.TextChanged, AddressOf TextValueChanged
                            scrn.Controls.Add(txv)

                        Case "select"
                            Dim txv As New ComboBox
                            txv.Top = mt
                            txv.Left = left
                            txv.Width = 150
                            txv.Height = 22
                            txv.Name = tb.Rows(i)("Name")
                            ' DropDownList limits the choice to the listed items.
                            txv.DropDownStyle = ComboBoxStyle.DropDownList
                            txv.BackColor = Color.Black
                            txv.ForeColor = Color.Lime
                            For Each v In selist
                                txv.Items.Add(v)
                            Next
                            AddHandler txv.SelectedIndexChanged, AddressOf TextValueChanged
                            scrn.Controls.Add(txv)
                    End Select
                    ' Each row moves 27 pixels down (label height plus 5), and left returns to
                    ' DeviceList.Left for the next row.
                    mt += lbl.Height + 5
                    left = DeviceList.Left

                End If
            Next
            tb = Nothing

            Me.Controls.Add(ctx)
            CurrentTab = ctx
        Else
            CurrentTab = Me.Controls(Me.Controls.IndexOfKey(TabCode))
            CurrentTab.Visible = True
        End If
        ' Fills the tab from the device values, or commits edits if a countdown is running.
        UpdateTabs()

    End Sub

    ''' <summary>
    ''' Syncs one area of the current tab with the device values. With ChangeTimer above zero, a
    ''' control whose content differs from GetValueString is taken as a user edit and written with
    ''' SetValueString. Otherwise the control is overwritten with the device value. Nothing is
    ''' synced while ChangesMade is nonzero, but UpdatePanels runs in every case.
    ''' </summary>
    Public Sub UpdateTab(ByVal Area As Integer)
        Dim tb As DataTable
        Dim tp As String
        Dim scrn As Panel
        Dim pn As String
        Dim nm As String
        Dim cntl As Control
        Dim v As String
        Dim cur As String
        Dim val As String

        If CurrentTab IsNot Nothing AndAlso ChangesMade = 0 Then
            tb = ScreenData.Tables("Values")
            For i As Integer = 0 To tb.Rows.Count - 1
                If tb.Rows(i)("Tab") = CurrentTab.Tag AndAlso tb.Rows(i)("Area") = Area Then
                    v = ""
                    scrn = Nothing
                    tp = tb.Rows(i)("Type")
                    ' Any bracketed option list is cut off, so "Select(a,b)" matches as "select".
                    If tp.Contains("(") Then
                        tp = tp.Substring(0, tp.IndexOf("("))
                    End If
                    If tb.Rows(i)("Panel") <> "" Then
                        pn = tb.Rows(i)("Panel")
                        If CurrentTab.Controls.ContainsKey(pn) Then
                            scrn = CurrentTab.Controls(CurrentTab.Controls.IndexOfKey(pn))
                        End If
                    Else
                        scrn = CurrentTab
                    End If
                    If scrn IsNot Nothing Then
                        ' Rows whose input control was not built, such as those of unlisted types,
                        ' are skipped.
                        If scrn.Controls.ContainsKey(tb.Rows(i)("Name")) Then
                            nm = tb.Rows(i)("Name")
                            cntl = scrn.Controls(scrn.Controls.IndexOfKey(nm))
                            v = GetValueString(nm)
                            Select Case tp.ToLower
                                Case "temp", "tempdiff", "setpoint", "settime", "time", "string", "unsigned", "signed", "output"
                                    val = CType(cntl, TextBox).Text
                                    If val <> v Then
                                        If ChangeTimer > 0 Then
                                            SetValueString(nm, val)
                                        Else
                                            ' Updating marks the change as coming from the device,
                                            ' so TextValueChanged does not start a countdown that
                                            ' would write the value back.
                                            Updating = True
                                            CType(cntl, TextBox).Text = v
                                            Updating = False
                                        End If
                                    End If
                                Case "select"
                                    cur = CType(cntl, ComboBox).SelectedItem
                                    If cur <> v Then
                                        If ChangeTimer > 0 Then
                                            SetValueString(nm, cur)
                                        Else
                                            Updating = True
                                            CType(cntl, ComboBox).SelectedItem = v
                                            Updating = False
                                        End If
                                    End If
                                Case Else
                                    ' A control whose type is not handled here shows its type name
                                    ' as a marker.
                                    Updating = True
                                    cntl.Text = tp & " - type ? "
                                    Updating = False
                            End Select
                        End If
                    End If
                End If
            Next
            tb = Nothing
        End If
        UpdatePanels()
    End Sub

    ''' <summary>
    ''' Replaces the whole tab set with the one described in the layout file Filename.
    ''' </summary>
    Public Sub SetupTabs(ByVal Filename As String)
        Dim left, top As Integer
        Dim btn As Button
        left = DeviceList.Left
        top = DeviceList.Top + DeviceList.Height + 10
        Try
            CurrentTab = Nothing
            ' An edit still counting down is dropped with the old controls; else the new, empty
            ' ones would be written to the device as edits.
            ChangeTimer = 0
            Dim idx As Integer = 0
            ' Dispose removes a control from the form and shifts the later controls down, so idx
            ' only advances when nothing was removed. TabPanel is kept because it is the size and
            ' position template for the tab panels.
            Do While idx < Me.Controls.Count
                If Me.Controls(idx).Name <> "TabPanel" AndAlso Me.Controls(idx).Name.StartsWith("Tab") Then
                    Me.Controls(idx).Dispose()
                ElseIf Me.Controls(idx).Name.StartsWith("btnTab") Then
                    Me.Controls(idx).Dispose()
                Else
                    idx += 1
                End If
            Loop

            ' The file is read with its schema, so column types come from the file itself.
            ScreenData = New DataSet
            ScreenData.ReadXml(Filename, XmlReadMode.ReadSchema)
            Dim tb As DataTable = ScreenData.Tables("Tabs")
            For i As Integer = 0 To tb.Rows.Count - 1
                btn = New Button
                btn.Name = "btnTab" & tb.Rows(i)("Name")
                btn.Tag = tb.Rows(i)("Name")
                btn.Text = GetStringByName(tb.Rows(i)("Title"))
                ' Buttons are as tall as the device list and their bottom overlaps TabPanel's top
                ' edge by 2 pixels. Each is 140 wide but placed 138 apart, so neighbours overlap
                ' by 2.
                btn.Height = DeviceList.Height
                btn.Top = TabPanel.Top - btn.Height + 2
                btn.Left = left
                btn.Width = 140
                AddHandler btn.Click, AddressOf TabClicked
                Me.Controls.Add(btn)
                left += 138

            Next
            ' The first tab is shown at once. An empty Tabs table throws here and, like any error
            ' in this method including a missing file, is swallowed, leaving no tabs.
            SelectTab(tb.Rows(0)("Name"))
            tb = Nothing

        Catch ex As Exception
        End Try

    End Sub

    '*********************************************************************************
    'General timer routine.
    '*********************************************************************************
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' While no device is known, UpdateTimer counts the ticks between searches. It starts at 0
        ' for an immediate search, and a search that finds nothing waits 100 ticks before the
        ' next.
        If Primes.Count = 0 Then
            If UpdateTimer = 0 Then
                DeviceList.Items.Clear()
                ShowStatus("Searching")
                Primes = FindPrimes()
                ShowStatus("Ready")
                If Primes.Count > 0 Then
                    Updating = True
                    For Each Prime In Primes
                        DeviceList.Items.Add(Prime.ToString.Split(",")(2))
                    Next
                    Updating = False
                    ' Selecting index 0 with Updating cleared raises
                    ' DeviceList_SelectedIndexChanged. Through SelectDevice, that opens the first
                    ' device's port and loads its layout.
                    DeviceList.SelectedIndex = 0
                Else
                    UpdateTimer = 100
                End If
            Else
                UpdateTimer -= 1
            End If
        Else
            'Things we do when we have prime(s)  
            If ChangeTimer > 0 Then
                ChangeTimer -= 1
                ' The commit happens when the count reaches 1, while ChangeTimer is still above
                ' zero, so UpdateTabs writes the edited controls, and then ChangeTimer = 0 ends
                ' the countdown. With CHANGE_TIME at N, the commit comes N - 1 ticks after the
                ' last change.
                If ChangeTimer = 1 Then
                    UpdateTabs()
                    ChangeTimer = 0
                End If
            Else
                ' One queued update code is handled per tick, and the same code is then used as
                ' the area for UpdateTab.
                If UpdQueue.Count > 0 Then
                    Dim upd As Byte = CByte(UpdQueue.Dequeue)
                    Select Case upd
                        ' A version update brings the device name into the list and clears
                        ' ChangesMade.
                        Case DOMAIN_VERSION  'Prime Name
                            ChangeName(PrimeData.Name)
                            ChangesMade = 0
                        Case DOMAIN_TIME
                        Case DOMAIN_SETTINGS
                        Case DOMAIN_READINGS
                    End Select
                    UpdateTabNames()
                    UpdateTab(upd)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same countdown handling as TextValueChanged, for up-down controls.
    ''' </summary>
    Private Sub udHours_ValueChanged(sender As Object, e As EventArgs)
        'If the change did not come from some other means, then remember and record it!
        If Not Updating Then
            ChangeTimer = CHANGE_TIME
        End If
        Updating = False
    End Sub

    Private Sub udMinutes_ValueChanged(sender As Object, e As EventArgs)
        If Not Updating Then
            ChangeTimer = CHANGE_TIME
        End If
        Updating = False
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The update worker is stopped before the port it uses is closed.
        UpdStop()
        CommsClose()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub DeviceList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DeviceList.SelectedIndexChanged
        If Not Updating Then
            SelectDevice()
        End If
    End Sub

    Private Sub btnDatalog_Click(sender As Object, e As EventArgs) Handles btnDatalog.Click
        ' A single log window is kept and shown again rather than a new one opened each time.
        If LogForm IsNot Nothing Then
            LogForm.Show()
        Else
            LogForm = New frmDatalog
            LogForm.Show()
        End If
    End Sub

    'Save current setpoints
    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' Each value name is read once, in the order it first appears in the Values table, even if
        ' the table lists it more than once.
        Dim vals As New Dictionary(Of String, String)
        Dim dlg As SaveFileDialog
        Dim tb As DataTable
        tb = ScreenData.Tables("Values")
        For i As Integer = 0 To tb.Rows.Count - 1
            Dim nm As String = tb.Rows(i)("Name")
            If vals.ContainsKey(nm) = False Then
                vals.Add(nm, GetValueString(nm))
            End If
        Next
        tb = Nothing

        dlg = New SaveFileDialog
        dlg.Filter = "Prime Values (*.PVZ)|*.PVZ"
        Dim tbl As String = ""
        If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim f As IO.StreamWriter
            Dim rows As DataRow()

            f = New IO.StreamWriter(dlg.FileName)
            For Each x In vals
                ' The name's first row gives its tab. Single quotes are doubled because the name
                ' sits inside a Select filter string.
                rows = ScreenData.Tables("Values").Select("Name = '" & x.Key.Replace("'", "''") & "'")
                ' A heading block of apostrophe lines is written each time the tab changes,
                ' grouping the values by tab.
                If rows(0)("Tab") <> tbl Then
                    tbl = rows(0)("Tab")
                    f.WriteLine("'")
                    f.WriteLine("' *** " & tbl & " ***")
                    f.WriteLine("'")
                End If
                ' Status values are written behind an apostrophe, so loading skips them just like
                ' the headings.
                If tbl = "Status" Then f.Write("' ")
                ' Lines take the form "Name = Value", which loading splits at the first "=".
                f.WriteLine(x.Key & " = " & x.Value)
            Next
            f.Close()
        End If
    End Sub

    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Prime Values (*.PVZ)|*.PVZ"
        If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Try
                Dim vals As IO.StreamReader
                Dim ln, vl, nm As String
                vals = New IO.StreamReader(dlg.FileName)
                While Not vals.EndOfStream
                    ln = vals.ReadLine.Trim
                    ' Blank lines are skipped, and so are lines starting with an apostrophe, the
                    ' headings and Status values. Each other line is split at its first "=". A line
                    ' with no "=" is reported and skipped, and loading continues.
                    If ln <> "" AndAlso ln(0) <> "'" Then
                        Try
                            nm = ln.Substring(0, ln.IndexOf("="))
                            vl = ln.Substring(ln.IndexOf("=") + 1)
                            SetValueString(nm, vl)
                        Catch ex As Exception
                            MsgBox("Error in saved value - " & ln & " - " & ex.Message)
                        End Try
                    End If
                End While
                vals.Close()
            Catch ex As Exception
                MsgBox("Error loading values - " & ex.Message)
            End Try

        End If
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim ab As New frmAbout
        ab.ShowDialog(Me)
    End Sub

    Private Sub CommunicationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CommunicationsToolStripMenuItem.Click
        ' Both menu dialogs are modal and owned by this form.
        Dim comms As New frmComms
        comms.ShowDialog(Me)
    End Sub
End Class
