' STAND-IN for a Prime temperature controller, which these machines lack. It is not the device's
' firmware: it plays the device on the other side of a serial line (socat connects a
' pseudo-terminal to its standard input and output, see stubs/device.sh) so that Prime Setup's own
' code can run unchanged.
'
' Usage: PrimeDevice.exe STATEFILE
' The device's memory comes from the plain text state file, one "key = value" a line ("'" starts a
' comment): version (major and minor as two hex-digit bytes), name, options, time (spare, minutes,
' hours in BCD), date (day of week, week, day, month, year in BCD), settings (area 5), readings
' (area 6), loghdr (count, next record, period low, period high) and log (one line a record:
' time word low, high, then per channel temperature low, high and output). All but name are hex
' bytes.
'
' A frame is 42, then length, type, address low, address high, data and checksum; 42 and 27 are
' sent as 27, value + &H40, and all bytes after the 42 sum to 77 modulo 256. A frame with no data
' asks, and the answer, computed from the memory, carries the same type. Domains 3 to 7 are answered
' from the address asked for, in blocks that end at the next multiple of 16, so the last block of an
' area is shorter than 16.
' A frame with data is a write: it is stored in the memory, printed on standard error and not
' answered.
' Frames are read and handled while answers wait to go out: a writer thread sends them, and an
' answer that finds Backlog answers still waiting, because nobody reads the line, is dropped, as
' on a serial line without handshake. "ready" on standard error says the memory is loaded.
Module Device

    Dim Name As String = ""
    Dim Areas As New Dictionary(Of String, List(Of Byte))
    Dim Log As New List(Of Byte())
    Dim Output As IO.MemoryStream
    Dim Check As Integer
    Const Backlog As Integer = 8
    Dim Answers As New Collections.Concurrent.BlockingCollection(Of Byte())(Backlog)

    ' The memory's keys by domain: domains 5 and 6 are addressed, the others start at 0.
    Function AreaName(ByVal Domain As Integer) As String
        Select Case Domain
            Case 3 : Return "time"
            Case 4 : Return "date"
            Case 5 : Return "settings"
            Case 6 : Return "readings"
            Case 7 : Return "loghdr"
        End Select
        Return ""
    End Function

    Function HexBytes(ByVal Text As String) As List(Of Byte)
        Return Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(B) Convert.ToByte(B, 16)).ToList
    End Function

    Sub Load(ByVal FileName As String)
        For Each Line As String In IO.File.ReadAllLines(FileName)
            If Line.Contains("'") Then Line = Line.Substring(0, Line.IndexOf("'"))
            If Line.Contains("=") Then
                Dim Key As String = Line.Substring(0, Line.IndexOf("=")).Trim.ToLower
                Dim Value As String = Line.Substring(Line.IndexOf("=") + 1).Trim
                If Key = "name" Then
                    Name = Value
                ElseIf Key = "log" Then
                    Log.Add(HexBytes(Value).ToArray)
                Else
                    If Not Areas.ContainsKey(Key) Then Areas(Key) = New List(Of Byte)
                    Areas(Key).AddRange(HexBytes(Value))
                End If
            End If
        Next
    End Sub

    Sub Send(ByVal C As Integer)
        If C = 42 OrElse C = 27 Then
            Output.WriteByte(27)
            Output.WriteByte(C + &H40)
        Else
            Output.WriteByte(C)
        End If
        Check = (Check + C) And &HFF
    End Sub

    Sub Answer(ByVal Domain As Integer, ByVal Address As Integer, ByVal Data As IEnumerable(Of Byte))
        Output = New IO.MemoryStream
        Output.WriteByte(42)
        Check = 0
        Send(Data.Count)
        Send(Domain)
        Send(Address And &HFF)
        Send(Address >> 8)
        For Each B As Byte In Data
            Send(B)
        Next
        Send((77 - Check) And &HFF)
        Answers.TryAdd(Output.ToArray)
    End Sub

    Sub Request(ByVal Domain As Integer, ByVal Address As Integer)
        Select Case Domain
            Case 1
                Dim Data As New List(Of Byte)(Name.Select(Function(C) CByte(AscW(C))))
                Data.Add(0)
                Data.Add(Areas("options")(0))
                Answer(1, Areas("version")(0) * 256 + Areas("version")(1), Data)
            Case 3 To 7
                Dim Area As List(Of Byte) = Areas(AreaName(Domain))
                Dim Last As Integer = Math.Min(Area.Count, (Address \ 16 + 1) * 16)
                Answer(Domain, Address, Area.Skip(Address).Take(Math.Max(Last - Address, 0)))
            Case 8
                If Address < Log.Count Then
                    Answer(8, Address, Log(Address))
                Else
                    Answer(8, Address, New Byte() {})
                End If
        End Select
    End Sub

    Sub Write(ByVal Domain As Integer, ByVal Address As Integer, ByVal Data As Byte())
        Console.Error.WriteLine("write {0}/{1}: {2}", Domain, Address, String.Join(" ", Data.Select(Function(B) B.ToString("X2"))))
        If Domain = 1 AndAlso Address = 1 Then
            Name = New String(Data.TakeWhile(Function(B) B <> 0).Select(Function(B) ChrW(B)).ToArray)
        ElseIf Domain = 1 AndAlso Address = 2 Then
            Areas("options")(0) = Data(0)
        ElseIf AreaName(Domain) <> "" Then
            Dim Area As List(Of Byte) = Areas(AreaName(Domain))
            For I As Integer = 0 To Data.Length - 1
                If Address + I < Area.Count Then
                    Area(Address + I) = Data(I)
                Else
                    Area.Add(Data(I))
                End If
            Next
        End If
    End Sub

    Function Main(ByVal Args As String()) As Integer
        Load(Args(0))
        Dim Input As IO.Stream = Console.OpenStandardInput
        Dim Line As IO.Stream = Console.OpenStandardOutput
        Dim Writer As New Threading.Thread(
            Sub()
                For Each Reply As Byte() In Answers.GetConsumingEnumerable
                    Line.Write(Reply, 0, Reply.Length)
                    Line.Flush()
                Next
            End Sub)
        Writer.IsBackground = True
        Writer.Start()
        Console.Error.WriteLine("ready")
        Dim Frame As List(Of Byte) = Nothing
        Dim Escaped As Boolean = False
        Dim C As Integer = Input.ReadByte
        Do While C >= 0
            If C = 42 Then
                Frame = New List(Of Byte)
                Escaped = False
            ElseIf C = 27 Then
                Escaped = True
            ElseIf Frame IsNot Nothing Then
                Frame.Add(If(Escaped, C - &H40, C))
                Escaped = False
                ' Length, type, two address bytes, the data, then the checksum.
                If Frame.Count = Frame(0) + 5 Then
                    If (Frame.Sum(Function(B) CInt(B)) And &HFF) = 77 Then
                        Dim Address As Integer = Frame(2) + Frame(3) * 256
                        If Frame(0) = 0 Then
                            Request(Frame(1), Address)
                        Else
                            Write(Frame(1), Address, Frame.Skip(4).Take(Frame(0)).ToArray)
                        End If
                    End If
                    Frame = Nothing
                End If
            End If
            C = Input.ReadByte
        Loop
        Return 0
    End Function

End Module
