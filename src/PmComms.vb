' Frames, sends and receives records over one serial port held in a shared module field, and uses
' those records to probe ports for a device that answers. A caller opens the port with CommsInit,
' sends a request with CommsTxRecord and reads the reply with CommsRxRecord. Both directions
' escape the start byte 42 and the escape byte 27, and check a one-byte sum. UpdatePorts builds
' the port list that FindPrimes walks, opening each port in turn to ask for a version and a name.
Imports System.IO.Ports
Module PmComms
    ''' <summary>
    ''' Every routine here uses this field, and CommsClose sets it to Nothing once the port is shut.
    ''' </summary>
    Public WithEvents CommsPort As SerialPort

    Sub CommsPort_ErrorReceived(ByVal Sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles CommsPort.ErrorReceived
    End Sub
    ''' <summary>
    ''' An exception while checking the port counts as closed.
    ''' </summary>
    Public Function CommPortOpen() As Boolean
        Try
            If CommsPort IsNot Nothing AndAlso CommsPort.IsOpen Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public Sub CommsClose()
        If CommPortOpen() Then
            ' Any bytes that arrive over a full second are read and dropped before closing, so
            ' closing an open port always takes about one second.
            Dim Start As DateTime = Now
            While (Now - Start).TotalMilliseconds < 1000
                If CommsPort.BytesToRead > 0 Then
                    CommsPort.ReadByte()
                End If
            End While
        End If
        ' Each step is wrapped on its own, so a failure on a missing or closed port still lets the
        ' field be cleared.
        Try
            CommsPort.DiscardInBuffer()
            CommsPort.DiscardOutBuffer()
        Catch ex As Exception
        End Try
        Try
            CommsPort.Close()
        Catch ex As Exception
        End Try
        CommsPort = Nothing
    End Sub
    Public Sub CommsInit(ByVal CommPort As String)
        ' Asking for the port that is already open does nothing; asking for any other port closes
        ' the current one first.
        If CommsPort IsNot Nothing AndAlso CommsPort.IsOpen AndAlso CommsPort.PortName = CommPort Then
            Exit Sub
        End If
        CommsClose()
        Try
            ' The speed is fixed at 230400 baud with no flow control, and open failures are
            ' rethrown to the caller.
            CommsPort = New SerialPort(CommPort, 230400)
            CommsPort.Handshake = IO.Ports.Handshake.None
            CommsPort.Open()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function CommsRxReady() As Integer
        If CommPortOpen() Then
            Return CommsPort.BytesToRead
        End If
        Return 0
    End Function
    Public Function CommsRxByte() As Byte
        Dim Temp As Integer = 0
        If CommPortOpen() Then
            Try
                Dim Start As DateTime = Now
                ' This spins without sleeping until a byte arrives, and throws after one second.
                While CommsPort.BytesToRead = 0
                    If Now.Subtract(Start).TotalSeconds >= 1 Then
                        Throw New Exception("Rx Timeout")
                    End If
                End While
                Temp = CommsPort.ReadByte
            Catch ex As Exception
                Throw ex
            End Try
        Else
            ' With no port open nothing can come, so it throws at once.
            Throw New Exception("Port closed")
        End If
        Return Temp
    End Function
    Public Sub CommsTxByte(ByVal C As Byte)
        Dim Tmp As Byte() = {C}
        ' Waits until the previous write has left the output buffer.
        While CommsPort.BytesToWrite > 0
            System.Threading.Thread.Sleep(10)
        End While
        If CommPortOpen() Then
            Try
                CommsPort.Write(Tmp, 0, 1)
            Catch ex As Exception
            End Try
        End If
    End Sub
    Dim RxQuote As Boolean = False
    ''' <summary>
    ''' Holds the running checksum of the record being sent; CommsTxRecord seeds it and CommsTxChar
    ''' updates it.
    ''' </summary>
    Dim TxCheck As Integer
    Public Sub CommsTxChar(ByVal C As Byte)
        Dim Special As Boolean = False
        ' Bytes 42 and 27 go out as 27 followed by the byte plus 64, so 42 becomes 27, 106 and 27
        ' becomes 27, 91. A bare 42 therefore only ever marks the start of a record.
        Select Case C
            Case 42, 27
                Special = True
        End Select
        If Special Then
            CommsTxByte(27)
            CommsTxByte(C + &H40)
        Else
            CommsTxByte(C)
        End If
        ' Each logical byte is subtracted from the seed 77, so the final checksum byte brings the
        ' receiver's sum back to 77.
        TxCheck -= C
        TxCheck = TxCheck And &HFF
    End Sub
    Public Sub CommsTxRecord(ByVal RecType As Byte, ByVal Addr As UInt16, Optional ByVal Data As Byte() = Nothing)
        Try
            ' The start byte is sent raw and is left out of the checksum.
            CommsTxByte(42)
            ' For example, length 0, type 5 and address 0 give 77-0-5-0-0 = 72. The receiver then
            ' sums 0+5+0+0+72 = 77.
            TxCheck = 77
            If Data IsNot Nothing Then
                CommsTxChar(Data.Length)
            Else
                CommsTxChar(0)
            End If
            CommsTxChar(RecType)
            ' The address goes out low byte first.
            CommsTxChar(Addr And &HFF)
            CommsTxChar(Addr \ 256)
            If Data IsNot Nothing Then
                For x As Integer = 0 To Data.Length - 1
                    CommsTxChar(Data(x))
                Next
            End If
            CommsTxChar(TxCheck)
        Catch ex As Exception

        End Try
    End Sub
    Public Function CommsRxChar() As Byte
        Dim Tmp As Byte = CommsRxByte()
        ' The byte after an escape carries the real value plus 64, and this subtracts it again.
        If Tmp = &H1B Then
            Tmp = CommsRxByte()
            Tmp -= &H40
        End If
        Return Tmp
    End Function
    Public Function CommsRxRecord() As Byte()
        Dim C As Byte = 0
        Try
            ' Everything before the next start byte is discarded.
            While C <> 42
                C = CommsRxByte()
            End While
            C = CommsRxChar()
            ' The array holds the type, the address low and high bytes, the data and the checksum,
            ' which is length plus four entries.
            Dim R As Byte() = New Byte(C + 3) {}
            ' The checksum starts from the length byte and adds every later byte; a record is
            ' valid when the total is 77 modulo 256. Any timeout, closed port or mismatch returns
            ' an empty array.
            Dim Check As Integer = C
            For x As Integer = 0 To C + 3
                R(x) = CommsRxChar()
                Check += R(x)
                Check = Check And &HFF
            Next
            If Check = 77 Then
                Return R
            End If
        Catch ex As Exception
        End Try
        Return New Byte() {}
    End Function
    Public Function ReadVersion() As Single
        CommsTxRecord(DOMAIN_VERSION, 0)
        Dim R As Byte() = CommsRxRecord()
        If R.Length > 0 Then
            Dim S As String = ""
            Dim X As Integer = 3
            ' Data from index 3 up to the first zero byte is read as text.
            While R(X)
                S &= Chr(R(X))
                X += 1
            End While
            ' The address bytes are read as hex digits, so a high byte of 0x01 and a low byte of
            ' 0x25 give 1 + 25/100 = 1.25.
            ReadVersion = Val(Format(R(2), "X")) + Val(Format(R(1), "X")) / 100
            Exit Function
        End If
        Return 0
    End Function
    Public Function ReadName() As String
        ' Sends the same request as ReadVersion and returns only the text part of the reply.
        CommsTxRecord(DOMAIN_VERSION, 0)
        Dim R As Byte() = CommsRxRecord()
        If R.Length > 0 Then
            Dim S As String = ""
            Dim X As Integer = 3
            While R(X)
                S &= Chr(R(X))
                X += 1
            End While
            Return S
        End If
        Return ""
    End Function
    Sub UpdatePorts()
        If My.Settings.Ports Is Nothing OrElse My.Settings.Ports.Count = 0 Then
            PmGlobals.Ports = New System.Collections.Specialized.StringCollection
        Else
            PmGlobals.Ports = My.Settings.Ports
        End If
        If PmGlobals.Ports.Count = 0 Then
            PmGlobals.Ports.Add("Auto")
        End If
        ' An "Auto" entry rebuilds the list as "Auto" followed by the ports the system reports
        ' now, and the list is then saved back to the settings.
        If PmGlobals.Ports.Contains("Auto") Then
            PmGlobals.Ports.Clear()
            PmGlobals.Ports.Add("Auto")
            For Each Port As String In SerialPort.GetPortNames
                PmGlobals.Ports.Add(Port)
            Next

        End If
        My.Settings.Ports = PmGlobals.Ports
    End Sub
    Function FindPrimes() As System.Collections.ArrayList
        Dim Found As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim Version As Single
        ' A port that replies with a version above zero is added as "port,version,name", and any
        ' other port is closed. Because CommsInit closes the previous port, only the last port
        ' probed can stay open, and only if it answered.
        For Each Port As String In PmGlobals.Ports
            If Port <> "Auto" Then
                Try
                    CommsInit(Port)
                    Threading.Thread.Sleep(100)
                    Version = ReadVersion()
                    If Version > 0 Then
                        Found.Add(Port & "," & Format(Version, "00.00") & "," & ReadName)
                    Else
                        CommsClose()
                    End If
                Catch ex As Exception
                    CommsClose()
                End Try
            End If
        Next
        Return Found
    End Function

End Module
