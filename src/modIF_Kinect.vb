' Detects, connects and starts a Kinect sensor and sets it up as the depth scanner for the robot's
' 2D scan. ftnKinectInitializeTop drives the sequence. It checks for a Kinect driver through WMI
' and claims a lock-protected initialization flag. It then calls subConnectKinect (stop any
' running sensor, pick a connected one, wait out Initializing), ftnKinectRun and
' subEnableDepthStream. State is shared through module-level globals such as K_Sensor,
' boolKinectConnected and boolShutDown, and each routine catches and logs its own exceptions
' instead of rethrowing.
Imports System.Management
Imports Emgu.CV
Imports TorreRio.modUtilities

Module modIF_Kinect
    ''' <summary>
    ''' True while one thread is inside ftnKinectInitializeTop; set only under
    ''' objKinectInitializationLock and cleared when that initialization ends or throws.
    ''' </summary>
    Private boolKinectInitializationInProgress As Boolean = False
    Private ReadOnly objKinectInitializationLock As New Object

    ''' <summary>
    ''' Test-and-set under the lock so only one caller can start initialization; it refuses while
    ''' another is in progress or while shutting down.
    ''' </summary>
    Private Function ftnClaimKinectInitialization() As Boolean
        SyncLock objKinectInitializationLock
            If boolKinectInitializationInProgress Or boolShutDown Then Return False
            boolKinectInitializationInProgress = True
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Walks every signed Plug and Play driver reported by WMI and returns True at the first
    ''' property whose value contains "Kinect"; any WMI failure counts as no Kinect.
    ''' </summary>
    Public Function ftnKinectAvailable() As Boolean
        Try
            ftnKinectAvailable = False
            Using searcher As ManagementObjectSearcher =
            New ManagementObjectSearcher("SELECT * FROM Win32_PnPSignedDriver")
            Using results As ManagementObjectCollection = searcher.Get()
            For Each device As ManagementBaseObject In results
                Using device
                For Each prop In device.Properties
                    ' InStr returns the 1-based match position, which VB treats as True when
                    ' nonzero, so a match anywhere in the value counts.
                    If InStr(prop.Value, "Kinect") Then
                        ftnKinectAvailable = True
                        frmDebug.subWriteLogs(" ftnKinectAvailable :  " & prop.Name & " = " & prop.Value.ToString)
                        Exit Function
                    End If
                Next
                End Using
            Next
            End Using
            End Using
        Catch ex As Exception
            ftnKinectAvailable = False
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in ftnKinectAvailable :  " & ex.ToString)
        End Try
    End Function

    Public Function ftnKinectInitializeTop() As Boolean
        'don't let another thread into initialization
        Try
            ftnKinectInitializeTop = False
            ' AndAlso runs the WMI check first, so the flag is claimed only when a driver is
            ' found; it is released further down in the same branch.
            If ftnKinectAvailable() AndAlso ftnClaimKinectInitialization() Then
                subConnectKinect()
                boolKinectConnected = ftnKinectRun()
                If boolKinectConnected Then
                    subEnableDepthStream()
                    ' Scan geometry is set before subRecalculateVariables so the recalculation
                    ' uses the Kinect's 58.5 degree field of view and 32 beams.
                    sngScanFOV = 58.5
                    intNumberOfBeams = 32
                    subRecalculateVariables()
                    intScanVectorsMaxRange_i = 177
                    intScanVectorsMinRange_i = 20
                    ' Resetting the processed time keeps ftnLocalizeFrom2DScanTop from judging the
                    ' vectors stale (older than 5 seconds) right after a reconnect.
                    classGetScanVectors.timeVectorsProcessed = Now
                End If

                If boolDebugKinect Then
                    frmDebug.subWriteLogs(Now & " ====================ftnKinectInitializeTop==================================")
                    frmDebug.subWriteLogs(" ftnKinectInitializeTop post Run: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    frmDebug.subWriteLogs(" ftnKinectInitializeTop End: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                End If
                boolKinectInitializationInProgress = False
            End If
            ' When the claim fails because another thread is initializing, the caller still gets
            ' the current global connection state rather than False.
            ftnKinectInitializeTop = boolKinectConnected
        Catch ex As Exception
            ' The 5-second pause comes before the flag is released, so other callers are held off
            ' that long after a failed attempt.
            subWait_ms(5000)
            boolKinectInitializationInProgress = False
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnKinectInitializeTop :  " & ex.ToString)
        End Try
    End Function

    Public Sub subConnectKinect()
        Try
            ' Does nothing when boolHeroSelected is set; a running sensor is stopped before
            ' sensors are enumerated.
            If ftnKinectAvailable() And Not boolHeroSelected Then
                Call ftnKinectStop()
                ' Takes the first sensor whose status is Connected, pausing 200 ms per candidate;
                ' if none is connected, K_Sensor keeps whatever it held before.
                For Each potentialSensor In Microsoft.Kinect.KinectSensor.KinectSensors
                    subWait_ms(200)
                    frmDebug.subWriteLogs(" subConnectKinect: potentialSensor = " & potentialSensor.ToString)
                    If (potentialSensor.Status = Microsoft.Kinect.KinectStatus.Connected) Then
                        ' Found one, set our sensor to this
                        K_Sensor = potentialSensor
                        Exit For
                    Else
                        frmDebug.subWriteLogs(" subConnectKinect: K_Sensor =  " & potentialSensor.Status.ToString)
                    End If
                Next potentialSensor
                Call ftnKinectWaitInitializing()
                If Not K_Sensor Is Nothing Then
                    If boolDebugKinect Then
                        frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    End If
                    boolKinectConnected = K_Sensor.Status = Microsoft.Kinect.KinectStatus.Connected
                    If boolKinectConnected Then
                        frmDebug.subWriteLogs(" subConnectKinect: Kinect connected")
                    ElseIf boolDebugKinect Then
                        frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor Status: " & K_Sensor.Status.ToString)
                    End If
                Else
                    boolKinectConnected = False
                    If boolDebugKinect Then
                        frmDebug.subWriteLogs(" subConnectKinect: Kinect Sensor not detected. ")
                    End If
                End If

            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subConnectKinect :  " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when there is no sensor or it was already stopped, and False when it was
    ''' running at the call and had to be stopped.
    ''' </summary>
    Public Function ftnKinectStop() As Boolean
        'stops but doesn't close Kinect. Kinect will need to be reconnected to restart.
        Try
            ftnKinectStop = True
            If ftnKinectAvailable() AndAlso Not K_Sensor Is Nothing Then
                ftnKinectStop = Not K_Sensor.IsRunning
                If K_Sensor.IsRunning Then K_Sensor.Stop()
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnKinectStop :  " & ex.ToString)
        End Try
    End Function

    Public Function ftnKinectWaitInitializing() As Boolean
        'Sensor must initialize after connecting
        Try
            ftnKinectWaitInitializing = False
            If Not K_Sensor Is Nothing Then
                If boolDebugKinect Then frmDebug.subWriteLogs(" ftnKinectWaitInitializing: Start!")

                Dim EndWaitTime As Date = Now.AddMilliseconds(1000)
                ' Polls every 50 ms for about one second at most, leaving early on shutdown; the
                ' result says whether the sensor left Initializing.
                Do Until Not K_Sensor.Status = Microsoft.Kinect.KinectStatus.Initializing Or boolShutDown Or Now > EndWaitTime
                    System.Threading.Thread.Sleep(50)
                Loop
                ftnKinectWaitInitializing = Not K_Sensor.Status = Microsoft.Kinect.KinectStatus.Initializing
            End If
            If boolDebugKinect Then frmDebug.subWriteLogs(" ftnKinectWaitInitializing: Kinect Sensor Status: " & K_Sensor.Status.ToString)
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnKinectWaitInitializing :  " & ex.ToString)
        End Try
    End Function

    Public Function ftnKinectRun() As Boolean
        Try
            ftnKinectRun = False
            If boolDebugKinect Then frmDebug.subWriteLogs(" ftnKinectRun Start: " & K_Sensor.Status.ToString)
            If Not K_Sensor Is Nothing Then
                'IR emitter draws more current. Causes bot to shut down.
                K_Sensor.ForceInfraredEmitterOff = False
                Dim EndWaitTime As Date = Now.AddMilliseconds(1000)
                ' Start is called again on each 50 ms pass until the sensor reports running,
                ' shutdown is requested or about one second passes.
                Do Until K_Sensor.IsRunning Or boolShutDown Or Now > EndWaitTime
                    K_Sensor.Start()
                    System.Threading.Thread.Sleep(50)
                Loop
                If boolDebugKinect Then frmDebug.subWriteLogs(" ftnKinectRun End: " & K_Sensor.Status.ToString)
                ftnKinectRun = K_Sensor.IsRunning
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in ftnKinectRun :  " & ex.ToString)
        End Try
    End Function

    Public Sub subEnableDepthStream()
        Try
            If Not K_Sensor Is Nothing Then
                If boolDebugKinect Then frmDebug.subWriteLogs(" subEnableDepthStream Start ")
                'IR emitter draws more current. Causes bot to shut down.
                K_Sensor.ForceInfraredEmitterOff = False
                ' Color and skeleton streams are disabled so only the 640x480, 30 fps depth stream
                ' runs; the tilt is then set to the default elevation.
                K_Sensor.ColorStream.Disable()
                K_Sensor.SkeletonStream.Disable()
                K_Sensor.DepthStream.Enable(Microsoft.Kinect.DepthImageFormat.Resolution640x480Fps30)
                K_Sensor.DepthStream.Range = Microsoft.Kinect.DepthRange.Default
                K_Sensor.ElevationAngle = modPublicDeclarations.intDefaultElevation
            End If
        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subEnableDepthStream :  " & ex.ToString)
        End Try
    End Sub


End Module
