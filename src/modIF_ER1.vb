Imports System.IO.Ports
Imports System.Threading

Module modIF_ER1
    Friend WithEvents comBot As New SerialPort
    Private queueMessageThread As New Queue

    Private Function ftnQueueHead() As Object
        SyncLock queueMessageThread
            If queueMessageThread.Count = 0 Then Return Nothing
            Return queueMessageThread.Peek
        End SyncLock
    End Function

    Private Sub subQueueRemove(ByVal objName As Object)
        'Removes the first entry of this thread from the queue, keeping the order of the others.
        SyncLock queueMessageThread
            Dim arrItems As Object() = queueMessageThread.ToArray()
            Dim boolRemoved As Boolean = False
            queueMessageThread.Clear()
            For Each objItem As Object In arrItems
                If Not boolRemoved AndAlso objItem Is objName Then
                    boolRemoved = True
                Else
                    queueMessageThread.Enqueue(objItem)
                End If
            Next
        End SyncLock
    End Sub

    Public Function ftnER1_ComsConfig() As Boolean
        'This function scans the comPorts to detect if the bot is attached.
        Try
            ' When already connected, no scan is done and the current flag is returned.
            If Not boolShutDown And Not boolBotConnected Then
                strStatusDriving = "Detecting ER1."

                If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnER1_ComsConfig " & " " & "detecting")
                'Delay slightly to allow previous connections. Test twice to prevent intermittent due to RCM boards causing a periodic 221 error.
                For int As Integer = 1 To 2

                    ' This keeps the form responsive during the scan, so it is meant to run on the
                    ' UI thread.
                    Application.DoEvents()
                    If Not boolBotConnected And Not boolShutDown Then
                        ' send an arbitrary register query for Register 18=Serial Number. 
                        ' We scan the available COM ports. If valid data is detected we adopt that port.
                        For Each STR_PortNumber As String In My.Computer.Ports.SerialPortNames
                            Dim strURGComPort As String = ""
                            If comURG IsNot Nothing Then strURGComPort = comURG.PortName

                            ' Ports held by the URG device, or by the arm when the arm is enabled,
                            ' are never probed.
                            If Not boolBotConnected And STR_PortNumber <> strURGComPort And Not (STR_PortNumber = "COM" & frmArm.intArmComPort.ToString And frmArm.boolEnableArm) Then
                                ' SerialPort throws if PortName is changed while the port is open,
                                ' so it is closed first.
                                If comBot IsNot Nothing Then ftnER1_Close()

                                With comBot
                                    .PortName = STR_PortNumber
                                    .BaudRate = 250000
                                    .DataBits = 8
                                    .Parity = Parity.None
                                    .StopBits = StopBits.One
                                    .Handshake = Handshake.None
                                    ' A write that blocks longer than 64 ms throws a
                                    ' TimeoutException. It is caught below and closes the port.
                                    .WriteTimeout = 64
                                    .ReadTimeout = 64
                                End With

                                ftnER1_SerialOpen()

                                boolBotConnected = ftnER1_CheckConnection()
                                If Not boolBotConnected And Not comBot Is Nothing Then
                                    ftnER1_Close()
                                    comBot.PortName = "999"
                                End If

                            End If
                        Next
                    End If
                Next
                If boolBotConnected Then
                    frmDebug.subWriteLogs(" ftnER1_ComsConfig:" & " " & "Connected" & " " & comBot.PortName)
                    strStatusDriving = "ER1 Connected."
                Else
                    strStatusDriving = "ER1 not Connected."
                End If
            Else
                If boolShutDown Then ftnER1_Close()
            End If

            If boolDebugER1IF Then frmDebug.subWriteLogs(" #####################   ftnER1_ComsConfig: boolBotConnected = " & boolBotConnected)

            ftnER1_ComsConfig = boolBotConnected 'Return boolean result.

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnER1_ComsConfig :  " & exError.ToString)
            strStatusDriving = "ERROR: ER1 not detected."
            ftnER1_ComsConfig = False
            ftnER1_Close()
        End Try
    End Function

    Public Function ftnER1_SerialOpen() As Boolean
        'This function opens the serial port and disables DTR.
        Try
            ftnER1_SerialOpen = False
            If Not comBot Is Nothing And Not boolShutDown Then
                If Not boolBotConnected Then
                    If Not comBot.IsOpen Then
                        comBot.Open()
                    End If
                End If
            Else
                If boolShutDown Then ftnER1_Close()
            End If

            ' This is also True when the port was already open, or was left open because the bot
            ' was already connected.
            ftnER1_SerialOpen = comBot.IsOpen

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnER1_SerialOpen :  " & exError.ToString)
            ftnER1_SerialOpen = False
            ftnER1_Close()
        End Try
    End Function

    Public Function ftnER1_CheckConnection() As Boolean
        'This order checks the connection by sending a NOP and scanning for a response
        'This function is different from ftnSendER1_Command because we detects the device, so we do not know if a device exists on the COM port to attach to
        Try
            If Not comBot Is Nothing And Not boolShutDown Then
                If comBot.IsOpen Then
                    If boolDebugER1IF Then frmDebug.subWriteLogs(" ##################### ftnER1_CheckConnection:" & " " & "Confirm connection to RCM ")

                    ' This is set before sending, because the send and receive functions skip all
                    ' work while the flag is False.
                    boolBotConnected = True
                    comBot.DiscardInBuffer()

                    'Pulse the TTL to start the ER1 controller
                    Dim intBytesToSend As Integer = 4
                    Dim byteAddress As Byte = &H1
                    Dim byteOpCode As Byte = &HF8
                    Dim byte3, byte4, byte5, byte6, byte7, byte8 As Byte
                    byte3 = 0
                    byte4 = 0 : byte5 = 0 : byte6 = 0 : byte7 = 0 : byte8 = 0
                    Dim intBytesToReceive As Integer = 4

                    ' The port is adopted only if the controller answers with exactly &H12345678.
                    ' Any other value, including 0 on a timeout, rejects it.
                    boolBotConnected = (ftnSendER1_CommandTop(intBytesToSend, byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive) = &H12345678)

                    If boolBotConnected Then
                        'This combo command also clears errors 
                        intBytesToReceive = 4
                        byte8 = 0
                        byte7 = &HF8
                        byte6 = 0 : byte5 = 0 : byte4 = 0 : byte3 = 0 : byteOpCode = 0
                        byteAddress = 0
                        intBytesToSend = 4

                        ' The arguments are passed in reverse order. Because of that, this sends
                        ' address 0 with opcode &HF8, writes 4 bytes and expects 4 data bytes
                        ' back.
                        boolBotConnected = (ftnSendER1_CommandTop(intBytesToReceive, byte8, byte7, byte6, byte5, byte4, byte3, byteOpCode, byteAddress, intBytesToSend) = &H12345678)

                    End If
                End If
            Else
                If boolShutDown Then ftnER1_Close()

            End If

            ftnER1_CheckConnection = boolBotConnected

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnER1_CheckConnection :  " & exError.ToString)
            ftnER1_CheckConnection = False
            ftnER1_Close()

        End Try
    End Function

    Public Function ftnER1_Close() As Boolean
        Try
            If Not comBot Is Nothing Then
                If comBot.IsOpen Then comBot.Close()
            End If

            ' Closing clears the connected flag only when boolER1Selected was set, but
            ' boolER1Selected is always reset.
            If boolER1Selected Then boolBotConnected = False

            boolER1Selected = False
            Return True

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnER1_Close :  " & exError.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This returns 0 without touching the port when simulating, shutting down or not connected.
    ''' The ByRef arguments are passed straight through to ftnSendER1_Command.
    ''' </summary>
    Public Function ftnSendER1_CommandTop(ByRef intBytesToSend As Integer, ByRef byteAddress As Byte, ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte, ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        'This function sends commands to the ER1 robot.
        'Only one ftnSendER1_Command is permitted at a time, so a queue is set in place in order to allow the bot to execute the command in the order they are sent from the various parallel threads.
        Dim t1 As Date
        Dim intTryCount As Integer
        Try
            If Not comBot Is Nothing And Not boolShutDown And Not boolSimulatedMovement Then
                If boolBotConnected Then
                    SyncLock queueMessageThread
                        queueMessageThread.Enqueue(Thread.CurrentThread.Name) 'Adds name of this thread message to the queue
                    End SyncLock
                    ' After 2.5 s the command is sent anyway, even if another thread is still at
                    ' the head of the queue.
                    t1 = DateAndTime.Now().AddMilliseconds(2500)  'If the command is not executed within 2.5s, then something is wrong.
                    ' Threads are matched by the identity of their Name object, not by string
                    ' value. Unnamed threads, or threads sharing one name instance, are not told
                    ' apart.
                    While ftnQueueHead() IsNot Thread.CurrentThread.Name And DateAndTime.Now() < t1 And Not boolShutDown
                        Thread.Sleep(15)
                    End While
                    If DateAndTime.Now() > t1 And boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "  " & "#####################  " & " " & " ftnSendER1_CommandTop: ERROR   Thread Name timeOut")

                    For intTryCount = 0 To 1
                        ' This must be True before each attempt, because ftnSendER1_Command does
                        ' nothing when it is False and then sets it from the reply. This gives two
                        ' attempts at most.
                        boolBotConnected = True
                        If intTryCount > 0 And boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " #####################  " & " " & " ftnSendER1_CommandTop: Retry ftnSendER1_Command " & intTryCount)
                        ftnSendER1_CommandTop = ftnSendER1_Command(intBytesToSend, byteAddress, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8, intBytesToReceive)
                        If boolBotConnected Or boolShutDown Then Exit For
                    Next
                    subQueueRemove(Thread.CurrentThread.Name)

                Else
                    If boolShutDown Then
                        ftnER1_Close()
                        boolBotConnected = False
                    End If
                End If
            End If

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnSendER1_CommandTop :  " & exError.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Byte 1 of the frame is the two's complement of the low byte of address + opcode +
    ''' byte3..byte8, so all ten bytes sum to 0 mod 256. For example, address &amp;H1 and opcode
    ''' &amp;HF8 sum to &amp;HF9, so the checksum is &amp;H07 and 1 + 7 + &amp;HF8 = &amp;H100. Only
    ''' the first intBytesToSend bytes of the frame are written: address, checksum, 0, opcode, byte3
    ''' and so on.
    ''' </summary>
    Public Function ftnSendER1_Command(ByRef intBytesToSend As Integer, ByRef byteAddress As Integer, ByRef byteOpCode As Byte, ByRef byte3 As Byte, ByRef byte4 As Byte, ByRef byte5 As Byte, ByRef byte6 As Byte, ByRef byte7 As Byte, ByRef byte8 As Byte, ByRef intBytesToReceive As Integer) As UInt32
        'This function sends commands to the ER1 robot.
        'The robot responds with two bytes: The first byte is the status, the second byte is the checksum.
        'If there is a valued then it will be returned in the succeeding bytes.
        'The program returns a uint32 with the value returned from the robot.
        Dim byteValues As Byte()
        Dim boolReceiveOK As Boolean
        Try
            If Not comBot Is Nothing And Not boolShutDown Then
                If boolBotConnected Then
                    'Flush the incoming buffer, since we expect the robot to not initiate a response that was not requested.
                    comBot.DiscardInBuffer()

                    'Create Buffer
                    byteValues = New Byte() {byteAddress, Convert.ToByte((((Not byteAddress + byteOpCode + byte3 + byte4 + byte5 + byte6 + byte7 + byte8) And &HFF) + 1) And &HFF), &H0, byteOpCode, byte3, byte4, byte5, byte6, byte7, byte8}

                    'Send Buffer 
                    comBot.Write(byteValues, 0, intBytesToSend)

                    boolReceiveOK = False
                    ftnSendER1_Command = ftnGetResponse(intBytesToReceive, boolReceiveOK)
                    If Not boolReceiveOK Then
                        'Scan for response 
                        Thread.Sleep(30)
                        If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "#####################  " & " " & " ftnSendER1_Command: " & "Retry ftnGetResponse")
                        ftnSendER1_Command = ftnGetResponse(intBytesToReceive, boolReceiveOK)
                    End If
                    ' A missing or bad reply marks the bot disconnected. Every later command is
                    ' then skipped until ftnSendER1_CommandTop forces the flag back to True.
                    boolBotConnected = boolReceiveOK

                    If boolDebugER1IF And intBytesToReceive > 0 Then
                        frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & " ftnSendER1_CommandTop:  Received = " & Hex(ftnSendER1_Command))
                    End If
                End If
            End If

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnSendER1_Command :  " & exError.ToString)
            boolBotConnected = False
        End Try
    End Function
    ''' <summary>
    ''' Hex drops leading zeros, so 5 is shown as "5". If intBytesToSend exceeds the buffer length,
    ''' the exception is logged here.
    ''' </summary>
    Public Sub subSendDebug(ByRef byteBuffer() As Byte, ByRef intBytesToSend As Integer)
        'This subrutine displays the bytes that are sent.
        Dim strMessage As String
        Dim IntCount As Integer
        Try
            'Display data in case of an error
            strMessage = " }}}}}}}}}}====     Sent To ER1 Serial IF: "
            For IntCount = 0 To intBytesToSend - 1
                strMessage = strMessage & " " & Hex(byteBuffer(IntCount)).ToString
            Next
            frmDebug.subWriteLogs(strMessage)

        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in subSendDebug :  " & exError.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' This returns 0 and leaves boolReceived False on a timeout, a bad status or a short data
    ''' read. When no data bytes are requested, it returns the status/checksum pair itself.
    ''' </summary>
    Public Function ftnGetResponse(ByRef intBytesToReceive As Integer, ByRef boolReceived As Boolean) As UInt32
        'Check buffer for response and reads to the corresponding byte value
        'Changes:
        'Jan 17 2011: Initially the function would check for an incoming byte after a byte was previously sent.
        'Howver, the M5 publishes to the port and it might loop around at the same time the ER1 sends a response.
        'Since we then simply check if the byte sent was accepted, we do not need to compare the bytes being sent and received, whic provides a much more robust system.
        Dim byte1 As Byte
        Dim dateTimeOutPeriod As Date
        Dim exError As Exception
        Try
            boolReceived = False
            If Not comBot Is Nothing And Not boolShutDown Then
                If comBot.IsOpen And boolBotConnected Then
                    'Wait for status and checksum, which are 2 bytes
                    byte1 = 0
                    dateTimeOutPeriod = DateAndTime.Now.AddMilliseconds(500)
                    Do
                        If comBot.BytesToRead > 0 Then
                            ' The status byte lands in the high byte and the checksum in the low
                            ' byte, so the result is status * 256 + checksum.
                            ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
                            byte1 += 1
                        End If
                    Loop Until DateAndTime.Now > dateTimeOutPeriod Or byte1 = 2 Or boolShutDown

                    If DateAndTime.Now > dateTimeOutPeriod Then
                        If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "#####################  " & " " & " ftnGetResponse:" & " " & "ERROR:  status and checksum not received")
                        ftnGetResponse = 0

                    ElseIf ftnGetResponse > 511 Then
                        If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & "#####################" & " " & " ftnGetResponse: " & " COM ERROR: " & " " & "status / checksum = " & Hex(ftnGetResponse))
                        ftnGetResponse = 0

                    Else
                        'Get Data
                        If intBytesToReceive > 0 Then
                            'Get Bytes 
                            byte1 = 0
                            ftnGetResponse = 0
                            Do
                                If comBot.BytesToRead > 0 Then
                                    ' Data bytes arrive most significant first, so 12 34 56 78
                                    ' becomes &H12345678. At most 4 bytes fit; earlier bytes are
                                    ' shifted out of the UInt32.
                                    ftnGetResponse = (ftnGetResponse << 8) + comBot.ReadByte
                                    byte1 += 1
                                End If
                            Loop Until DateAndTime.Now > dateTimeOutPeriod Or intBytesToReceive = byte1 Or boolShutDown

                            If byte1 <> intBytesToReceive Then
                                If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "#####################  " & " " & " ftnGetResponse:" & " " & "ERROR: " & " only " & byte1 & " of " & intBytesToReceive & " Bytes received")
                                ftnGetResponse = 0
                            Else
                                boolReceived = True
                            End If
                        Else
                            'No byte are expected.
                            boolReceived = True
                        End If
                    End If
                    ' Extra bytes are dropped so that the next command starts from an empty
                    ' buffer.
                    comBot.DiscardInBuffer()
                Else
                    If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "#####################  " & " " & " ftnGetResponse:" & " " & "ERROR: " & " comBot is not open or not connected")
                    boolBotConnected = False
                End If
            Else
                If boolShutDown Then
                    ftnER1_Close()
                Else
                    If boolDebugER1IF Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "#####################  " & " " & " ftnGetResponse:" & " " & "ERROR: " & " comBot is nothing")
                    boolBotConnected = False
                End If
            End If

        Catch exError
            ftnGetResponse = 0
            boolReceived = False
            boolBotConnected = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " " & "EXCEPTION in ftnGetResponse :  " & exError.ToString)
        End Try
    End Function

End Module
