' Holds the program's shared state: two copies of a device data record, the screen-definition
' DataSet, and a few queues and timers. It also holds the routines that read and write named
' values inside that record. A name is looked up in the "Values" table of ScreenData, whose row
' gives the area, byte offset, size, bit mask, type and scale, and the numeric Area picks which
' byte array or header field is touched. Display reads mostly come from PrimeData, while every
' setter writes into LocalData. The byte getters and setters are the base that the unsigned,
' signed, string and text routines build on.
Imports System.Collections.Specialized

Module PmGlobals

    Public Ports As New StringCollection
    Public Primes As New ArrayList

    ''' <summary>
    ''' One device record. Settings, Readings and LogHdr are raw byte arrays addressed by offset,
    ''' and the Area numbers 5, 6 and 7 used below select them, matching the DOMAIN_ constants of
    ''' the same values.
    ''' </summary>
    Public Structure PData
        Public Version As UInt16
        Public Hours As Byte
        Public Minutes As Byte
        Public DayOfWeek As Byte
        Public Week As Byte
        Public DayOfMonth As Byte
        Public Month As Byte
        Public Year As Byte
        Public Name As String
        Public Options As Byte
        Public Settings() As Byte
        Public Readings() As Byte
        Public LogHdr() As Byte
    End Structure
    ''' <summary>
    ''' Copy read by GetValueByte, GetValueUnsigned, GetValueSigned and GetValueStr, and so the
    ''' source of most text that GetValueString shows.
    ''' </summary>
    Public PrimeData As PData
    ''' <summary>
    ''' Copy read by the GetLocal functions and changed by every Set routine, so edits build up here
    ''' without touching PrimeData.
    ''' </summary>
    Public LocalData As PData
    ''' <summary>
    ''' Expected to contain a "Values" table whose rows carry Name, Area, Offset, Size, Mask, Type,
    ''' Max and Scale columns, as read throughout this module.
    ''' </summary>
    Public ScreenData As DataSet
    Public CurrentTab As Panel

    Public Structure UpdEntry
        Public Channeln As Byte
        Public Name As String
    End Structure
    Public UpdQueue As New Queue

    Public Const CHANGE_TIME = 25
    Public ChangeTimer As Integer

    Public Const DOMAIN_STATUS = 0
    Public Const DOMAIN_VERSION = 1
    Public Const DOMAIN_TIME = 3
    Public Const DOMAIN_DATE = 4
    Public Const DOMAIN_SETTINGS = 5
    Public Const DOMAIN_READINGS = 6
    Public Const DOMAIN_LOGHDR = 7
    Public Const DOMAIN_LOGREC = 8

    Public MainForm As frmMain
    Public LogForm As frmDatalog

    Public Function GetValueByName(ByVal ValName As String) As Integer

        Dim Values() As DataRow

        ' Single quotes are doubled so a name containing an apostrophe still forms a valid
        ' DataTable.Select filter. Only the first matching row is used, and an unknown name yields
        ' 0.
        Values = ScreenData.Tables("Values").Select("Name = '" & ValName.Replace("'", "''") & "'")
        If Values.Count() >= 1 Then
            ' Reads from PrimeData; GetLocalValueByName below is the same lookup against
            ' LocalData.
            Return GetValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
        End If
        Return 0

    End Function

    Public Function GetLocalValueByName(ByVal ValName As String) As Integer

        Dim Values() As DataRow

        Values = ScreenData.Tables("Values").Select("Name = '" & ValName.Replace("'", "''") & "'")
        If Values.Count() >= 1 Then
            ' Used where the current edited state matters, for example the per-channel Mode and
            ' Method lookups in GetValueString and SetValueString.
            Return GetLocalValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
        End If
        Return 0

    End Function

    Public Function GetStringByName(ByVal sName As String) As String

        Dim Values() As DataRow

        ' Only text that starts with "=" is treated as a value name. Other text is returned
        ' unchanged, so a caption can be either literal text or a reference to a stored string.
        If sName.StartsWith("=") Then
            sName = sName.Substring(1)
            Values = ScreenData.Tables("Values").Select("Name = '" & sName.Replace("'", "''") & "'")
            If Values.Count() >= 1 Then
                ' If the "=" name is not in the table, the name without its "=" falls through to
                ' the Return below.
                Return GetValueStr(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"))
            End If
        End If
        Return sName

    End Function


    Public Function GetValueStr(ByVal Area As Integer, ByVal Offset As Integer, ByVal MaxLen As Integer)

        Dim str As String = ""

        Try
            ' Area 1 returns the whole Name field regardless of Offset and MaxLen. Any other area
            ' except 5 gives an empty string.
            Select Case Area

                Case 1
                    Return PrimeData.Name

                Case 5
                    ' Reads characters until a zero byte or MaxLen characters. An index past the
                    ' end of Settings throws into the empty Catch, so the partial string built so
                    ' far is returned.
                    While ((PrimeData.Settings(Offset) <> 0) And (str.Length() < MaxLen))
                        str &= Chr(PrimeData.Settings(Offset))
                        Offset += 1
                    End While
            End Select
        Catch ex As Exception
        End Try
        Return str

    End Function


    Public Sub SetValueStr(ByVal Area As Integer, ByVal offset As Integer, ByVal MaxLen As Integer, ByVal Value As String)

        Dim i As Integer

        ' Truncating first keeps the written characters within MaxLen.
        If Value.Length() > MaxLen Then
            Value = Value.Substring(0, MaxLen)
        End If
        Select Case Area
            Case 1
                LocalData.Name = Value
            Case 5
                ' Each character is stored as its Asc code, one byte per character, starting at
                ' offset.
                For i = 0 To Value.Length() - 1
                    LocalData.Settings(i + offset) = Asc(Value.Chars(i))
                Next
                ' After the loop i equals the string length, so this writes a zero terminator just
                ' past the last character. That is the stop byte GetValueStr looks for, and it
                ' means up to MaxLen + 1 bytes are used.
                LocalData.Settings(i + offset) = 0
        End Select

    End Sub


    Public Function GetValueByte(ByVal Area As Integer, ByVal Offset As Integer, ByVal Mask As Byte) As Byte

        Dim Result As Byte

        Result = 0

        Try
            ' Area 1 only exposes Options, at offset 20; any other offset in that area, or an
            ' unknown area, reads as 0.
            Select Case Area
                Case 1
                    If Offset = 20 Then
                        Result = PrimeData.Options
                    End If
                Case 5
                    Result = PrimeData.Settings(Offset)
                Case 6
                    Result = PrimeData.Readings(Offset)
                Case 7
                    Result = PrimeData.LogHdr(Offset)
            End Select

            ' The mask extracts a bit field and right-aligns it. Example: stored byte &HB5 with
            ' mask &H30 gives &H30 after And, and the loop shifts both right four times until the
            ' mask's lowest bit is set, returning 3. A mask of 0 returns the whole byte.
            If Mask <> 0 Then
                Result = Result And Mask
                ' The loop only ends because the mask is nonzero here; a zero mask would never
                ' reach bit 1.
                While Not ((Mask And 1) = 1)
                    Result = Result >> 1
                    Mask = Mask >> 1
                End While
            End If
        Catch ex As Exception
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Same extraction as GetValueByte but against LocalData and without a Try, so a bad offset
    ''' raises to the caller.
    ''' </summary>
    Public Function GetLocalValueByte(ByVal Area As Integer, ByVal Offset As Integer, ByVal Mask As Byte) As Byte

        Dim Result As Byte

        Result = 0

        Select Case Area
            Case 1
                If Offset = 20 Then
                    Result = LocalData.Options
                End If
            Case 5
                Result = LocalData.Settings(Offset)
            Case 6
                Result = LocalData.Readings(Offset)
            Case 7
                Result = LocalData.LogHdr(Offset)
        End Select

        If Mask <> 0 Then
            Result = Result And Mask
            While Not ((Mask And 1) = 1)
                Result = Result >> 1
                Mask = Mask >> 1
            End While
        End If
        Return Result

    End Function

    Public Sub SetValueByte(ByVal Area As Integer, ByVal Offset As Integer, ByVal Mask As Byte, ByVal V As Byte)

        Dim t, Current As Byte

        ' With a mask, the new field is merged into the existing byte rather than overwriting it.
        ' Example: mask &H30, V = 2, existing byte &HB5. Current becomes &H85 after clearing the
        ' masked bits, V shifts left four times to &H20, and the result written is &HA5.
        If Mask > 0 Then
            ' Mask 0 fetches the raw, unshifted byte from LocalData, since the merge happens on
            ' the local copy.
            Current = GetLocalValueByte(Area, Offset, 0)
            Current = Current And (Not Mask)
            t = Mask
            While Not ((t And 1) = 1)
                t = t >> 1
                V = V << 1
            End While
            V = V And Mask
            V = V Or Current
        End If

        ' Without a mask V replaces the whole byte. Area 6 has no case here, so writes to it only
        ' show the message box.
        Select Case (Area)
            Case 1
                If (Offset = 20) Then
                    LocalData.Options = V
                End If
            Case 5
                LocalData.Settings(Offset) = V
            Case 7
                LocalData.LogHdr(Offset) = V
            Case Else
                MsgBox("SetValueByte ?")
        End Select

    End Sub

    Public Function GetValueUnsigned(ByVal Area As Integer, ByVal Offset As Integer, ByVal Size As Integer, ByVal Mask As Integer) As UInt32

        Dim Result As UInt32

        Result = 0
        ' Bytes are little-endian: the byte at Offset is least significant. Each of the 8-bit
        ' slices of Mask applies to the byte it lines up with. Example: Size 2, bytes &H34 at
        ' Offset and &H12 at Offset + 1, Mask 0 gives &H1234 = 4660.
        If Size >= 4 Then
            Result += GetValueByte(Area, (Offset + 3), (Mask >> 24) And 255)
            ' Shifting after each higher byte leaves room for the next lower one, so the lowest
            ' byte is added last without a shift.
            Result <<= 8
        End If
        If Size >= 3 Then
            Result += GetValueByte(Area, (Offset + 2), (Mask >> 16) And 255)
            Result <<= 8
        End If
        If Size >= 2 Then
            Result += GetValueByte(Area, (Offset + 1), (Mask >> 8) And 255)
            Result <<= 8
        End If
        Result += GetValueByte(Area, Offset, Mask And 255)

        Return Result

    End Function

    Public Function GetLocalValueUnsigned(ByVal Area As Integer, ByVal Offset As Integer, ByVal Size As Integer, ByVal Mask As Integer) As UInt32

        Dim Result As UInt32

        Result = 0
        ' Same assembly as GetValueUnsigned, reading LocalData instead of PrimeData.
        If Size >= 4 Then
            Result += GetLocalValueByte(Area, (Offset + 3), (Mask >> 24) And 255)
            Result <<= 8
        End If
        If Size >= 3 Then
            Result += GetLocalValueByte(Area, (Offset + 2), (Mask >> 16) And 255)
            Result <<= 8
        End If
        If Size >= 2 Then
            Result += GetLocalValueByte(Area, (Offset + 1), (Mask >> 8) And 255)
            Result <<= 8
        End If
        Result += GetLocalValueByte(Area, Offset, Mask And 255)

        Return Result

    End Function

    Public Sub SetValueUnsigned(ByVal Area As Integer, ByVal Offset As Integer, ByVal Size As Integer, ByVal Mask As Integer, ByVal V As UInt32)

        ' Writes low byte first. Each byte gets its own 8-bit slice of both Mask and V, so masked
        ' fields spanning several bytes are merged byte by byte through SetValueByte.
        SetValueByte(Area, Offset, Mask And 255, V And 255)
        If Size >= 2 Then
            SetValueByte(Area, (Offset + 1), (Mask >> 8) And 255, (V >> 8) And 255)
        End If
        If Size >= 3 Then
            SetValueByte(Area, (Offset + 2), (Mask >> 16) And 255, (V >> 16) And 255)
        End If
        If Size >= 4 Then
            SetValueByte(Area, (Offset + 3), (Mask >> 24) And 255, (V >> 24) And 255)
        End If

    End Sub

    Public Function GetValueSigned(ByVal Area As Integer, ByVal Offset As Integer, ByVal Size As Integer, ByVal Mask As Integer) As Integer

        Dim Ut As UInt64
        Dim T As Int64

        Ut = 0
        T = 0
        ' The bytes are assembled exactly as in GetValueUnsigned, then reinterpreted as two's
        ' complement for the given Size.
        If Size >= 4 Then
            Ut += GetValueByte(Area, (Offset + 3), (Mask >> 24) And 255)
            Ut <<= 8
        End If
        If Size >= 3 Then
            Ut += GetValueByte(Area, (Offset + 2), (Mask >> 16) And 255)
            Ut <<= 8
        End If
        If Size >= 2 Then
            Ut += GetValueByte(Area, (Offset + 1), (Mask >> 8) And 255)
            Ut <<= 8
        End If
        Ut += GetValueByte(Area, Offset, Mask And 255)

        ' A raw value at or above half the range is negative. Example: Size 2, raw &HFF00 = 65280
        ' is at least 32768, so the result is 65280 - 65536 = -256.
        Select Case Size
            Case 1
                If Ut >= 128 Then
                    T = Ut - 256
                Else
                    T = Ut
                End If
            Case 2
                If Ut >= 32768 Then
                    T = Ut - 65536
                Else
                    T = Ut
                End If
            Case 3
                If Ut >= 8388608 Then
                    T = Ut - 16777216
                Else
                    T = Ut
                End If
            Case 4
                If Ut >= 2147483648L Then
                    T = Ut - 4294967296L
                Else
                    T = Ut
                End If
        End Select

        Return T

    End Function

    Public Sub SetValueSigned(ByVal Area As Integer, ByVal Offset As Integer, ByVal Size As Integer, ByVal Mask As Integer, ByVal V As Int64)

        Dim U As UInt64

        ' Negative values are turned into their two's complement for Size bytes before splitting.
        ' Example: Size 2, V = -256 gives U = 65280, stored as &H00 at Offset and &HFF at Offset +
        ' 1. A Size outside 1 to 4 leaves U at 0.
        If V < 0 Then
            Select Case Size
                Case 1
                    U = V + 256
                Case 2
                    U = V + 65536
                Case 3
                    U = V + 16777216
                Case 4
                    U = V + 4294967296L
            End Select
        Else
            U = V
        End If

        SetValueByte(Area, Offset, Mask And 255, U And 255)
        If Size >= 2 Then
            SetValueByte(Area, (Offset + 1), (Mask >> 8) And 255, (U >> 8) And 255)
        End If
        If Size >= 3 Then
            SetValueByte(Area, (Offset + 2), (Mask >> 16) And 255, (U >> 16) And 255)
        End If
        If Size >= 4 Then
            SetValueByte(Area, (Offset + 3), (Mask >> 24) And 255, (U >> 24) And 255)
        End If

    End Sub

    Public Function CurrentUnits() As Integer

        ' Bit 7 of the device Options byte selects display units: set returns 1, which the
        ' temperature cases treat as Fahrenheit, and clear returns 0 for Celsius.
        If (PrimeData.Options And 128) Then
            Return 1
        Else
            Return 0
        End If

    End Function

    Public Function GetValueString(ByVal ValName As String) As String

        Dim Result As String
        Dim Values() As DataRow
        Dim Strings() As String
        Dim Ty As String
        Dim T, Tout As Single
        Dim Method, Mode, IVal As Integer
        Dim SVal As Single
        Dim CVal As Byte
        Dim OutVal As Byte

        ' "?value?" is what the caller gets when the type matches no case below, or a Select index
        ' is out of range.
        Result = "?value?"
        Values = ScreenData.Tables("Values").Select("Name = '" & ValName.Replace("'", "''") & "'")
        If Values.Count() >= 1 Then
            Ty = Values(0)("Type").ToString()
        Else
            Ty = ""
        End If

        Strings = Nothing
        ' A type written as Select(a,b,c) carries its choice list. Substring(7) skips "Select("
        ' after the closing ")" has been cut, leaving "a,b,c" to split into Strings.
        If Ty.StartsWith("Select") Then
            If Ty.EndsWith(")") Then
                Ty = Ty.Substring(0, Ty.Length() - 1)
            End If
            Strings = Ty.Substring(7).Split(",")
            Ty = "Select"
        End If

        If Values.Count() >= 1 Then

            ' The type match is case-insensitive, so the table may spell types in any case.
            Select Case Ty.ToLower()
                Case "temp"
                    ' Temperatures are signed fixed point in 1/256 degree Celsius. Example: raw
                    ' 6400 gives 25.00 C, or 32 + 25 * 9 / 5 = 77.00 F when CurrentUnits is 1.
                    T = GetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    T /= 256
                    If CurrentUnits() = 1 Then
                        T = 32 + ((T * 9) / 5)
                        Result = Format(T, "0.00 F")
                    Else
                        Result = Format(T, "0.00 C")
                    End If

                Case "tempdiff"
                    ' A difference only scales by 9/5 for Fahrenheit and adds no 32 offset, since
                    ' the offset cancels in a difference.
                    Tout = GetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    Tout /= 256
                    If CurrentUnits() = 1 Then
                        Tout = (Tout * 9) / 5
                        Result = Format(Tout, "0.00 F")
                    Else
                        Result = Format(Tout, "0.00 C")
                    End If

                Case "setpoint"
                    ' The first character of the value name picks the companion Mode and Method
                    ' values, read from LocalData so display follows the mode currently being
                    ' edited.
                    Mode = GetLocalValueByName(ValName.Substring(0, 1) & "Mode")
                    If Mode = 0 Then
                        ' Mode 0 holds an unsigned level, and any other mode holds a signed
                        ' temperature, so the mode decides how the same bytes are decoded.
                        SVal = GetValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    Else
                        SVal = GetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    End If
                    Method = GetLocalValueByName(ValName.Substring(0, 1) & "Method")
                    If Mode = 0 Then
                        If Method = 0 Then
                            If SVal = 0 Then
                                Result = "OFF"
                            Else
                                Result = "ON"
                            End If
                        Else
                            ' The level is stored as percent times 256, and the "%" format
                            ' multiplies by 100. Example: raw 12800 gives 50, then 0.5, shown as
                            ' "50.00 %".
                            SVal /= 256
                            Result = Format(SVal / 100, "0.00 %")
                        End If
                    Else
                        SVal /= 256
                        If CurrentUnits() = 1 Then
                            SVal = 32 + ((SVal * 9) / 5)
                            Result = Format(SVal, "0.00 F")
                        Else
                            Result = Format(SVal, "0.00 C")
                        End If
                    End If

                Case "settime"
                    ' The byte at Offset + 1 holds hours and the byte at Offset holds minutes,
                    ' both shown whole with mask 255.
                    Result = Format(GetValueByte(Values(0)("Area"), Values(0)("Offset") + 1, 255), "00") & ":" & Format(GetValueByte(Values(0)("Area"), Values(0)("Offset"), 255), "00")

                Case "time"
                    ' The clock is taken from the LocalData fields, not from any area offset.
                    Result = Format(LocalData.Hours, "00") & ":" & Format(LocalData.Minutes, "00")

                Case "string"
                    Result = GetValueStr(Values(0)("Area"), Values(0)("Offset"), Values(0)("Max"))

                Case "unsigned"
                    IVal = GetValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    Try
                        ' An empty format string prints the plain number. The Try leaves "?value?"
                        ' if formatting fails.
                        Result = Format(IVal, "")
                    Catch ex As Exception
                    End Try

                Case "signed"
                    SVal = GetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"))
                    ' A nonzero Scale divides the stored integer, and the result is shown to two
                    ' decimals. A Scale of 0 shows the raw integer.
                    If Values(0)("Scale") <> 0 Then
                        SVal /= Values(0)("Scale")
                        Result = Format(SVal, "0.00")
                    Else
                        Result = Format(SVal, "")
                    End If

                Case "select"
                    CVal = GetValueByte(Values(0)("Area"), Values(0)("Offset"), Values(0)("Mask"))
                    ' The masked byte indexes the choice list. Example: mask &H30 yielding 3 with
                    ' choices "a,b" keeps "?value?", since index 3 is out of range.
                    If CVal < Strings.Count() Then
                        Result = Strings(CVal)
                    End If

                Case "output"
                    ' Read from LocalData so the shown output reflects pending edits.
                    OutVal = GetLocalValueByte(Values(0)("Area"), Values(0)("Offset"), Values(0)("Mask"))
                    Select Case GetLocalValueByName(ValName.Substring(0, 1) & "Method")
                        Case 0
                            ' For method 0 the output is a switch: 128 or more is ON. Methods 1
                            ' and 2 show a fraction of 255, for example 128 gives 0.502, formatted
                            ' as "50.20 %".
                            If OutVal >= 128 Then
                                Result = "ON"
                            Else
                                Result = "OFF"
                            End If
                        Case 1, 2
                            Result = Format(OutVal / 255.0, "0.00 %")
                    End Select

            End Select
        Else
            MsgBox("Name not defined in XML - " & ValName)
        End If

        Return Result

    End Function

    Public Sub SetValueString(ByVal ValName As String, ByVal NewVal As String)

        Dim Values() As DataRow
        Dim Strings() As String
        Dim T As Single
        Dim Es As Exception
        Dim I, Mode, Method As Integer
        Dim UVal As Single
        Dim Hrs, Min As Byte
        Dim cout As Single
        Dim CVal As Integer
        Dim OutVal As Integer
        Dim Ty As String

        Try
            ' Surrounding spaces are dropped so suffix checks like EndsWith("F") see the last real
            ' character.
            NewVal = NewVal.Trim()
            Values = ScreenData.Tables("Values").Select("Name = '" & ValName.Replace("'", "''") & "'")
            If Values.Count() > 0 Then
                Ty = Values(0)("Type").ToString()

                Strings = Nothing
                If Ty.StartsWith("Select") Then
                    If Ty.EndsWith(")") Then
                        Ty = Ty.Substring(0, Ty.Length() - 1)
                    End If
                    ' Same Select(...) parsing as GetValueString, so Strings lines up with the
                    ' indexes that function displays.
                    Strings = Ty.Substring(7).Split(",")
                    Ty = "Select"
                End If

                If Values.Count() >= 1 Then

                    Select Case Ty.ToLower()
                        Case "temp"
                            Try
                                ' Val reads the leading number and ignores a trailing unit letter.
                                ' Example: "77F" gives 77, converted to (77 - 32) * 5 / 9 = 25,
                                ' then times 256 stores 6400. With no letter, the current display
                                ' units decide whether to convert.
                                T = Val(NewVal)
                                If (NewVal.ToUpper().EndsWith("F")) Then
                                    T = ((T - 32) * 5) / 9
                                ElseIf (NewVal.ToUpper().EndsWith("C")) Then
                                Else
                                    If (CurrentUnits() = 1) Then
                                        T = ((T - 32) * 5) / 9
                                    End If
                                End If
                                ' Scaling to 1/256 degree is the inverse of the division in
                                ' GetValueString, so a value typed in C and read back round-trips.
                                T *= 256
                                SetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), T)
                            Catch Es
                            End Try

                        Case "tempdiff"
                            Try
                                cout = Val(NewVal)
                                If (NewVal.ToUpper().EndsWith("F")) Then
                                    ' A Fahrenheit difference scales by 5/9 with no 32 offset,
                                    ' matching the display path.
                                    cout = (cout * 5) / 9
                                ElseIf (NewVal.ToUpper().EndsWith("C")) Then
                                Else
                                    If (CurrentUnits() = 1) Then
                                        cout = (cout * 5) / 9
                                    End If
                                End If
                                cout *= 256
                                SetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), cout)
                            Catch Es
                            End Try

                        Case "setpoint"
                            ' Mode and Method are read from LocalData, so a mode change made
                            ' earlier in the same edit session already governs how this text is
                            ' parsed.
                            Mode = GetLocalValueByName(ValName.Substring(0, 1) & "Mode")
                            Method = GetLocalValueByName(ValName.Substring(0, 1) & "Method")
                            Try
                                If (Mode = 0) Then
                                    ' Method 0 treats input as a switch: OFF, ON, or any number
                                    ' where nonzero means on. Other methods take a percent, with
                                    ' ON meaning 100.
                                    If (Method = 0) Then
                                        ' OFF/ON
                                        If NewVal.ToUpper() = "OFF" Then
                                            CVal = 0
                                        ElseIf NewVal.ToUpper() = "ON" Then
                                            CVal = 1
                                        ElseIf (Val(NewVal) = 0) Then
                                            CVal = 0
                                        Else
                                            CVal = 1
                                        End If
                                    Else
                                        If (NewVal.ToUpper() = "ON") Then
                                            CVal = 100
                                        ElseIf (NewVal.ToUpper() = "OFF") Then
                                            CVal = 0
                                        Else
                                            CVal = Val(NewVal)
                                        End If
                                    End If
                                    ' Clamping to 0 to 100 keeps the level in range before it is
                                    ' scaled by 256. Example: "150" becomes 100, stored as 25600,
                                    ' and "50" is stored as 12800.
                                    If CVal < 0 Then
                                        CVal = 0
                                    ElseIf CVal > 100 Then
                                        CVal = 100
                                    End If
                                    SetValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), CVal * 256)
                                Else
                                    ' A nonzero Mode stores a signed temperature, parsed with the
                                    ' same unit rules as the "temp" case.
                                    UVal = Val(NewVal)
                                    If (NewVal.ToUpper().EndsWith("F")) Then
                                        UVal = ((UVal - 32) * 5) / 9
                                    ElseIf (NewVal.ToUpper().EndsWith("C")) Then
                                    Else
                                        If (CurrentUnits() = 1) Then
                                            UVal = ((UVal - 32) * 5) / 9
                                        End If
                                    End If
                                    UVal *= 256
                                    SetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), UVal)
                                End If
                            Catch Es
                            End Try

                        Case "settime"
                            ' Four digits with no colon are taken as HHMM. Example: "0930" becomes
                            ' "09:30".
                            If NewVal.Contains(":") = 0 AndAlso NewVal.Length() = 4 Then
                                NewVal = NewVal.Substring(0, 2) & ":" & NewVal.Substring(2)
                            End If
                            If NewVal.Contains(":") Then
                                Try

                                    ' Hours come from the first two characters and minutes from
                                    ' whatever follows the colon. A Val result outside 0 to 255
                                    ' fails the Byte conversion and is reported by the Catch
                                    ' below.
                                    Hrs = Val(NewVal.Substring(0, 2))
                                    Min = Val(NewVal.Substring(NewVal.IndexOf(":") + 1))
                                    If ((Hrs < 0) OrElse (Hrs > 23)) Then
                                        MsgBox("Time - hours out of range")
                                    ElseIf ((Min < 0) OrElse (Min > 59)) Then
                                        MsgBox("Time - minutes out of range")
                                    Else
                                        ' Hours go to Offset + 1 and minutes to Offset, the same
                                        ' layout that GetValueString reads for "settime".
                                        SetValueByte(Values(0)("Area"), Values(0)("Offset") + 1, 255, Hrs)
                                        SetValueByte(Values(0)("Area"), Values(0)("Offset"), 255, Min)
                                    End If

                                Catch Es
                                    MsgBox("Error setting time - " & Es.Message())
                                End Try
                            Else
                                MsgBox("Bad format for time")
                            End If

                        Case "time"
                            If NewVal.Contains(":") = 0 AndAlso NewVal.Length() = 4 Then
                                NewVal = NewVal.Substring(0, 2) & ":" & NewVal.Substring(2)
                            End If
                            If NewVal.Contains(":") Then
                                Try

                                    ' Val stops at the colon, so the whole string yields just the
                                    ' hour digits.
                                    Hrs = Val(NewVal)
                                    Min = Val(NewVal.Substring(NewVal.IndexOf(":") + 1))
                                    If ((Hrs < 0) OrElse (Hrs > 23)) Then
                                        MsgBox("Time - hours out of range")
                                    ElseIf ((Min < 0) OrElse (Min > 59)) Then
                                        MsgBox("Time - minutes out of range")
                                    Else
                                        ' Only LocalData's clock fields change, and only after
                                        ' both range checks pass.
                                        LocalData.Hours = Hrs
                                        LocalData.Minutes = Min
                                    End If

                                Catch Es
                                    MsgBox("Error setting time - " & Es.Message())
                                End Try
                            Else
                                MsgBox("Bad format for time")
                            End If

                        Case "string"
                            ' Max from the row caps the length, and SetValueStr adds the zero
                            ' terminator.
                            SetValueStr(Values(0)("Area"), Values(0)("Offset"), Values(0)("Max"), NewVal)

                        Case "unsigned"
                            ' Val's result is converted to the UInt32 parameter, so a negative or
                            ' fractional entry fails the conversion and is reported by the outer
                            ' Catch.
                            SetValueUnsigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), Val(NewVal))

                        Case "signed"
                            cout = Val(NewVal)
                            If Values(0)("Scale") <> 0 Then
                                ' Multiplying by a nonzero Scale undoes the division used for
                                ' display.
                                cout *= Values(0)("Scale")
                            End If
                            SetValueSigned(Values(0)("Area"), Values(0)("Offset"), Values(0)("Size"), Values(0)("Mask"), cout)

                        Case "select"
                            ' Choices are matched without regard to case. Each matching index is
                            ' written through the mask, so an unknown choice leaves the stored
                            ' byte unchanged.
                            For I = 0 To Strings.Count() - 1
                                If NewVal.ToUpper() = Strings(I).ToUpper() Then
                                    SetValueByte(Values(0)("Area"), Values(0)("Offset"), Values(0)("Mask"), I)
                                End If
                            Next

                        Case "output"
                            Select Case GetLocalValueByName(ValName.Substring(0, 1) & "Method")
                                Case 0
                                    If NewVal.ToUpper() = "ON" Then
                                        ' For method 0, ON stores 128, the lowest value
                                        ' GetValueString shows as ON.
                                        OutVal = 128
                                    ElseIf NewVal.ToUpper() = "OFF" Then
                                        OutVal = 0
                                    Else
                                        OutVal = Val(NewVal)
                                    End If
                                Case 1, 2
                                    ' A percent maps onto 0 to 255, and the Integer assignment
                                    ' rounds. Example: "50" gives 127.5, stored as 128.
                                    OutVal = Val(NewVal) * 255 / 100
                            End Select
                            ' Clamping keeps the value inside one byte before it is written
                            ' through the mask.
                            If OutVal < 0 Then
                                OutVal = 0
                            ElseIf OutVal > 255 Then
                                OutVal = 255
                            End If
                            SetValueByte(Values(0)("Area"), Values(0)("Offset"), Values(0)("Mask"), OutVal)
                        Case Else
                            MsgBox("SetValueString - Type ? - " + Ty)
                    End Select

                End If
            End If

        Catch Es
            ' Any exception not caught by an inner handler is shown with its message instead of
            ' reaching the caller.
            MsgBox("SetValueString - " & Es.Message())
        End Try

    End Sub

End Module
