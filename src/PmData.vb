' Keeps a local copy of a remote unit's data in step with the unit over a serial link, using a
' background thread that UpdInit starts and UpdStop stops. On each pass the thread either decodes
' one incoming byte of a framed record or, when the line is quiet, sends a poll for the current
' domain and address. The domains are visited in a cycle: version, time, date, settings, readings,
' log headers, then back to version. Each received value is merged three ways against PrimeData
' (the last value seen from the unit) and LocalData (the working copy): unedited values take the
' unit's value, while a locally edited value sets SendChanges so the edit is written back before
' the cycle moves on. Changed domains are queued through PostUpdate, and PauseUpdates lets other
' code hold the thread between passes.
Imports System.Threading

Module PmData
    ''' <summary>
    ''' Domain the poller is working on. It selects which record type is polled and which local
    ''' edits are written back, and each received record moves it on once no write-back is pending.
    ''' </summary>
    Dim UpdDomain As Byte
    ''' <summary>
    ''' Start address within the current domain for the next poll or write-back. Paged domains raise
    ''' it by 16 per full page, and a merge conflict sets it to the first differing index.
    ''' </summary>
    Dim UpdAddr As UInt16

    Dim UpdThread As Thread
    ''' <summary>
    ''' Loop condition for the worker thread; UpdStop clears it, and the thread leaves at the top of
    ''' its next pass.
    ''' </summary>
    Dim UpdRun As Boolean = False
    ''' <summary>
    ''' Countdown of idle transmit passes before the next poll goes out. It is set to 20 after each
    ''' received byte, to 100 after a poll, and to 10 while the link is gated off, so a poll is sent
    ''' only after the line has been quiet for that many passes.
    ''' </summary>
    Dim UpdTimer As Integer

    ''' <summary>
    ''' Holds one decoded record without its start marker or escapes: byte 0 is the data count, byte
    ''' 1 the domain, bytes 2 and 3 the address low byte first, then the data, then the checksum
    ''' byte. It has 129 entries, and a write past the end throws and is caught, which drops the
    ''' record.
    ''' </summary>
    Dim UpdRxBuffer(128) As Byte
    ''' <summary>
    ''' -1 while hunting for the '*' start marker, otherwise the next write position in UpdRxBuffer.
    ''' </summary>
    Dim UpdRxPtr As Integer
    ''' <summary>
    ''' Set by an ESC byte so the byte after it is decoded by subtracting &amp;H40.
    ''' </summary>
    Dim UpdRxQuoted As Boolean
    ''' <summary>
    ''' Running sum of the decoded bytes of the current record, masked to 8 bits.
    ''' </summary>
    Dim UpdRxCheck As Integer

    ''' <summary>
    ''' Set when a received value disagrees with a local edit. The transmit branch then writes the
    ''' current domain's edits back, and while the flag is set the domain is not advanced.
    ''' </summary>
    Dim SendChanges As Boolean = False
    ''' <summary>
    ''' Set when a received value replaced the stored one, so that PostUpdate is called for that
    ''' domain.
    ''' </summary>
    Dim Changed As Boolean = False
    ''' <summary>
    ''' UpdPause is the request from other code; UpdPaused is the worker's acknowledgement, written
    ''' at the top of each pass.
    ''' </summary>
    Public UpdPause As Boolean = False
    Public UpdPaused As Boolean

    ''' <summary>
    ''' Queues the number of a domain whose fields changed; the code's own comments tie this to
    ''' refreshing those fields on the screen.
    ''' </summary>
    Sub PostUpdate(ByVal Domain As Byte)
        UpdQueue.Enqueue(Domain)
    End Sub

    ''' <summary>
    ''' Sets the pause request, then blocks the caller in 10 ms steps until the worker reports the
    ''' same state. On return the worker is idling (True) or running again (False), and the
    ''' acknowledgement only ever comes from the worker loop.
    ''' </summary>
    Sub PauseUpdates(ByVal State As Boolean)
        UpdPause = State
        Do Until UpdPaused = State
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Each pass of this loop does one of three things: acknowledges a pause, consumes one received
    ''' byte, or handles transmission. Only the module fields persist between passes, so a record
    ''' may be spread over any number of passes.
    ''' </summary>
    Sub UpdThreadRoutine()
        Dim RxByte As Integer
        Dim Cmd As UInt16
        Dim i As Integer
        Dim S As String
        Dim Minutes As Byte
        Dim Hours As Byte
        Dim ValueIdx As Integer
        Dim ValueIdxV As Byte
        Dim HdrIdx As Byte
        Dim SettingsBuffer() As Byte
        Dim j As Integer
        Dim NoParams As Byte
        Dim SettingsV() As Byte
        Dim SettingIdxV As Byte

        ' Start by hunting for a start marker, which discards any partial record left from an
        ' earlier run.
        UpdRxQuoted = False
        UpdRxPtr = -1
        Do While UpdRun
            If UpdPause Then
                UpdPaused = True
                Thread.Sleep(10)
            Else
                UpdPaused = False
                ' Nothing is received or sent until Primes has an entry, and a waiting byte always
                ' takes priority over transmitting.
                If Primes.Count > 0 AndAlso CommsRxReady() Then
                    Try
                        RxByte = CommsRxByte()
                        If UpdRxPtr < 0 Then ' Looking for start of message
                            ' While hunting, every byte other than '*' is discarded, ESC included,
                            ' so the reader resynchronises on the next marker. The marker itself
                            ' is neither stored nor summed.
                            If RxByte = Asc("*") Then
                                UpdRxPtr = 0
                                UpdRxCheck = 0
                            End If
                        ElseIf RxByte = 27 Then ' ESC
                            ' The ESC byte itself is neither stored nor summed; only the decoded
                            ' byte that follows it counts.
                            UpdRxQuoted = True
                        Else
                            If UpdRxQuoted Then
                                ' For example, an escaped &H6A is stored and summed as &H2A.
                                RxByte -= &H40
                                UpdRxQuoted = False
                            End If
                            UpdRxBuffer(UpdRxPtr) = RxByte
                            UpdRxCheck += RxByte
                            UpdRxCheck = UpdRxCheck And &HFF
                            UpdRxPtr += 1
                            ' A record is complete after count + 5 bytes: the count, the domain,
                            ' two address bytes, the data bytes and one checksum byte. For a count
                            ' of 3 the record ends when the pointer reaches 8. The test against 5
                            ' makes even a zero-count record wait for its header and checksum.
                            If UpdRxPtr >= 5 AndAlso UpdRxPtr >= UpdRxBuffer(0) + 5 Then   ' End of received record
                                ' The checksum byte is part of the sum, so the whole record must
                                ' add up to Asc("M") = 77 modulo 256. For example, bytes 1, 2, 0,
                                ' 0, 5 sum to 8, so the checksum byte must be 69. A record that
                                ' fails the check is dropped without any reply.
                                If UpdRxCheck = Asc("M") Then   ' Checksum correct
                                    ' Cmd is the 16-bit address taken from bytes 2 and 3, low byte
                                    ' first: bytes &H04 and &H80 give &H8004.
                                    Cmd = UpdRxBuffer(3)
                                    Cmd = Cmd << 8
                                    Cmd += UpdRxBuffer(2)
                                    Select Case UpdRxBuffer(1)
                                        Case DOMAIN_STATUS
                                            Select Case Cmd
                                                Case &H0 '  *0000 Comms Status
                                                Case &H8000 ' *0001 Poll .. all saved settings
                                                Case &H8001 ' *0002 Device Status
                                                Case &H8002 ' *0003 Handset Status
                                                Case &H8003 ' *0004 Blood Line Conditioning
                                                ' Only this status code acts. When no write-back is
                                                ' pending, it moves the cycle on from settings to
                                                ' readings or from readings to log headers, posting
                                                ' any outstanding change first.
                                                Case &H8004 ' *0005 Sample Pump
                                                    If UpdDomain = DOMAIN_SETTINGS Then
                                                        If Changed Then
                                                            PostUpdate(UpdDomain)
                                                            Changed = False
                                                        End If
                                                        If Not SendChanges Then
                                                            UpdDomain = DOMAIN_READINGS
                                                            UpdAddr = 0
                                                        End If
                                                    ElseIf UpdDomain = DOMAIN_READINGS Then
                                                        If Changed Then
                                                            PostUpdate(UpdDomain)
                                                            Changed = False
                                                        End If
                                                        If Not SendChanges Then
                                                            UpdDomain = DOMAIN_LOGHDR
                                                            UpdAddr = 0
                                                        End If
                                                    End If
                                                Case Else
                                            End Select
                                        Case DOMAIN_VERSION
                                            ' In a version record, the address field carries the
                                            ' version number. The data is a zero-terminated name
                                            ' read from byte 4, at most 16 characters, followed by
                                            ' an options byte.
                                            S = ""
                                            ' Changed is cleared here so that only this record's
                                            ' changes are posted.
                                            Changed = False
                                            ' The version is taken only while the two copies
                                            ' agree; it is never written back.
                                            If PrimeData.Version = LocalData.Version Then
                                                PrimeData.Version = Cmd
                                                LocalData.Version = Cmd
                                            End If
                                            i = 4
                                            ' The name stops at a zero byte or after index 19,
                                            ' whichever comes first.
                                            Do While UpdRxBuffer(i) <> 0 AndAlso i < 20
                                                S &= Chr(UpdRxBuffer(i))
                                                i += 1
                                            Loop
                                            ' The same three-way merge is used for every field
                                            ' below. If the local copy still equals the last
                                            ' received value, or already equals the new value, the
                                            ' new value goes into both copies. Otherwise the local
                                            ' copy holds an edit the unit lacks, and SendChanges
                                            ' is set so the edit is written back.
                                            If (PrimeData.Name = LocalData.Name) OrElse (LocalData.Name = S) Then
                                                If PrimeData.Name <> S Then
                                                    PrimeData.Name = S
                                                    LocalData.Name = S
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            ' The options byte sits just after the name's
                                            ' terminator, at i + 1.
                                            If (PrimeData.Options = LocalData.Options OrElse LocalData.Options = UpdRxBuffer(i + 1)) Then
                                                If PrimeData.Options <> UpdRxBuffer(i + 1) Then
                                                    PrimeData.Options = UpdRxBuffer(i + 1)
                                                    LocalData.Options = UpdRxBuffer(i + 1)
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If Changed Then
                                                PostUpdate(DOMAIN_VERSION)
                                                Changed = False
                                            End If
                                            ' Advance only when nothing needs writing back.
                                            ' Otherwise the domain stays put, so the transmit
                                            ' branch sends this domain's edits and later polls
                                            ' read it again.
                                            If Not SendChanges Then
                                                UpdDomain = DOMAIN_TIME
                                                UpdAddr = 0
                                            End If
                                        Case DOMAIN_TIME
                                            ' Time arrives in BCD: Format(&H45, "X") gives "45"
                                            ' and Val turns that into 45, so byte &H45 is stored
                                            ' as 45 minutes. Byte 4 of a time record is not read.
                                            Minutes = Val(Format(UpdRxBuffer(5), "X"))
                                            Hours = Val(Format(UpdRxBuffer(6), "X"))
                                            If (PrimeData.Minutes = LocalData.Minutes OrElse LocalData.Minutes = Minutes) Then
                                                If PrimeData.Minutes <> Minutes Then
                                                    PrimeData.Minutes = Minutes
                                                    LocalData.Minutes = PrimeData.Minutes
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If (PrimeData.Hours = LocalData.Hours OrElse LocalData.Hours = Hours) Then
                                                If PrimeData.Hours <> Hours Then
                                                    PrimeData.Hours = Hours
                                                    LocalData.Hours = PrimeData.Hours
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If Changed Then
                                                PostUpdate(DOMAIN_TIME)
                                                Changed = False
                                            End If
                                            If Not SendChanges Then
                                                UpdDomain = DOMAIN_DATE
                                                UpdAddr = 0
                                            End If
                                        Case DOMAIN_DATE
                                            ' Day, month and year come in BCD, as the time does,
                                            ' and are kept in decimal.
                                            UpdRxBuffer(6) = Val(Format(UpdRxBuffer(6), "X"))
                                            UpdRxBuffer(7) = Val(Format(UpdRxBuffer(7), "X"))
                                            UpdRxBuffer(8) = Val(Format(UpdRxBuffer(8), "X"))
                                            ' Day of week (byte 4) and week (byte 5) are taken as
                                            ' received, with no BCD conversion, and are sent back
                                            ' the same way.
                                            If (PrimeData.DayOfWeek = LocalData.DayOfWeek OrElse LocalData.DayOfWeek = UpdRxBuffer(4)) Then
                                                If PrimeData.DayOfWeek <> UpdRxBuffer(4) Then
                                                    PrimeData.DayOfWeek = UpdRxBuffer(4)
                                                    LocalData.DayOfWeek = PrimeData.DayOfWeek
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If (PrimeData.Week = LocalData.Week OrElse LocalData.Week = UpdRxBuffer(5)) Then
                                                If PrimeData.Week <> UpdRxBuffer(5) Then
                                                    PrimeData.Week = UpdRxBuffer(5)
                                                    LocalData.Week = PrimeData.Week
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If (PrimeData.DayOfMonth = LocalData.DayOfMonth OrElse LocalData.DayOfMonth = UpdRxBuffer(6)) Then
                                                If PrimeData.DayOfMonth <> UpdRxBuffer(6) Then
                                                    PrimeData.DayOfMonth = UpdRxBuffer(6)
                                                    LocalData.DayOfMonth = PrimeData.DayOfMonth
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If (PrimeData.Month = LocalData.Month OrElse LocalData.Month = UpdRxBuffer(7)) Then
                                                If PrimeData.Month <> UpdRxBuffer(7) Then
                                                    PrimeData.Month = UpdRxBuffer(7)
                                                    LocalData.Month = PrimeData.Month
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If (PrimeData.Year = LocalData.Year OrElse LocalData.Year = UpdRxBuffer(8)) Then
                                                If PrimeData.Year <> UpdRxBuffer(8) Then
                                                    PrimeData.Year = UpdRxBuffer(8)
                                                    LocalData.Year = PrimeData.Year
                                                    Changed = True
                                                End If
                                            Else
                                                SendChanges = True
                                            End If
                                            If Changed Then
                                                PostUpdate(DOMAIN_DATE)
                                                Changed = False
                                            End If
                                            If Not SendChanges Then
                                                UpdDomain = DOMAIN_SETTINGS
                                                UpdAddr = 0
                                            End If
                                        Case DOMAIN_SETTINGS
                                            ' Both arrays grow to cover the received page; they
                                            ' are resized together so their indexes line up, and
                                            ' they never shrink. For example, a page of 16 at
                                            ' address 32 needs length 48. New entries start at
                                            ' zero in both copies, so they merge cleanly.
                                            If PrimeData.Settings.Length < Cmd + UpdRxBuffer(0) Then
                                                System.Array.Resize(PrimeData.Settings, Cmd + UpdRxBuffer(0))
                                                System.Array.Resize(LocalData.Settings, Cmd + UpdRxBuffer(0))
                                            End If
                                            ' At the first conflicting index the loop stops and
                                            ' UpdAddr records that index, so the write-back starts
                                            ' there. The rest of the page is left unmerged until a
                                            ' later poll.
                                            For ValueIdx = 0 To UpdRxBuffer(0) - 1
                                                If (PrimeData.Settings(Cmd + ValueIdx) = LocalData.Settings(Cmd + ValueIdx) OrElse LocalData.Settings(Cmd + ValueIdx) = UpdRxBuffer(4 + ValueIdx)) Then
                                                    If PrimeData.Settings(Cmd + ValueIdx) <> UpdRxBuffer(4 + ValueIdx) Then
                                                        PrimeData.Settings(Cmd + ValueIdx) = UpdRxBuffer(4 + ValueIdx)
                                                        LocalData.Settings(Cmd + ValueIdx) = PrimeData.Settings(Cmd + ValueIdx)
                                                        Changed = True
                                                    End If
                                                Else
                                                    UpdAddr = Cmd + ValueIdx
                                                    SendChanges = True
                                                    Exit For
                                                End If
                                            Next ValueIdx
                                            ' A full page of 16 means more may follow, so the next
                                            ' poll asks for the following address in the same
                                            ' domain. A shorter page ends the domain.
                                            If UpdRxBuffer(0) = 16 Then
                                                If Not SendChanges Then
                                                    UpdAddr = Cmd + 16
                                                End If
                                            Else
                                                If Changed Then
                                                    PostUpdate(DOMAIN_SETTINGS)
                                                End If
                                                If Not SendChanges Then
                                                    UpdDomain = DOMAIN_READINGS
                                                    UpdAddr = 0
                                                End If
                                            End If
                                        Case DOMAIN_READINGS
                                            ' Readings are merged exactly as the settings are, in
                                            ' pages of 16.
                                            If PrimeData.Readings.Length < Cmd + UpdRxBuffer(0) Then
                                                System.Array.Resize(PrimeData.Readings, Cmd + UpdRxBuffer(0))
                                                System.Array.Resize(LocalData.Readings, Cmd + UpdRxBuffer(0))
                                            End If
                                            For ValueIdxV = 0 To UpdRxBuffer(0) - 1
                                                If (PrimeData.Readings(Cmd + ValueIdxV) = LocalData.Readings(Cmd + ValueIdxV) OrElse LocalData.Readings(Cmd + ValueIdxV) = UpdRxBuffer(4 + ValueIdxV)) Then
                                                    If PrimeData.Readings(Cmd + ValueIdxV) <> UpdRxBuffer(4 + ValueIdxV) Then
                                                        PrimeData.Readings(Cmd + ValueIdxV) = UpdRxBuffer(4 + ValueIdxV)
                                                        LocalData.Readings(Cmd + ValueIdxV) = PrimeData.Readings(Cmd + ValueIdxV)
                                                        Changed = True
                                                    End If
                                                Else
                                                    UpdAddr = Cmd + ValueIdxV
                                                    SendChanges = True
                                                    Exit For
                                                End If
                                            Next ValueIdxV
                                            If UpdRxBuffer(0) = 16 Then
                                                If Not SendChanges Then   ' Count = 16, set up to get next group of parameters
                                                    UpdAddr = Cmd + 16
                                                End If
                                            Else
                                                If Changed Then   ' Update those changed fields on the screen
                                                    PostUpdate(DOMAIN_READINGS)
                                                End If
                                                If Not SendChanges Then   ' Count < 16, set up to get Log Headers
                                                    UpdDomain = DOMAIN_LOGHDR
                                                    UpdAddr = 0
                                                End If
                                            End If
                                        Case DOMAIN_LOGHDR
                                            ' Log headers use the same merge, but they are handled
                                            ' as a single page starting at the received address.
                                            If PrimeData.LogHdr.Length < Cmd + UpdRxBuffer(0) Then
                                                System.Array.Resize(PrimeData.LogHdr, Cmd + UpdRxBuffer(0))
                                                System.Array.Resize(LocalData.LogHdr, Cmd + UpdRxBuffer(0))
                                            End If
                                            For HdrIdx = 0 To UpdRxBuffer(0) - 1
                                                If (PrimeData.LogHdr(Cmd + HdrIdx) = LocalData.LogHdr(Cmd + HdrIdx) OrElse LocalData.LogHdr(Cmd + HdrIdx) = UpdRxBuffer(4 + HdrIdx)) Then
                                                    If PrimeData.LogHdr(Cmd + HdrIdx) <> UpdRxBuffer(4 + HdrIdx) Then
                                                        PrimeData.LogHdr(Cmd + HdrIdx) = UpdRxBuffer(4 + HdrIdx)
                                                        LocalData.LogHdr(Cmd + HdrIdx) = PrimeData.LogHdr(Cmd + HdrIdx)
                                                        Changed = True
                                                    End If
                                                Else
                                                    UpdAddr = Cmd + HdrIdx
                                                    SendChanges = True
                                                    Exit For
                                                End If
                                            Next HdrIdx
                                            If UpdRxBuffer(0) = 16 Then
                                                ' A full page of 16 log headers only raises a
                                                ' message box. The domain and address are left
                                                ' unchanged, so the cycle repeats this poll.
                                                MsgBox("LogHdr ???")
                                            Else
                                                If Changed Then   ' Update those changed fields on the screen
                                                    PostUpdate(DOMAIN_LOGHDR)
                                                End If
                                                If Not SendChanges Then  ' Count < 16, finished the Log Headers
                                                    ' After the log headers the cycle wraps back to the
                                                    ' version record.
                                                    UpdDomain = DOMAIN_VERSION
                                                    UpdAddr = 0
                                                End If
                                            End If
                                    End Select
                                End If
                                ' Reached after every complete record, whether or not its checksum
                                ' passed, so the next byte must be a new start marker.
                                UpdRxPtr = -1 ' Wait for start of message
                            End If
                        End If
                    Catch ex As Exception
                        ' Any error while decoding, such as a count that runs past the buffer,
                        ' drops the partial record and resumes hunting.
                        UpdRxPtr = -1
                    End Try
                    ' Every received byte postpones the next poll by 20 passes.
                    UpdTimer = 20
                ElseIf Primes.Count > 0 AndAlso ChangeTimer = 0 Then   ' Transmit here
                    ' Pending edits are sent before any poll. A later poll then reads the domain
                    ' again, and a value the unit took now matches LocalData and merges without
                    ' conflict.
                    If SendChanges Then   ' Update prime with any changes
                        Select Case UpdDomain
                            Case DOMAIN_VERSION
                                If LocalData.Name <> PrimeData.Name Then
                                    ' The name is sent zero-terminated at address 1. New
                                    ' Byte(Length) has Length + 1 entries, and after the loop j
                                    ' equals Length, which is the terminator's slot; for an empty
                                    ' name j is 0.
                                    SettingsBuffer = New Byte(LocalData.Name.Length) {}
                                    For j = 0 To LocalData.Name.Length - 1
                                        SettingsBuffer(j) = Asc(LocalData.Name(j))
                                    Next j
                                    SettingsBuffer(j) = 0
                                    CommsTxRecord(DOMAIN_VERSION, 1, SettingsBuffer)
                                End If
                                If LocalData.Options <> PrimeData.Options Then
                                    ' Options are sent as a single byte at address 2.
                                    SettingsBuffer = New Byte(0) {}
                                    SettingsBuffer(0) = LocalData.Options
                                    CommsTxRecord(DOMAIN_VERSION, 2, SettingsBuffer)
                                End If
                                SendChanges = False
                            Case DOMAIN_TIME
                                SettingsBuffer = New Byte(2) {}
                                SettingsBuffer(0) = 0 ' spare
                                ' This converts decimal back to BCD: Format(45) gives "45", and
                                ' Val("&H45") is 69, which is &H45. The layout mirrors the
                                ' received record: spare, minutes, hours.
                                SettingsBuffer(1) = Val("&H" & Format(LocalData.Minutes))
                                SettingsBuffer(2) = Val("&H" & Format(LocalData.Hours))
                                CommsTxRecord(DOMAIN_TIME, 0, SettingsBuffer)
                                SendChanges = False
                            Case DOMAIN_DATE
                                ' The layout is day of week, week, then day, month and year in
                                ' BCD, matching received bytes 4 to 8.
                                SettingsBuffer = New Byte(4) {}
                                SettingsBuffer(0) = LocalData.DayOfWeek
                                SettingsBuffer(1) = LocalData.Week
                                SettingsBuffer(2) = Val("&H" & Format(LocalData.DayOfMonth))
                                SettingsBuffer(3) = Val("&H" & Format(LocalData.Month))
                                SettingsBuffer(4) = Val("&H" & Format(LocalData.Year))
                                CommsTxRecord(DOMAIN_DATE, 0, SettingsBuffer)
                                SendChanges = False
                            Case DOMAIN_SETTINGS
                                ' Counts the run of differing entries starting at UpdAddr, at most
                                ' 16. When the run reaches the end of the array, reading past it
                                ' throws and the count keeps its value.
                                NoParams = 0
                                Try
                                    Do While NoParams < 16 AndAlso LocalData.Settings(UpdAddr + NoParams) <> PrimeData.Settings(UpdAddr + NoParams)
                                        NoParams += 1
                                    Loop
                                Catch ex As Exception
                                End Try
                                ' Only that contiguous run is sent, addressed at UpdAddr; when the
                                ' run is empty, no record goes out.
                                If NoParams > 0 Then
                                    SettingsV = New Byte(NoParams - 1) {}
                                    For SettingIdxV = 0 To NoParams - 1
                                        SettingsV(SettingIdxV) = LocalData.Settings(UpdAddr + SettingIdxV)
                                    Next SettingIdxV
                                    CommsTxRecord(DOMAIN_SETTINGS, UpdAddr, SettingsV)
                                End If
                                SendChanges = False
                            Case DOMAIN_READINGS
                            Case DOMAIN_LOGHDR
                                ' Log headers are written back whole, from address 0, rather than
                                ' as a run of differences.
                                If LocalData.LogHdr.Length > 0 Then
                                    SettingsBuffer = New Byte(LocalData.LogHdr.Length - 1) {}
                                    System.Array.Copy(LocalData.LogHdr, SettingsBuffer, LocalData.LogHdr.Length)
                                    CommsTxRecord(DOMAIN_LOGHDR, 0, SettingsBuffer)
                                End If
                                SendChanges = False
                        End Select
                    End If
                    ' A poll is a record for the current domain and address with no data. After a
                    ' poll the countdown restarts at 100 idle passes, unless received bytes reset
                    ' it first.
                    If UpdTimer = 0 Then
                        CommsTxRecord(UpdDomain, UpdAddr, Nothing)
                        UpdTimer = 100
                    Else
                        UpdTimer -= 1
                    End If
                Else
                    ' The link is gated off: sleep, then re-arm the poll countdown at 10.
                    Thread.Sleep(10)
                    UpdTimer = 10
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Seeds PrimeData's three arrays with one zero entry each, so the length checks in the merge
    ''' have an array to test. It then starts the cycle at the version record, address 0, on a new
    ''' thread.
    ''' </summary>
    Sub UpdInit()
        PrimeData.Readings = New Byte() {0}
        PrimeData.Settings = New Byte() {0}
        PrimeData.LogHdr = New Byte() {0}
        UpdDomain = DOMAIN_VERSION
        UpdAddr = 0
        UpdRun = True
        UpdThread = New Thread(AddressOf UpdThreadRoutine)
        UpdThread.Start()
    End Sub

    ''' <summary>
    ''' Clears the run flag and blocks until the worker has left its loop, which happens after its
    ''' current pass. When no thread was started, it only clears the reference.
    ''' </summary>
    Sub UpdStop()
        If UpdThread IsNot Nothing Then
            UpdRun = False
            Do While UpdThread.IsAlive
                Thread.Sleep(10)
            Loop
        End If
        UpdThread = Nothing
    End Sub
End Module
