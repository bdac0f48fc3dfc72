' Drives a serial link to a Hero robot board: a single module-level port is opened and checked by
' ftnHeroComsConfig, and exchanges go through ftnHero_Communicate, which sends a command, waits
' for an expected prompt and returns the cleaned reply. A shared Boolean flag serialises
' exchanges, so other callers poll until it clears. Configuration talks to the board through
' ftnHero_Communicate, and ftnHero_Communicate reopens a closed port through configuration.
' Because the port is already open before that inner call, the two do not loop.
Option Explicit On

Imports System.IO.Ports
Imports System.Threading

Module modIF_Hero

    ''' <summary>
    ''' This one port is shared by every routine here and is closed and reconfigured in place rather
    ''' than replaced.
    ''' </summary>
    Private comBot As New System.IO.Ports.SerialPort
    Private boolMoveInProgress As Boolean = False
    ''' <summary>
    ''' Set for the length of one send-and-wait exchange; other callers of ftnHero_Communicate poll
    ''' it for up to 7 s.
    ''' </summary>
    Private boolHeroComInProgress As Boolean = False

#Region "Hero Interface --------------------------------------------------------------------"
    ''' <summary>
    ''' Returns True when the board answers GV with text containing GotAHero, either at once or
    ''' after the user-guided download and restart, and stores that result in boolBotConnected.
    ''' </summary>
    Public Function ftnHeroComsConfig() As Boolean

        ' ************************************************************************************************************
        ' Establishes and maintains the serial connection to the Hero board
        ' ************************************************************************************************************

        Dim BotComPorts As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        ' The starting result is the current state, so when the board is already connected,
        ' simulated or shutting down, that value returns without touching the port.
        ftnHeroComsConfig = boolBotConnected

        Try
            If boolBotConnected = False And boolSimulatedMovement = False And boolShutDown = False Then
                ' Closing first matters because SerialPort refuses to change PortName while open;
                ' it also clears boolBotConnected.
                Call subCloseComBot()

                BotComPorts = My.Computer.Ports.SerialPortNames
                ' The chosen name must appear in the system's current port list.
                If comBot.PortName <> "None" And BotComPorts.Contains(strBotComName) Then
                    With comBot
                        .PortName = strBotComName
                        ' Line settings are 9600 baud, 7 data bits, no parity, one stop bit and no
                        ' flow control; these have to match the board's end.
                        .BaudRate = 9600
                        .DataBits = 7
                        .Parity = Parity.None
                        .StopBits = StopBits.One
                        .Handshake = Handshake.None
                    End With
                    comBot.Open()

                    If Not comBot.IsOpen Then
                        Call subSpeak("play phrase Beep")
                        MsgBox(" ERROR:  Hero Robot not detected.")
                    Else
                        ' Two blank lines each wait up to 1 s for the '>' prompt; their replies
                        ' are discarded and only the GV check decides.
                        Call ftnHero_Communicate(" ", ">", 1000)
                        Call ftnHero_Communicate(" ", ">", 1000)

                        ' InStr gives 0 when GotAHero is absent, which includes a reply carrying
                        ' the timeout marker.
                        If InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0 Then
                            Call subSpeak("play phrase Beep")
                            MsgBox(" Download Hero's interface program by" & vbCrLf & _
                                   "   1. Press 'Reset' then Enter '3A' on Hero" & vbCrLf & _
                                   "   2. Press 'OK' below" & vbCrLf & _
                                   "   3. Wait for download to complete" & vbCrLf & vbCrLf & _
                                   " (Hero will say 'Ready' if download is sucessful)")

                            ' After the download the user must start the program by hand before GV
                            ' is checked again.
                            Call subHeroS19Download()

                            Call subSpeak("play phrase Beep")
                            MsgBox(" Start Hero's interface program by" & vbCrLf & _
                                     "   1. Enter 'AD0200' on Hero" & vbCrLf & _
                                     " (Hero will display 'GH-100.' if sucessful)" & vbCrLf & _
                                     "   2. Press 'OK' below" & vbCrLf & _
                                     " (Hero will display '-HEro-.' if sucessful)")

                            Call ftnHero_Communicate(" ", ">", 1000)

                            If InStr(ftnHero_Communicate("GV", ">", 1000), "GotAHero") = 0 Then
                                Call subSpeak("play phrase Beep")
                                MsgBox(" Download Failed")
                            Else
                                ftnHeroComsConfig = True
                                boolBotConnected = True
                                ' Only the download path sends this follow-up command, again
                                ' waiting up to 1 s for '>'.
                                Call ftnHero_Communicate("GD08374F051D88", ">", 1000)
                            End If
                        Else

                            ftnHeroComsConfig = True

                        End If
                    End If
                Else
                    MsgBox(" ERROR:  Invalid Bot Com Port selected.")
                End If
                If boolDebugHero Then Call frmDebug.subWriteLogs(" ftnHeroComsConfig   " & ftnHeroComsConfig & "  " & comBot.PortName.ToString)
                ' Copies the outcome into the shared flag, so a failed attempt leaves it False and
                ' the next call retries.
                boolBotConnected = ftnHeroComsConfig
            End If

        Catch ex As Exception
            ' An exception, such as Open failing on a busy port, reports failure and clears the
            ' connected flag.
            strStatusDriving = "ERROR: Hero Robot not detected."
            Call subSpeak("play phrase Beep")
            MsgBox(" ERROR:  Hero Robot not detected.")
            ftnHeroComsConfig = False
            boolBotConnected = ftnHeroComsConfig
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnHeroComsConfig :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the cleaned reply, or "" when nothing was awaited, the port stayed busy or shutdown
    ''' began.
    ''' </summary>
    Public Function ftnHero_Communicate(ByRef strCommand As String, ByRef strResponse As String, ByRef intTimeOut As Integer) As String

        Dim datTimeOut As DateTime

        ftnHero_Communicate = ""

        Try
            ' ****** Wait for com to be free (with timeout)
            datTimeOut = Now.AddMilliseconds(7000)
            ' Polls every 50 ms; if the flag is still set after 7 s, the test below fails and
            ' nothing is sent.
            Do While boolHeroComInProgress = True And Now < datTimeOut And boolShutDown = False
                Thread.Sleep(50)
                If boolDebugHero Then Call frmDebug.subWriteLogs(" ftnHero_Communicate:  Com In Progress")
            Loop

            If Not boolShutDown And Not boolHeroComInProgress Then
                ' The port is set up before the flag is taken: the config's own exchanges wait for it.
                If comBot Is Nothing Or Not comBot.IsOpen Then
                    Call ftnHeroComsConfig()
                End If
                boolHeroComInProgress = True

                If comBot IsNot Nothing AndAlso comBot.IsOpen Then

                    subSendSerialData(strCommand)

                    ' An empty expected response or a zero timeout sends without reading, leaving
                    ' the result "".
                    If strResponse <> "" And intTimeOut <> 0 Then

                        ' ****** Wait for expected response 
                        ftnHero_Communicate += ftnWaitForExpectedResponse(strResponse, intTimeOut, strCommand)

                    End If

                End If
                ' Released on every path, including the exception handler below, so a failed
                ' exchange does not block later ones.
                boolHeroComInProgress = False
            End If

        Catch ex As Exception
            boolHeroComInProgress = False
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnHero_Communicate :  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Collects text until strTextToWaitFor appears, the deadline passes or shutdown begins, then
    ''' strips the result. Example: command GV with raw reply 'GV' CR LF 'GotAHero' CR LF '&gt;'
    ''' becomes 'GotAHero'.
    ''' </summary>
    Public Function ftnWaitForExpectedResponse(ByRef strTextToWaitFor As String, ByRef intTimeOut As Integer, ByRef strCommand As String) As String

        Dim datTimeOut As Date

        ' ****************************************************************************
        ' Waits for the expected response from the board with a timeout
        ' ****************************************************************************

        ftnWaitForExpectedResponse = ""

        Try
            ' Reads and drops anything already buffered, so only text arriving after this point is
            ' collected.
            Call ftnReceiveSerialData()

            ' ReadTimeout is at least 10 s (a 1000 ms timeout gives 10000), bounding any blocking
            ' read inside the polling loop.
            comBot.ReadTimeout = Math.Max(10000, intTimeOut)

            datTimeOut = Now.AddMilliseconds(intTimeOut)
            Do
                ftnWaitForExpectedResponse += ftnReceiveSerialData()
                Thread.Sleep(25) ' Wait for serial buffer to fill
            Loop Until Now > datTimeOut Or InStr(ftnWaitForExpectedResponse, strTextToWaitFor) <> 0 Or boolShutDown = True

            ' The marker is appended before stripping, so callers receive it as 'comtimeoutERROR'
            ' once spaces are removed.
            If Now > datTimeOut Then
                Call frmDebug.subWriteLogs(ftnElapsedTimeS() & "  WARNING: Bot Communication Timeout while waiting for response: " & strTextToWaitFor & " /// Actual Response = " & ftnWaitForExpectedResponse)
                ftnWaitForExpectedResponse += " com timeout ERROR"

            End If

            ' Strip all cr, lf, spaces, the expected response and the command from the response 
            If boolDebugHero Then Call frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Received From Bot:    " & ftnWaitForExpectedResponse)
            If boolDebugHero Then Call frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Expected From Bot:    " & strTextToWaitFor)
            If boolDebugHero Then Call frmDebug.subWriteLogs(Now & " }}}}}}}}}}==== ")

            ' The command is removed before spaces so that a command containing spaces still
            ' matches its echo; the expected text goes last.
            ftnWaitForExpectedResponse = Replace(ftnWaitForExpectedResponse, strCommand, "")
            ftnWaitForExpectedResponse = Replace(ftnWaitForExpectedResponse, vbCr, "")
            ftnWaitForExpectedResponse = Replace(ftnWaitForExpectedResponse, vbLf, "")
            ftnWaitForExpectedResponse = Replace(ftnWaitForExpectedResponse, " ", "")
            ftnWaitForExpectedResponse = Replace(ftnWaitForExpectedResponse, strTextToWaitFor, "")

        Catch ex As Exception
            ' This marker is appended after stripping and keeps its spaces.
            ftnWaitForExpectedResponse += " COM ERROR"
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnWaitForExpectedResponse :  " & ex.ToString)
        End Try

    End Function

    Public Function ftnReceiveSerialData() As String

        Try
            ' Mono's ReadExisting waits for data (up to ReadTimeout) instead of returning "" at once.
            If comBot.BytesToRead > 0 Then ftnReceiveSerialData = comBot.ReadExisting() Else ftnReceiveSerialData = ""
            ' Clearing after the read also drops any bytes that arrived since BytesToRead was
            ' checked.
            comBot.DiscardInBuffer()

        Catch ex As TimeoutException
            ftnReceiveSerialData = ""
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnReceiveSerialData = :  " & ex.ToString)
        End Try

    End Function

    Public Sub subSendSerialData(ByVal strData As String)

        Dim strChar As String


        Try
            If boolDebugHero Then Call frmDebug.subWriteLogs(Now & " }}}}}}}}}}====     Sent to Bot:    " & strData)
            strChar = ""

            ' Characters go out one at a time with a 5 ms pause, so 'GV' takes about 10 ms before
            ' CR LF ends the line.
            For intCnt As Integer = 1 To Len(strData)
                strChar = Mid(strData, intCnt, 1)
                comBot.Write(strChar)
                Thread.Sleep(5)
            Next
            comBot.Write(vbCrLf)

        Catch ex As Exception
            ' Write failures are only logged, and the caller still goes on to wait for a reply.
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subSendSerialData :  " & ex.ToString)
        End Try

    End Sub

    Public Sub subCloseComBot()

        Try
            If boolDebugHero Then Call frmDebug.subWriteLogs(Now & " subCloseComBot:  START")

            ' Closes only an open port; boolBotConnected is then cleared unless Close throws, so
            ' the next configuration call does a full reconnect.
            If comBot IsNot Nothing Then If comBot.IsOpen Then comBot.Close()

            boolBotConnected = False

        Catch ex As Exception
            Call frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subCloseComBot :  " & ex.ToString)
        End Try

    End Sub

#End Region

End Module
