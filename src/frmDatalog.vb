Imports System.IO

Public Class frmDatalog
    Dim SampleNo As Integer
    Dim SampleCount As Integer
    Dim SamplePeriod As Integer
    Dim SampleData As DataSet

    Sub CreateLog()
        Dim LogTable As DataTable

        ' Create table viewer 
        SampleData = New DataSet
        ' A new DataSet is built on every upload, so a refresh replaces the rows and does not add
        ' to them.
        SampleData.Tables.Add("Log")
        LogTable = SampleData.Tables("Log")

        ' Create column structure
        LogTable.Columns.Add("Time", GetType(DateTime))
        LogTable.Columns.Add("Temp0", GetType(Single))
        LogTable.Columns.Add("Output0", GetType(String))
        LogTable.Columns.Add("Temp1", GetType(Single))
        LogTable.Columns.Add("Output1", GetType(String))
        LogTable.Columns.Add("Temp2", GetType(Single))
        LogTable.Columns.Add("Output2", GetType(String))
        LogTable = Nothing
    End Sub

    ''' <summary>
    ''' Shows SampleData's log in the grid, its columns named after the loops.
    ''' </summary>
    Sub ShowLog()
        LogView.DataSource = SampleData
        LogView.DataMember = "Log"

        ' Change columns
        LogView.Columns("Time").Width = 150

        LogView.Columns("Temp0").HeaderText = PmGlobals.GetStringByName("=RName") & " Temp"
        LogView.Columns("Temp0").Width = 60
        LogView.Columns("Output0").HeaderText = PmGlobals.GetStringByName("=RName") & " Output"
        LogView.Columns("Output0").Width = 60

        LogView.Columns("Temp1").HeaderText = PmGlobals.GetStringByName("=YName") & " Temp"
        LogView.Columns("Temp1").Width = 60
        LogView.Columns("Output1").HeaderText = PmGlobals.GetStringByName("=YName") & " Output"
        LogView.Columns("Output1").Width = 60

        LogView.Columns("Temp2").HeaderText = PmGlobals.GetStringByName("=BName") & " Temp"
        LogView.Columns("Temp2").Width = 60
        LogView.Columns("Output2").HeaderText = PmGlobals.GetStringByName("=BName") & " Output"
        LogView.Columns("Output2").Width = 60

        ' Firmware below 8192 has no third channel, so its columns are hidden.
        If PmGlobals.LocalData.Version < 8192 Then
            LogView.Columns("Temp2").Visible = False
            LogView.Columns("Output2").Visible = False
        End If
    End Sub

    Sub UploadLog()
        Dim RxData() As Byte
        Dim LogRecord As Integer
        Dim CurrentDay As Integer
        Dim LastDay As Integer
        Dim DayOffset As Integer
        Dim Temp As Integer
        Dim Degrees As Single
        Dim DayText As String
        Dim LogRow As DataRow

        ' Pause program execution
        PmData.PauseUpdates(True)

        ' Request command information
        PmComms.CommsTxRecord(DOMAIN_LOGHDR, 0, Nothing)
        RxData = PmComms.CommsRxRecord
        ' With no port open there is nothing to ask, and the log is taken as empty.
        Do Until (RxData.Length > 0 AndAlso RxData(0) = DOMAIN_LOGHDR) OrElse Not PmComms.CommPortOpen
            RxData = PmComms.CommsRxRecord
            ' An empty reply means nothing came back, so the request is sent again.
            If RxData.Length = 0 Then
                PmComms.CommsTxRecord(DOMAIN_LOGHDR, 0, Nothing)
                RxData = PmComms.CommsRxRecord
            End If
        Loop

        If RxData.Length >= 7 Then
            SampleCount = RxData(3)
            SampleNo = RxData(4)
            SamplePeriod = RxData(6)
            ' The period is little-endian with byte 6 high, so bytes 5 and 6 of 0x2C and 0x01 give
            ' 300.
            SamplePeriod <<= 8
            SamplePeriod += RxData(5)
        End If

        If SampleCount > 0 Then

            ' Starting day
            PmComms.CommsTxRecord(DOMAIN_DATE, 0, Nothing)
            RxData = PmComms.CommsRxRecord
            Do Until RxData.Length > 0 AndAlso RxData(0) = DOMAIN_DATE
                RxData = PmComms.CommsRxRecord
                If RxData.Length = 0 Then
                    PmComms.CommsTxRecord(DOMAIN_DATE, 0, Nothing)
                    RxData = PmComms.CommsRxRecord
                End If
            Loop
            LastDay = RxData(3)

            ' Create data table
            CreateLog()
            ' The oldest record is SampleNo, the next one to be written, whether the log is
            ' below 168 records or full, and reading wraps at SampleCount.
            LogRecord = SampleNo
            For I = 0 To SampleCount - 1
                If LogRecord >= SampleCount Then
                    LogRecord = 0
                End If
                PmComms.CommsTxRecord(DOMAIN_LOGREC, LogRecord, Nothing)
                RxData = PmComms.CommsRxRecord
                ' A reply must match both the command and the record index, so late replies for
                ' other records are skipped.
                Do Until RxData.Length > 0 AndAlso RxData(0) = DOMAIN_LOGREC AndAlso RxData(1) = LogRecord
                    RxData = PmComms.CommsRxRecord
                    If RxData.Length = 0 Then
                        PmComms.CommsTxRecord(DOMAIN_LOGREC, LogRecord, Nothing)
                        RxData = PmComms.CommsRxRecord
                    End If
                Loop

                If RxData.Length > 0 Then
                    ' Setup log record
                    LogRow = SampleData.Tables("Log").NewRow

                    ' The word packs day in bits 13-15 (0-7), hour in bits 8-12 and minute in bits
                    ' 0-5. Byte 4 is the high byte, so 0x4A1E gives day 2, 10:30.
                    Temp = RxData(4)
                    Temp <<= 8
                    Temp += RxData(3)

                    ' Find day
                    CurrentDay = (Temp >> 13) And 7
                    ' The day offset from the newest day is zero or negative. A later day is taken
                    ' as before the wrap and moved back a week, so LastDay 1 and CurrentDay 3 give
                    ' -5.
                    DayOffset = CurrentDay - LastDay
                    If DayOffset > 0 Then
                        DayOffset -= 7
                    End If
                    ' The date is counted back from today's clock, not from a date sent by the
                    ' device.
                    DayText = Format(Now.AddDays(DayOffset), "Short Date")

                    ' Add time
                    LogRow("Time") = DayText & " " & Format((Temp >> 8) And 31, "00") & ":" & Format(Temp And 63, "00")

                    ' Add 3 loops
                    For J = 0 To 2
                        ' Each channel uses three bytes from offset 3*J: a little-endian
                        ' temperature in 1/256 degree steps, then an output byte.
                        Temp = RxData(6 + (J * 3))
                        Temp <<= 8
                        Temp += RxData(5 + (J * 3))
                        If PmGlobals.CurrentUnits <> 0 Then
                            ' 0x1980 is 6528, so 25.5 C or 77.9 F. The "/" operator keeps the
                            ' fraction.
                            Degrees = Temp / 256
                            Degrees = Degrees * 9 / 5 + 32 ' Convert to fahrenheit
                        Else
                            Degrees = Temp / 256
                        End If
                        ' The value is rounded to two decimals before it is stored.
                        LogRow("Temp" & Format(J, "")) = Format(Degrees, "0.00")
                        ' The output byte is scaled so that 0-255 maps to 0-100 percent, and 128
                        ' gives about 50.2.
                        LogRow("Output" & Format(J, "")) = (RxData(7 + (J * 3)) * 100) / 255
                    Next
                    SampleData.Tables("Log").Rows.Add(LogRow)
                End If

                LogRecord += 1
            Next
            ShowLog()
        Else
            MsgBox("No samples available")
        End If

        ' Resume program execution
        PmData.PauseUpdates(False)
    End Sub
    ''' <summary>
    ''' The upload runs in the constructor, so the form waits for the device exchange before it
    ''' shows.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        UploadLog()

    End Sub

    Private Sub frmDatalog_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The grid builds its columns again when the form is shown, so the loops' names are set
        ' again.
        If SampleData IsNot Nothing Then ShowLog()
    End Sub

    Private Sub UpdateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateToolStripMenuItem.Click
        UploadLog()
    End Sub

    Private Sub frmDatalog_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        PmGlobals.LogForm = Nothing
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ExportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportToolStripMenuItem.Click
        Dim SaveDialog As New SaveFileDialog
        Dim SaveFile As StreamWriter
        Dim LogTable As DataTable

        SaveDialog.Filter = "CSV Files (*.CSV)|*.CSV|XML Files(*.XML)|*.XML"
        ' An upload that found no samples leaves no log to write.
        If SampleData IsNot Nothing AndAlso SaveDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ' The format comes from the file name suffix, in any letter case. Other names write
            ' nothing.
            If SaveDialog.FileName.ToUpper.EndsWith("XML") Then
                SampleData.WriteXml(SaveDialog.FileName)
            ElseIf SaveDialog.FileName.ToUpper.EndsWith("CSV") Then
                SaveFile = New StreamWriter(SaveDialog.FileName)

                ' Write header
                SaveFile.Write("""Time"",")
                SaveFile.Write("""" & PmGlobals.GetStringByName("=YName") & " Temp"",")
                SaveFile.Write("""" & PmGlobals.GetStringByName("=YName") & " Output"",")
                If PmGlobals.LocalData.Version >= 8192 Then
                    SaveFile.Write("""" & PmGlobals.GetStringByName("=BName") & " Temp"",")
                    SaveFile.Write("""" & PmGlobals.GetStringByName("=BName") & " Output"",")
                End If
                SaveFile.Write("""" & PmGlobals.GetStringByName("=RName") & " Temp"",")
                SaveFile.Write("""" & PmGlobals.GetStringByName("=RName") & " Output""")
                SaveFile.WriteLine()

                ' Write values
                LogTable = SampleData.Tables("Log")
                For I = 0 To LogTable.Rows.Count - 1
                    ' Time is quoted because it holds a space. The numeric fields are left
                    ' unquoted, in the header's order of loops: Y, B from version 8192, then R.
                    SaveFile.Write("""" & LogTable.Rows(I)("Time") & """,")
                    SaveFile.Write(LogTable.Rows(I)("Temp1") & ",")
                    SaveFile.Write(LogTable.Rows(I)("Output1") & ",")
                    If PmGlobals.LocalData.Version >= 8192 Then
                        SaveFile.Write(LogTable.Rows(I)("Temp2") & ",")
                        SaveFile.Write(LogTable.Rows(I)("Output2") & ",")
                    End If
                    SaveFile.Write(LogTable.Rows(I)("Temp0") & ",")
                    SaveFile.Write(LogTable.Rows(I)("Output0"))
                    SaveFile.WriteLine()
                Next
                LogTable = Nothing
                SaveFile.Close()
            Else
                ' Unknown writer
            End If
        End If
    End Sub

    Private Sub SaveToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripMenuItem.Click
        Dim SaveDialog As New SaveFileDialog

        SaveDialog.Filter = "Prime Log Files (*.XML)|*.XML"
        If SampleData IsNot Nothing AndAlso SaveDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ' The schema goes with the log, so Load gets the columns' types back.
            SampleData.WriteXml(SaveDialog.FileName, XmlWriteMode.WriteSchema)
        End If
    End Sub

    Private Sub LoadToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadToolStripMenuItem.Click
        Dim OpenDialog As New OpenFileDialog

        OpenDialog.Filter = "Prime Log Files (*.XML)|*.XML"
        If OpenDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            SampleData = New DataSet
            SampleData.ReadXml(OpenDialog.FileName)
            ShowLog()
        End If
    End Sub

End Class
