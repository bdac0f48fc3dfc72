Module modIF_URG

#Region " Dynamic Public Shared Variables "

    ''' <summary>
    ''' WithEvents lets subURGDataReceived handle DataReceived. SerialPort raises that event on a
    ''' secondary thread, while ftnUrgXmit reads and clears the same buffer on the caller's thread.
    ''' The append and the clear are both done under objUrgDataLock.
    ''' </summary>
    Friend WithEvents comURG As New System.IO.Ports.SerialPort ' declare System.IO.Ports.SerialPort - a serial communciation class that will include functions USB, bluetooth, or RS-232 to the URG Laser Scanner
    ''' <summary>
    ''' This starts as Nothing. ftnUrgXmit sets it to "" before each write, so StartsWith never sees
    ''' Nothing there.
    ''' </summary>
    Private strUrgDataReceived As String                ' used to collect data returned from URG
    Private ReadOnly objUrgDataLock As New Object       ' guards the append and clear of strUrgDataReceived

#End Region

#Region " Setup URG Functions "

    ' 3 Function/Subs in this section
    '         ftnURGInitializeTop:  This function will try to connect the URG if not already connected.  
    '                               It will close the connection, check for all COM ports available, and try to connect to the URG on every port that is not already open
    '                               ftnURGInitializeTop should be called when the program starts or returns from standby.
    '                               This routine will not attempt to connect if not called.  It also requires boolKinectConnected = False
    '         subURG_Variables:     This sub is called by ftnURGInitializeTop to set variables based on the URG configuration.
    '         ftnURG_Connect:       This routine will verify the connection to the URG and will try to reconnect if the connection has been lost.
    '                               This routine will also do some continual confirmations of the setup of the URG.
    '                               This routine can be called as often as needed to confirm the URG is still connected and working properly.
    Private boolURGInitializeTopBusy As Boolean = False

    ''' <summary>
    ''' Returns True only when the URG ends up connected. It returns False at once while a previous
    ''' call is still busy, during shutdown, or when boolVectorSelected is True.
    ''' </summary>
    Public Function ftnURGInitializeTop() As Boolean
        ' this Function simply set up the URG once and leaves
        ' boolURGConnected should be declared and only accessed by this function and ftnURG_Connect() in the modIF_URG Module
        ' boolURGConnected should not be used here to control execution - only at the end, when ftnURG_Connect() has determined the boolURGConnected status
        Try
            ftnURGInitializeTop = False                         ' set return unsuccessfully by default 
            If boolKinectConnected = False And boolURGConnected = False Then subSetBeamsToMax()
            ' The busy flag stops re-entry through the DoEvents call below, which can run UI
            ' events on this same thread.
            If boolURGInitializeTopBusy = False And boolShutDown = False And boolVectorSelected = False Then
                boolURGInitializeTopBusy = True
                If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnURGInitializeTop: START ")

                ' If this verification fails, boolURGConnected becomes False and the port scan
                ' below runs.
                If boolURGConnected = True Then ftnURG_Connect()   ' test if already connected

                If boolURGConnected = False Then    ' If still not connected then try every COM port - try twice usually works on first time.
                    ' This name is left in place if no port qualifies, so a stale real port name
                    ' is not kept.
                    comURG.PortName = "COM999"                 ' set URG on bogus com port just in case
                    boolUrgLaserOn = False
                    For ictr = 1 To 2
                        Windows.Forms.Application.DoEvents()
                        ftnUrgClose()
                        For Each strCOMPortName In My.Computer.Ports.SerialPortNames
                            ' Ports are skipped if they are the bot's port while the ER1 is
                            ' selected and connected, or the arm's port while the arm is enabled.
                            ' A port must have "COM" or "USB" in its name. After a connection
                            ' succeeds, the remaining ports are passed over.
                            If boolURGConnected = False And boolShutDown = False And ((boolBotConnected = True And boolER1Selected = True And strCOMPortName = comBot.PortName) = False) And (strCOMPortName = "COM" & frmArm.intArmComPort.ToString And frmArm.boolEnableArm = True) = False And comURG.IsOpen = False _
                            And (InStr(strCOMPortName, "COM") <> 0 Or InStr(strCOMPortName, "USB") <> 0) Then
                                comURG.PortName = strCOMPortName          ' try each avaliable COM port
                                boolURGConnected = ftnURG_Connect()
                            End If
                        Next
                    Next
                ElseIf boolShutDown = True Then
                    ftnUrgClose()
                Else  ' was connected (probably from standby) just verify settings are still OK
                    ' ftnUrgXmit returns "ERROR" on a timeout, a short reply or an
                    ' exception, and "ERROR" or "" count as not connected here.
                    comURG.BaudRate = 115200
                    Dim strBMReply As String = ftnUrgXmit("BM", 8, 1000)
                    boolURGConnected = strBMReply <> "" And strBMReply <> "ERROR"
                    classGetScanVectors.timeVectorsProcessed = Now
                End If
                ' The laser flag follows the connection result on every path through this block.
                boolUrgLaserOn = boolURGConnected
                subURG_Variables()  ' setup all variables related to the URG 
                ftnURGInitializeTop = boolURGConnected        ' set return status 
                If boolDebugURG = True And boolURGConnected = False Then frmDebug.subWriteLogs(" ftnURGInitializeTop:  not connected.   ")
                boolURGInitializeTopBusy = False
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnURGInitializeTop :  " & exError.ToString)
            ftnURGInitializeTop = False
            boolURGInitializeTopBusy = False
            ftnUrgClose() ' close URG file
        End Try
    End Function

    ''' <summary>
    ''' Sets the scan geometry only when connected. When not connected, it closes the port and
    ''' clears its name.
    ''' </summary>
    Public Sub subURG_Variables()
        ' This sub is Called by ftnURGInitializeTop to setup variables related to the URG
        Try
            If boolURGConnected = True Then
                If boolDebugURG Then frmDebug.subWriteLogs(" subURG_Variables: Connected " & comURG.PortName)
                strStatusDriving = "URG Connected."
                sngScanFOV = 225.22                                                      ' scanning FOV in degrees
                intScanVectorsMaxRange_i = 220
                intScanVectorsMinRange_i = 0
                intNumberOfBeams = 64                                                          ' Number of Beams covering the width of the robot along scanning FOV - set to 63 to give a 0 beam
                subRecalculateVariables()
            Else ' not connected.  This sub should be called only called when ftnURGInitializeTop returns and boolURGConnected = True - just a precaution in case is it connected somewhere else.
                If comURG IsNot Nothing Then
                    If comURG.IsOpen Then comURG.Close()                                   ' close the com port
                    ' A name without "COM" or "USB" fails the name test in ftnURG_Connect, so that
                    ' function won't open a port until a real name is set.
                    comURG.PortName = "999"
                End If
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subURG_Variables :  " & exError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the module flag boolURGConnected. It never returns True while boolHeroSelected or
    ''' boolShutDown is True.
    ''' </summary>
    Public Function ftnURG_Connect() As Boolean
        ' This function is called by ftnURGInitializeTop, and by several other functions.  
        ' This function verifies the URG is connected and that no hardware errors exist (other than the URG temperature being too high.  
        ' Low/High Temperature protection is built into the URG and will automatically shutdown if the URG circuit set can't control it's temperature.
        ' Do not use this routine to verify temperature or other infomation.  This routine is called to quickly ensure the URG is Ready to use.  
        Try
            ftnURG_Connect = False
            If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Connect :  START " & comURG.PortName)
            If comURG IsNot Nothing And boolHeroSelected = False And boolShutDown = False And (InStr(comURG.PortName, "COM") <> 0 Or InStr(comURG.PortName, "USB") <> 0) Then
                If comURG.IsOpen = False Then comURG.Open()                                   ' open the com port
                If comURG.IsOpen = True Then    ' the com port is open so try sending and receiving data and verify the resonses
                    ' The full setup runs only when not connected, when the laser is off, or when
                    ' beams are at max. Otherwise an open port is taken as connected without any
                    ' traffic.
                    If boolURGConnected = False Or boolUrgLaserOn = False Or boolBeamsSetToMax = True Then
                        Dim boolReturn As Boolean = False
                        boolUrgLaserOn = False
                        boolBeamsSetToMax = False
                        Dim intctr As Integer = 0
                        ' Each step gets up to 4 tries, and each try costs at most about 500 ms
                        ' timeout plus 50 ms wait. That is about 2.2 s per step and 6.6 s for all
                        ' three, plus the 250 ms settle and 5 s after a failure.
                        While boolReturn = False And intctr <= 3                                   ' 4 attempts
                            intctr += 1
                            ' Only "ERROR" counts as failure, which ftnUrgXmit also returns after
                            ' an exception.
                            boolReturn = ftnUrgXmit("SCIP2.0", 13, 500) <> "ERROR" ' set up SCIP 2.0 protocol but permit Echoback to be off or on
                            subWait_ms(50)                                          ' Wait 50ms
                        End While

                        ' The steps are chained, so RS is sent only after SCIP2.0 is accepted and
                        ' BM only after RS is accepted.
                        If boolReturn = True Then  ' only reset programs if communications were set up OK
                            boolReturn = False
                            intctr = 0
                            While boolReturn = False And intctr <= 3                                    ' 4 attempts
                                intctr += 1
                                boolReturn = ftnUrgXmit("RS", 8, 500) <> "ERROR"   ' reset URG to power on defaults
                                subWait_ms(50)                                              ' Wait 50ms
                            End While
                        End If

                        If boolReturn = True Then  ' only turn on laser if reset worked
                            boolReturn = False
                            intctr = 0
                            While boolReturn = False And intctr <= 3                                    ' 4 attempts
                                intctr += 1
                                boolReturn = ftnUrgXmit("BM", 8, 500) <> "ERROR"   ' Turn on URG laser
                                subWait_ms(50)                                              ' Wait 50ms
                            End While
                        End If
                        If boolDebugURG Then
                            If boolReturn = True Then
                                frmDebug.subWriteLogs(" ftnURGInitializeTop:  Protocol, reset, Laser on complete.   ")
                            Else
                                frmDebug.subWriteLogs(" ftnURGInitializeTop:  Protocol, reset, Laser on failed.   ")
                            End If
                        End If

                        subWait_ms(250)                                              ' Wait 250ms for things to settle.
                        boolURGConnected = boolReturn
                        boolUrgLaserOn = boolURGConnected
                        ' This blocks the caller for 5 s, and during the port scan every port that
                        ' fails setup costs this wait.
                        If boolReturn = False And comURG.IsOpen = True Then comURG.Close() : subWait_ms(5000)   ' Close URG and wait 5 sec.  If URG crashes it can reboot and business as usual in about 5 seconds - maybe faster as it sounds louder.
                    Else
                        If boolDebugURG Then frmDebug.subWriteLogs(" ftnURG_Connect:  already connected and laser on.   ")
                    End If
                Else ' cannot open the COM port.  return false.
                    boolURGConnected = False                                                        ' return unsuccessful
                    If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Connect :  comURG Is not open ")
                End If
            ElseIf boolShutDown = True Then
                ftnUrgClose()   ' close the URG because we are shutting down
            ElseIf comURG Is Nothing Then  ' cannot open the COM port - comURG not initialized.  return false.
                boolURGConnected = False                                                        ' return unsuccessful
                If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Connect :  comURG Is Nothing ")
            Else ' this should not occur - catch all else that should not occur.
                If boolDebugURG Then frmDebug.subWriteLogs("ftnURG_Connect :  how did we get here? ")
                boolURGConnected = False
            End If
            If boolDebugURG And boolURGConnected = False Then frmDebug.subWriteLogs(" ftnURG_Connect:  WARNING - URG not connected.   ")
            ' In the already-connected branch this returns the earlier True without testing the
            ' device.
            ftnURG_Connect = boolURGConnected                                                              ' leaving function so return connection status
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnURG_Connect :  " & exError.ToString)
            ' The function result stays False from the start of the function, and ftnUrgClose also
            ' clears boolURGConnected.
            ftnUrgClose()                                                              ' close URG com port
        End Try        ' try..catch..end try 
    End Function       ' ftnURG_Connect()

#End Region

#Region " Communicate with the URG over the serial com port "

    ''' <summary>
    ''' This busy flag is shared by all callers of ftnUrgXmit. It is a plain Boolean, not a lock.
    ''' </summary>
    Dim boolftnUrgXmitBusy As Boolean = False
    ' modRobot and modLaser_URG contain Communication Interface routines used to between the PC and 
    ' Peripheral modules including the Hokuyo URG Laser device, Cameras, Sound I/O, Servos, and Microphones
    ' Use RS-232 connection to control the URG laser scanner 
    ' This module also contains routines used to connect, and send/transmit to the laser scanner.
    ' The functions in this module are based on the Hokuyo reference manual URX-TY.PDF
    ' Ranges are referenced back to the center of the URG

    Private Sub subURGDataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles comURG.DataReceived
        ' process data as soon as .DataReceived event is flagged
        ' collect all the characters added to the buffer between subURGDataReceived events
        Try
            ' Text is only appended here. Bytes from an earlier reply that arrive after ftnUrgXmit
            ' clears the buffer end up at its start, so the StartsWith test fails and that call
            ' times out.
            SyncLock objUrgDataLock
                strUrgDataReceived &= comURG.ReadExisting()    ' Read the data that has been received so far.
            End SyncLock
            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subURGDataReceived:  strUrgDataReceived =  " & strUrgDataReceived)
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subURGDataReceived :  " & exError.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw reply, which begins with the command echo. It returns "ERROR" on a timeout,
    ''' a short reply, a closed port, shutdown or an exception. strCommand is passed ByRef
    ''' but never changed.
    ''' </summary>
    Public Function ftnUrgXmit(ByRef strCommand As String, intLength As Integer, intTimeOut_ms As Integer) As String
        ' This subroutine transmits character strings to the URG and waits for a reply from the URG and returns the reply as a string.
        ' Commands and replies from the URG are terminated by carriage returns.  Thus these carriage returns are included in the command that is wired to the serial port.
        ' ftnUrgXmit should be called by all routines that need to communicate with the URG.
        ' The function will return an error ("ERROR") if the communication could not be completed in intTimeOut_ms.
        Try
            ftnUrgXmit = ""
            If comURG.IsOpen = True And boolShutDown = False Then
                If boolDebugURG Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit:  " & strCommand)
                End If
                ' This waits at most 150 ms for another caller, then goes ahead anyway and takes
                ' the flag.
                Dim timeTimeOut As DateTime = Now.AddMilliseconds(150)
                While Now < timeTimeOut And boolftnUrgXmitBusy = True And boolShutDown = False
                    subWait_ms(10)                                                    ' Wait 10ms
                End While
                If Now >= timeTimeOut Then
                    frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit:  boolftnUrgXmitBusy timeOut")
                End If

                boolftnUrgXmitBusy = True                                        ' prevent two or more processes from interleaving communications with the bot
                ftnUrgXmit = ""                                                 ' clear return string
                SyncLock objUrgDataLock
                    strUrgDataReceived = ""
                End SyncLock
                comURG.Write(strCommand & vbCrLf)    ' Send the command to the bot.
                timeTimeOut = Now.AddMilliseconds(intTimeOut_ms)                                ' wait for reply if timeout occurs
                ' Success needs a reply that starts with the command and is at least intLength
                ' characters long. For example, "BM" with intLength 8 needs "BM" plus at least 6
                ' more characters within intTimeOut_ms. The buffer is polled every 10 ms.
                While Not ((strUrgDataReceived.StartsWith(strCommand) And strUrgDataReceived.Length >= intLength) Or boolShutDown = True Or Now > timeTimeOut Or boolShutDown = True)
                    Threading.Thread.Sleep(10)
                End While
                If Now > timeTimeOut Or strUrgDataReceived.Length < intLength Then   ' time out on no reply or error reply received - early termination will occur with length is reached
                    ' if there was a bad reply then the bot received a reply but with an error.
                    If Now > timeTimeOut And boolDocked = False Then
                        frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - timeOut  /  boolURGConnected = " & boolURGConnected)
                    End If
                    If boolDebugURG Then
                        If strUrgDataReceived.Length < intLength Then frmDebug.subWriteLogs(" ftnUrgXmit: ERROR -  strUrgDataReceived.Length = " & strUrgDataReceived.Length)
                        frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - strCommand  = " & strCommand)
                        frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - strUrgDataReceived  = " & strUrgDataReceived)
                        frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - intLength  = " & intLength)
                        frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - boolUrgLaserOn  = " & boolUrgLaserOn)
                    End If
                    ftnUrgXmit = "ERROR"                                        ' return ERROR status
                Else                                                    ' no time out and no bad reply 
                    ftnUrgXmit = strUrgDataReceived                                           ' return Actual Response
                End If
            Else
                If boolDebugURG Then frmDebug.subWriteLogs(" ftnUrgXmit: ERROR - comURG.IsOpen  = " & comURG.IsOpen.ToString)
                ' ftnUrgClose calls subUrgLaserOff, which writes to the port directly, so this
                ' does not call back into ftnUrgXmit.
                ftnUrgClose()
                ftnUrgXmit = "ERROR"
            End If
            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " ftnUrgXmit: END  ")
            ' The flag is cleared on every path, including the Catch block, so a failure does not
            ' lock out later callers.
            boolftnUrgXmitBusy = False
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnUrgXmit :  " & exError.ToString)
            boolftnUrgXmitBusy = False
            ftnUrgXmit = "ERROR"
        End Try        ' try..catch..end try 
    End Function

#End Region

#Region " URG Laser Functions "

    Public Sub subUrgLaserOff()
        ' this subroutine will turn the URG Laser off conserving power.
        ' It does not Execute an ftnUrgClose().  
        ' ftnUrgClose or subUrgLaserOff will be executed at shutdown.
        ' subUrgLaserOff should be called when returning to standby to turn URG laser off, but not close the URG
        Try
            If boolDebugURG Then frmDebug.subWriteLogs(ftnElapsedTimeS() & " subUrgLaserOff:  Start")
            ' During shutdown this does nothing, so a port closed at shutdown gets no QT from
            ' here.
            If comURG IsNot Nothing And boolShutDown = False Then
                If boolURGConnected = True And comURG.IsOpen = True Then
                    ' This is sent without the busy flag and without waiting for a reply. Any
                    ' reply sits in strUrgDataReceived until the next ftnUrgXmit clears it.
                    comURG.Write("QT" & vbLf)                                               ' turn off URG laser
                    boolUrgLaserOn = False
                Else
                    boolURGConnected = False                                          ' return unsuccessful
                    boolUrgLaserOn = False
                End If
            End If
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subUrgLaserOff " & exError.ToString)
        End Try         ' try..catch..end try 
    End Sub
#End Region

#Region " Close URG at End of Program "
    ''' <summary>
    ''' Returns True only when an open port was closed. It returns False when the port was already
    ''' closed, was Nothing, or closing threw.
    ''' </summary>
    Public Function ftnUrgClose() As Boolean
        ' close the URG.  This function should be called when DataGrBat stops running
        Try
            ftnUrgClose = False
            If boolDebugURG Then frmDebug.subWriteLogs(" ftnUrgClose : START ")
            If comURG IsNot Nothing Then
                If comURG.IsOpen Then
                    subUrgLaserOff()         ' turn off URG laser before closing serial port
                    boolURGConnected = False
                    comURG.Close()           ' close the com port
                    Return True
                End If
            End If
            boolURGConnected = False
        Catch exError As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnUrgClose :  " & exError.ToString)
            Return False
        End Try         ' try..catch..end try 
    End Function        ' ftnUrgClose() As Boolean
#End Region

End Module
