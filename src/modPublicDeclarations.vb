Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Anki.Vector.Objects
Imports Emgu.CV
Imports Emgu.CV.Structure

Public Module modPublicDeclarations

    Public Class typeSocketClass
        Public Const BufferSize As Integer = 4096            ' Size of receive buffer.
        Public workSocket As Socket = Nothing                ' Client socket.
        ''' <summary>
        ''' VB array bounds are upper bounds, so this holds BufferSize + 1 = 4097 bytes.
        ''' </summary>
        Public byteReceiveBuffer(BufferSize) As Byte          '   Buffer to receive data.
        Public sbReceivedData As StringBuilder = New StringBuilder        '   Received data string (ultimate size is unknown)
    End Class

    ''' <summary>
    ''' Loaded from the working directory when the module is first used. The map-sized arrays below
    ''' take their dimensions from it, so this line must stay above them.
    ''' </summary>
    Public bmpMap As Bitmap = Bitmap.FromFile("TorreRio_Map.bmp")


    ''' <summary>
    ''' Members are numbered implicitly from 0, so inserting one renumbers every member after it.
    ''' </summary>
    Enum TypeOfMove
        HALT
        FWD
        TURN
        CURVE
        NONE
        Dock
        UnDOCK
    End Enum

    Public Structure typeBotPose
        Public Location As typeMapCoordinate 'X = mm, Y = mm
        Public LocationUncertainty As typeMapCoordinate
        Public Orientation As Single '       deg
        Public OrientationUncertainty As Integer     ' deg
    End Structure

    '   PoseP = pose using X & Y as % of image heighth and width
    Public Structure typeBotPoseP
        Public Location As typeMapCoordinateP
        Public LocationUncertainty As typeMapCoordinate
        Public Orientation As Single '       deg
        Public OrientationUncertainty As Integer     ' deg
    End Structure


    Public Structure typeMapCoordinate
        Public X As Integer 'mm
        Public Y As Integer  'mm
    End Structure

    Public Structure typeMapCoordinateP
        Public X As Single ' % of image width
        ''' <summary>
        ''' Y grows upward here but downward in typeImageCoordinate, so converting between the two
        ''' flips Y.
        ''' </summary>
        Public Y As Single  '% of image hight, with origen at bottom left corner
    End Structure

    Public Structure typeImageCoordinate
        Public X As Integer 'pixels from left edge
        Public Y As Integer  'pixels from top edge
    End Structure


    Public Structure typeMoveInfo
        'This structure is returned by any movement IF to supply both static and dynamic data
        'to GBot for display purposes. Both v4.3 and v4.4 movement info is derived by
        'sampling.
        Public tomTypeOfMove As TypeOfMove
        Public boolBotIsMoving As Boolean
        Public timeMoveCommandSent As DateTime '   Event time
        Public tbpStartingPose As typeBotPose '   in mm & deg 
        Public tbpTargetPose As typeBotPose
        Public boolCourseCorrection As Boolean
        Public boolMoveCommandInProgress As Boolean
    End Structure

    Public Structure typeRangeVector
        ''' <summary>
        ''' Angles are in radians and ranges in inches, while poses use mm and degrees.
        ''' </summary>
        Public sngAngle As Single 'rad, relative to direction robot is pointing
        Public sngRange_i As Single  'inches
    End Structure


    Public Structure typeLandMark
        Public LandMarkName As String
        Public LandMarkLocation As typeMapCoordinate '   location of center of tag (mm)
        Public intLandMarkHeight As Integer '           Height of center of tag above floor (mm)
        Public LandMarkValidRegion As Rectangle '       Area of map with sufficient visual features to be "RECOGNIZED"

        Public LandMarkRecognized As Integer
        Public LandMarkValid As Integer '               Bot decision: " I think I recognized it in this image"

    End Structure


    Public Structure typeVisualClassifier
        Public strName As String
        Public rect As Rectangle
        Public dblConfidence As Double
    End Structure

    Public Structure typeImageRecognized
        Public Name As String
        Public intNumber As Integer
        Public intPixelX As Integer
        Public intPixelY As Integer
        Public sngDistanceFromBotCenter_i As Single
        Public sngYRotation As Single
        Public intFeaturesMatched As Integer
    End Structure

    '===========================================================================================================================================
    Public intMapHeight As Integer = bmpMap.Height
    Public intMapWidth As Integer = bmpMap.Width

    ''' <summary>
    ''' The first index runs 0..32, one slot per particle. For a 500 x 500 map this is 33 * 501 *
    ''' 501 * 4 bytes, about 33 MB.
    ''' </summary>
    Public intDistanceFromWallSquaredArray_i2(32, intMapWidth, intMapHeight) As Integer 'Holds the square of cell distance to nearest wall
    Public boolOccupiedCell(32, intMapWidth, intMapHeight) As Boolean ' True if particle has bumpped into wall
    Public boolGreySpace(intMapWidth, intMapHeight) As Boolean
    Public boolNoGo(intMapWidth, intMapHeight) As Boolean


    Public sngZoom As Single = 1

    Public strMapFileName As String

    Public intPathArray(intMapWidth, intMapHeight) As Integer
    Public boolThisCellOnPath(intMapWidth, intMapHeight) As Boolean
    Public tbpDestination As typeBotPose

    Public Const constDestinationCost As Integer = 4096
    Public Const constMaxPathCost As Integer = 65535

    Public intSquareDistanceArray_i2(22, 22) As Integer

    Public boolER1Selected As Boolean = False
    Public boolGBotSelected As Boolean = False
    ''' <summary>
    ''' If more than one flag is set, ftnSendCommand uses the first in the order ER1, GBot, Hero,
    ''' Vector.
    ''' </summary>
    Public boolVectorSelected As Boolean = False
    Public boolHeroSelected As Boolean = False

    Public sngBotDiameter_i As Single = 17 ' inches

    ''' <summary>
    ''' These derived values are computed once at start-up. Later changes to sngBotDiameter_i or
    ''' sngZoom do not update them. Radius 8.5; squared 72.25 is stored as 72; 17 \ 2 = 8.
    ''' </summary>
    Public sngBotRadius_i As Single = CSng(sngBotDiameter_i / 2)
    Public intBotRadiusSquared_i2 As Integer = sngBotRadius_i * sngBotRadius_i
    Public intBotRadiusZoom As Integer = (sngBotDiameter_i * sngZoom) \ 2
    Public intBotDiameterZoom As Integer = (sngBotDiameter_i * sngZoom)

    Public strBotComName As String = ""

    Public strGBot825SNR As String = ""

    Public strGBot825SNL As String = ""

    Public boolSwapWheels As Boolean = False

    Public strSerialNumber As String = "xxx"

    Public strBotIpAddr As String = "127.0.0.1"
    Public boolEnableBumperSwitches_ER1 As Boolean = True

    Public intHeadAngle As Integer = 0
    Public intPowerMoving As Integer = 60
    Public intPowerStopped As Integer = 5

    Public sngBotWheelSeparation_cm As Single = 38 'RF finds target in correct place @ 45
    Public sngBotHalfWheelSeparation_i As Single = ftnCmToInches(sngBotWheelSeparation_cm) / 2

    ''' <summary>
    ''' Declared Integer, so fractional values are rounded.
    ''' </summary>
    Public sngSteeringBiasOffsetCorrection As Integer = 0

    Public sngDistanceCorrectionCoeff_x2 As Single = -0.0059
    Public sngDistanceCorrectionCoeff_x1 As Single = 0.8986
    Public sngDistanceCorrectionCoeff_x0 As Single = 0.0924

    Public intScanOffsetDegrees As Integer = 0
    Public intScanAtBotAngleOffset As Integer = 0                          ' Hero sonar head angle that points straight ahead

    Public sngBotLinearVelocity_cmps As Single = 20
    ''' <summary>
    ''' Copies the start-up velocity only; later changes to sngBotLinearVelocity_cmps are not
    ''' followed.
    ''' </summary>
    Public sngBotLinearVelocityMax_cmps As Single = sngBotLinearVelocity_cmps

    Public sngBotLinearAcceleration_cmps2 As Single = 70
    Public sngBotLinearAccelerationMax_cmps2 As Single = 70
    ''' <summary>
    ''' 20 / 70 = 0.286 s to reach speed. The distance covered is 70 * 0.286² / 2 = 2.86 cm before
    ''' the inch conversion.
    ''' </summary>
    Public sngBotLinearAccelerationTime_s As Single = sngBotLinearVelocity_cmps / sngBotLinearAcceleration_cmps2
    Public sngBotLinearAccelerationDistance_i As Single = ftnCmToInches(sngBotLinearAcceleration_cmps2 * sngBotLinearAccelerationTime_s * sngBotLinearAccelerationTime_s / 2)


    Public sngBotAngularVelocity_dps As Single = 30 '   deg / sec
    Public sngBotAngularVelocityMax_dps As Single = 30 '   deg / sec

    Public sngBotAngularAcceleration_dps2 As Single = 40 '   deg / sec / sec
    ''' <summary>
    ''' 30 / 40 = 0.75 s to reach turn speed, covering 40 * 0.75² / 2 = 11.25 degrees.
    ''' </summary>
    Public sngBotAngularAccelerationTime_s As Single = sngBotAngularVelocity_dps / sngBotAngularAcceleration_dps2
    Public sngBotAngularAccelerationDistance_d As Single = (sngBotAngularAcceleration_dps2 * sngBotAngularAccelerationTime_s * sngBotAngularAccelerationTime_s) / 2

    Public sngBotMovementAccuracy As Single = 0.65 ' This roughly corresponds to sampling errors

    Public boolCarpetCompensation As Boolean = False

    Public tbpTargetPosePlanned As typeBotPose
    Public tomTypeOfMovePlanned As TypeOfMove
    Public tbpStartingPosePlanned As typeBotPose '   in mm & deg 


    Public tmiMoveInfo As typeMoveInfo
    Public tmiMoveInfoPrevious As typeMoveInfo

    Public boolSetMoveInfoBusy As Boolean = False
    Public boolGetMoveInfoBusy As Boolean = False

    Public boolManualControl As Boolean = False

    Public tbpBotPose As typeBotPose ' in mm
    Public boolStop As Boolean = False
    Public boolPause As Boolean = False
    ''' <summary>
    ''' When True, ftnSendCommand sends nothing. With Vector selected, patrol also leaves video off.
    ''' </summary>
    Public boolSimulatedMovement As Boolean = False
    Public boolDrivingToDestination As Boolean = False
    ''' <summary>
    ''' Also incremented on every pirouette step during patrol.
    ''' </summary>
    Public intDrivingSequenceNumber As Integer '    Increments on course corrections
    Public boolCollisionDetectionEnable As Boolean = True

    Public sngMaxTravel_i As Single = 111 '   inches
    ''' <summary>
    ''' Indices 0..128 give 129 entries.
    ''' </summary>
    Public tlmLandMarkArray(128) As typeLandMark
    Public ticCameraResolution As typeImageCoordinate
    ''' <summary>
    ''' Sets the pirouette step (half this value) and the number of steps.
    ''' </summary>
    Public sngCameraFOV As Single = 60 '  degrees

    Public sngCameraOffsetDegrees As Single = 0 '   degrees
    Public sngCameraOffset As Single = -2 '  (cm) + Right, - left

    Public intCameraY_mm As Integer = 0 '       Camera height above floor (mm)
    Public intCameraZ_mm As Integer = 55 '      Camera pytch angle above horizontal (degrees, NOT radians)
    Public intCameraTiltAngle As Integer = -10
    '       This is approximate; it is OK if the bot tips up when braking
    '       Dock/undock comes in at about 1 deg, +/- 3 deg depending on battery load


    Public objRecognizedObjects As System.Collections.ObjectModel.ReadOnlyCollection(Of ObservableObject)

    Public imgCurrentFrame As Image(Of Bgr, Byte)

    Public sngPenToBotCenter_mm As Single = 63 '    (mm)
    Public sngCurveCompensation As Single = 1
    Public boolDrawingMode As Boolean = False

    Public boolLocalizationInProgress As Boolean = False
    Public timeDrivingStarted As Date
    Public Const constMaxTurnsWithLocalization As Integer = 3
    Public intMovementsSinceLocalization As Integer = 0


    Public strApiPassword As String = "<API_PASSWORD>"
    Public intAPI1Port As Integer = 8101 '   API server #1 (plain text lines over TCP), on 127.0.0.1
    Public intAPI2Port As Integer = 8102 '   API server #2 (HTTP POST), on 127.0.0.1
    Public boolApiShutDown As Boolean = False
    Public boolApiQuit As Boolean = False

    Public boolApiTakePhoto As Boolean = False '    Tells the Vector Video thread to take a photo
    Public sngLocalizationTime As Single = 10  'Time to run localization at beginning & end of travel

    Public boolEnableRcc As Boolean = False 'Query to see if RC Car is connected

    '   RBPF
    Public Const constNumberOfParticles As Integer = 32
    ''' <summary>
    ''' Indices 0..32 give 33 entries; intBestParticle indexes into these.
    ''' </summary>
    Public tbpParticlePose(constNumberOfParticles) As typeBotPose
    Public sngPoseError(constNumberOfParticles) As Single          '   Error in position (mm) + 100 * Error in Orientation (rads)
    Public intBestParticle As Integer = 0
    ''' <summary>
    ''' One byte per cell per particle: about 8.3 MB for a 500 x 500 map.
    ''' </summary>
    Public byteParticleMapOccupencyOdds(constNumberOfParticles, intMapWidth, intMapHeight) As Byte



    '   ***************************************** Scanning area ***************************************************
    '       These variables & procedures control the scanning parameters.

    Public intNumberOfBeams As Integer = constNumberOfParticles
    Public Const constMaxScannerBeams As Integer = 640
    ''' <summary>
    ''' Indices 0..640 give 641 entries.
    ''' </summary>
    Public sngScannerCalCoefficients(constMaxScannerBeams) As Single '  1.2 = measured/expected, so divide by this.
    Public sngScannerCalibrate As Single = 1
    Public sngScannerCurveAdjust As Single = 0 ' positive reduces the curvature of wall

    Public tmcScanVectorOffset As typeMapCoordinate

    Public trvScanVectors(constMaxScannerBeams) As typeRangeVector

    Public intBeamStep As Integer = 1
    Public intBeamTotal As Integer = constMaxScannerBeams                 ' beams 0 .. 639, FOV / 640 apart
    Public intScanVectorsMaxIndex As Integer = constMaxScannerBeams - 1
    Public Const INT_KINECT_PIXELS As Integer = 640 * 480                 ' Kinect depth frame, 640 x 480

    Public sngScanFOV As Single = 58.5
    Public intScanVectorsMaxRange_i As Integer = 177
    Public intScanVectorsMinRange_i As Integer = 20

    Public boolShowGreenVectors As Boolean = False
    Public boolShowVectors As Boolean = False
    '       Hokuyo sensor mounted with windows facing sides of bot

    Public sngOneSigma As Single = 5
    ''' <summary>
    ''' 5² = 25; 1.5 sigma = 7.5, and 56.25 is stored as 56. All are computed once at start-up.
    ''' </summary>
    Public sngOneSigmaSquared As Single = sngOneSigma * sngOneSigma

    Public sngOneDotFiveSigma As Single = CSng(1.5 * sngOneSigma)
    Public intOneDotFiveSigmaSquared As Integer = sngOneDotFiveSigma * sngOneDotFiveSigma

    ''' <summary>
    ''' (8.5 + 7)² = 240.25 is stored as 240, and its square root 15.49 as 15. The wall thresholds
    ''' keep the order min 110 &lt; safe 182 &lt; safer 210 &lt; totally safe 240.
    ''' </summary>
    Public intTotallySafeDistanceFromWallSquared_i2 As Integer = Math.Pow(sngBotRadius_i + 7, 2)
    Public intTotallySafeDistanceFromWall_i As Integer = Math.Sqrt(intTotallySafeDistanceFromWallSquared_i2)

    Public intSafeDistanceFromWallSquared_i2 As Integer = Math.Pow(sngBotRadius_i + 5, 2)
    Public intSaferDistanceFromWallSquared_i2 As Integer = Math.Pow(sngBotRadius_i + 6, 2)

    Public intMinDistanceFromWallSquared_i2 As Integer = Math.Pow(sngBotRadius_i + 2, 2)

    ''' <summary>
    ''' The thresholds keep the order Low &lt; Ok &lt; Unacceptable.
    ''' </summary>
    Public sngUnacceptableError As Single = 4
    Public sngOkError As Single = 3
    Public sngLowError As Single = 2
    ''' <summary>
    ''' 32 * 0.3 = 9.6 is stored as 10. This is fixed at start-up even if intNumberOfBeams changes
    ''' later.
    ''' </summary>
    Public intValidBeamMinimum As Integer = intNumberOfBeams * 0.3
    '===========================  Dock ======================================
    Public boolDockMode As Boolean = False
    Public boolDocked As Boolean = False
    Public tmcDock As typeMapCoordinate
    Public intDockOrientation As Integer = 0
    Public boolDockBackIn As Boolean = False
    Public intDockTriggerPC As Integer = 30
    Public sngDockTriggerBot As Single = 11 ' mm
    '=========================================================================================
    Public sngBotBatteryVoltage As Single = 2000
    Public sngBotBatteryPreDock As Single = 0


    Public K_Sensor As Microsoft.Kinect.KinectSensor = Nothing
    Public boolKinectConnected As Boolean = False
    Public intDefaultElevation As Integer = 10
    '================================== URG =================================
    Public boolURGConnected As Boolean = False
    Public boolUrgLaserOn As Boolean = False
    Public boolBeamsSetToMax As Boolean = False


    '   ***************************************** Other ***************************************************
    '       These variables & procedures hold other info to define the bot and its interaction
    '       with the map.

    Public boolSlamMode As Boolean = False

    Public boolViewLM As Boolean = True
    Public boolViewDebug As Boolean = True


    Public boolSettingsChanged As Boolean = False
    Public intSettingsVersion As Integer

    Public boolMute As Boolean = False
    ''' <summary>
    ''' Also ends the patrol loop.
    ''' </summary>
    Public boolShutDown As Boolean = False
    Public boolTiltDetectEnable As Boolean = False

    Public boolTopInitialized As Boolean = False

    Public boolGuardMode As Boolean = False
    ''' <summary>
    ''' Set True by subPatrolTop; setting it False ends patrol at the next 5 s check.
    ''' </summary>
    Public boolPatrolMode As Boolean = False
    ''' <summary>
    ''' Inside subPatrolTop, its parameters of the same name hide these two fields.
    ''' </summary>
    Public intPatrolInterval_min As Integer
    Public tmcPatrolDestination As typeMapCoordinate
    Public boolFollowMode As Boolean = False
    Public boolDetectObjectMode As Boolean = False
    Public tmcScanDetectedObject As typeMapCoordinate
    Public boolObjectDetectedViaScan As Boolean = False
    Public trvDetectedObjectTrajectory As typeRangeVector


    '==================================================================================================================================================================
    '======================================================= Status Window ===========================================================================
    '==================================================================================================================================================================
    Public boolBotConnected As Boolean = False
    Public booRccConnected As Boolean = False
    ''' <summary>
    ''' The alignment pads on the right to at least the given width; longer text is not cut.
    ''' </summary>
    Public strStatusDriving As String = String.Format("{0, -35}", "Waiting for command:     ")
    Public strStatusCommunications As String = String.Format("{0, -35}", "Coms:     ")
    Public strStatusBotVoltage As String = String.Format("{0, -15}", "   --   ")
    Public strStatusLaptopVoltage As String = String.Format("{0, -20}", "   --   ")
    Public strStatusMouseCoordinates As String = String.Format("{0, -15}", "    x,y    ")
    Public strStatusAPIMessage As String = String.Format("{0, -45}", "API: Not connected          ")
    Public strStatusMapContents As String = String.Format("{0, -15}", "   --   ")

    '======================================================== Debug ==================================================================================================================
    Public boolDebugDrive As Boolean = False
    Public boolDebugCC As Boolean = False
    Public boolDebugObstacle As Boolean = False
    Public boolDebugER1IF As Boolean = False
    Public boolDebugHero As Boolean = False
    Public boolDebugAPI As Boolean = False
    Public boolDebugOdometry As Boolean = False
    Public boolDebugLocalize2D As Boolean = False
    Public boolDebugKinect As Boolean = False
    Public boolDebugDock As Boolean = False
    Public boolDebugPath As Boolean = False
    Public boolDebugCollision As Boolean = False
    Public boolDebugSlam As Boolean = False
    Public boolDebugRBPF As Boolean = False
    Public boolDebugURG As Boolean = False
    Public boolDebugDR As Boolean = False
    Public boolDebugArm As Boolean = False
    Public boolDebugGBotIF As Boolean = False
    Public boolDebugVectorIF As Boolean = False
    Public boolDebugLM As Boolean = False

    Public boolLogFileEnable As Boolean = True

    ''' <summary>
    ''' 150 is only the starting capacity; the queue grows beyond it.
    ''' </summary>
    Public queueLogEntries As New Queue(150) 'To hold log strings 

    Public strDebugText As String = ""

    Public intCourseCorrections As Integer = 0

    '================================================================
    '   These variable control the Microsoft video capture
    '================================================================
    Public boolEnableVideo As Boolean = False
    Public intVideoSource As Integer = 1
    Public boolVideoStart As Boolean = False
    Public boolVideoStarted As Boolean = False
    Public boolVideoStartBusy As Boolean = False

    Public boolTrained_OCV As Boolean = False
    Public boolTrained_Azure As Boolean = False
    Public strPersonName As String = ""

    Public strVideoMessageBar As String = ""
    Public tvcFacesRecognized As typeVisualClassifier
    '================================================================
    '   Face Recognition
    '================================================================
    Public boolEnableFaceRecognition As Boolean = True
    Public strFaceSubscriptionKey As String = ""
    Public strFaceEndPoint As String = ""
    Public boolTakePhoto As Boolean = False '   Causes a "shutter sound" when set to TRUE

    '================================================================
    '   Image Recognition
    '================================================================

    Public boolEnableAzure As Boolean = False

    Public strVisionSubscriptionKey As String = ""

    Public strVisionEndPoint As String = ""

End Module
