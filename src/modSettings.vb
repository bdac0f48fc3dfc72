' Saves the robot program's operating parameters to an XML file and reads them back. SaveSettings
' copies module-level values and arm-form values into a BotSettings object, and SaveSettingsXml
' writes that object with XmlSerializer. LoadSettings calls LoadSettingsXml to rebuild a
' BotSettings from the file, then copies each property back into the same globals, replacing zero
' or out-of-range readings with fixed defaults. BotSettings exposes one public read/write property
' per setting so the serializer can handle it, and keeps fixed-size backing arrays for the
' landmark and arm-object tables. Both public routines log any exception and return without
' rethrowing.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization
Imports System.IO

Public Module modSettings
  '==============================================================================================
  Public Sub SaveSettings(ByVal strFileName As String)
    '''  Purpose:  Save current application settings to file strFileName.

    Dim SettingInstance As BotSettings

    ' If anything in the copy or the write throws, the Catch below only logs it. The caller gets
    ' no error, and the save is abandoned at the point of failure.
    Try

      ' Zeroes intGripOffset_mm on every object in the live arm-object array, so the saved file
      ' always holds 0 there. LoadSettings copies any non-zero intGripOffset_mm into
      ' intGripOffsetZ_mm. Without this zeroing, a stale value would overwrite the Z offset on the
      ' next load. The change also stays in the in-memory array.
      For ivcnt As Integer = 0 To UBound(frmArm.taoObjectArray)
        frmArm.taoObjectArray(ivcnt).intGripOffset_mm = 0
      Next

      ' A fresh instance starts with its preallocated landmark and arm-object backing arrays. The
      ' With block then fills every property from current state.
      SettingInstance = New BotSettings
      With SettingInstance
        .xml_tmcDock = tmcDock
        .xml_boolDockBackIn = boolDockBackIn
        .xml_intDockOrientation = intDockOrientation
        .xml_intDockTriggerPC = intDockTriggerPC
        .xml_sngDockTriggerBot = sngDockTriggerBot
        ' Packs the running version into one integer as Major*10000 + Minor*100 + Build. For
        ' example, Major 1, Minor 2, Build 3 gives 10203. Minor and Build must each stay below
        ' 100, or they spill into the next field.
        .xml_intSettingsVersion = My.Application.Info.Version.Major * 10000 + My.Application.Info.Version.Minor * 100 + My.Application.Info.Version.Build
        .xml_sngScanFOV = sngScanFOV
        .xml_sngScannerCalibrate = sngScannerCalibrate
        .xml_sngScannerCurveAdjust = sngScannerCurveAdjust
        ' CShort raises an overflow for offsets outside -32768..32767. That sends control to the
        ' Catch, and nothing is written.
        .xml_intScanOffsetDegrees = CShort(intScanOffsetDegrees)
        .xml_tmcScanVectorOffset = tmcScanVectorOffset
        .xml_intDefaultElevation = intDefaultElevation
        .xml_sngLocalizationTime = sngLocalizationTime
        .xml_sngSteeringBiasOffsetCorrection = sngSteeringBiasOffsetCorrection
        .xml_sngDistanceCorrectionCoeff_x0 = sngDistanceCorrectionCoeff_x0
        .xml_sngDistanceCorrectionCoeff_x1 = sngDistanceCorrectionCoeff_x1
        .xml_sngDistanceCorrectionCoeff_x2 = sngDistanceCorrectionCoeff_x2
        .xml_sngBotLinearAcceleration = sngBotLinearAcceleration_cmps2
        .xml_sngBotLinearVelocity = sngBotLinearVelocity_cmps
        .xml_sngBotAngularVelocity = sngBotAngularVelocity_dps
        .xml_sngBotAngularAcceleration = sngBotAngularAcceleration_dps2
        .xml_sngBotWheelSeparation = sngBotWheelSeparation_cm
        .xml_sngPenToBotCenter_mm = sngPenToBotCenter_mm
        .xml_sngCurveCompensation = sngCurveCompensation
        .xml_intPowerMoving = intPowerMoving
        .xml_intPowerStopped = intPowerStopped
        .xml_strApiPassword = strApiPassword
        .xml_intAPI1Port = intAPI1Port
        .xml_intAPI2Port = intAPI2Port
        ' The name is read from the port object, not from strBotComName, so the file records
        ' whatever name the port currently carries.
        .xml_strBotComName = comBot.PortName
        .xml_strBotIpAddr = strBotIpAddr
        .xml_strGBot825SNR = strGBot825SNR
        .xml_strGBot825SNL = strGBot825SNL
        .xml_strSerialNumber = strSerialNumber
        .xml_strFaceSubscriptionKey = strFaceSubscriptionKey
        .xml_strVisionSubscriptionKey = strVisionSubscriptionKey
        .xml_strFaceEndPoint = strFaceEndPoint
        .xml_strVisionEndPoint = strVisionEndPoint
        ' Math.Max puts a floor of 0.1 under the diameter before saving. A value of 0 is saved as
        ' 0.1, and 12.5 is saved unchanged. LoadSettings applies the same floor on the way in.
        .xml_sngBotDiameter = CSng(Math.Max(sngBotDiameter_i, 0.1))
        .xml_sngArmShoulderFlexFactor = frmArm.sngArmShoulderFlexFactor
        .xml_sngArmElbowFlexFactor = frmArm.sngArmElbowFlexFactor
        .xml_sngCameraOffset = sngCameraOffset
        .xml_sngCameraFOV = sngCameraFOV
        .xml_sngCameraOffsetDegrees = sngCameraOffsetDegrees
        .xml_ticCameraResolution = ticCameraResolution
        .xml_sngZoom = sngZoom
        .xml_sngCcDelayS = sngCcDelayS
        .xml_tbpBotPose = tbpBotPose
        ' Assigning the property runs its setter. The setter copies elements one by one into the
        ' instance's own preallocated array instead of keeping this reference.
        .xml_tlmLandMarkArray = tlmLandMarkArray
        .xml_taoObjectArray = frmArm.taoObjectArray
        .xml_boolSimulatedMovement = boolSimulatedMovement
        ' Taken from the Checked state of the main form's menu item, so the main form must already
        ' exist when saving.
        .xml_boolUseBotIpAddr = frmTorreRioTop.frmMain.mnuIPAddress.Checked
        .xml_mnuEnableRcc = boolEnableRcc
        .xml_mnuEnableArm = frmArm.boolEnableArm
        .xml_boolEnableCoolDown = frmArm.boolEnableCoolDown
        .xml_mnuEnable4ServoShoulder = frmArm.boolEnable4ServoShoulder
        .xml_mnuboolEnableFaceRecognition = boolEnableFaceRecognition
        .xml_mnuboolEnableAzure = boolEnableAzure
        .xml_mnuboolEnableVideo = boolEnableVideo
        .xml_boolViewLM = boolViewLM
        .xml_boolViewDebug = boolViewDebug
        .xml_boolMute = boolMute
        .xml_boolTiltDetectEnable = boolTiltDetectEnable
        .xml_boolLogFileEnable = boolLogFileEnable
        .xml_boolHeroSelected = boolHeroSelected
        .xml_boolER1Selected = boolER1Selected
        .xml_boolGBotSelected = boolGBotSelected
        .xml_boolVectorSelected = boolVectorSelected
        .xml_boolSwapWheels = boolSwapWheels
        .xml_boolCarpetCompensation = boolCarpetCompensation
        .xml_boolEnableBumperSwitches_ER1 = boolEnableBumperSwitches_ER1
        .xml_boolPatrolMode = boolPatrolMode
        .xml_tmcPatrolDestination = tmcPatrolDestination
        .xml_intPatrolInterval_min = intPatrolInterval_min
        .xml_intVideoSource = intVideoSource
        .xml_intShoulderToElbow_mm = frmArm.intShoulderToElbow_mm
        .xml_intElbowToWristR_mm = frmArm.intElbowToWristR_mm
        .xml_intWristToGripperEnd_mm = frmArm.intWristToGripperEnd_mm
        .xml_intShoulderBaseY_mm = frmArm.intShoulderBaseY_mm
        .xml_intShoulderBaseZ_mm = frmArm.intShoulderBaseZ_mm
        .xml_intGripperRangeDegrees = frmArm.intGripperRangeDegrees
        .xml_intCameraY_mm = intCameraY_mm
        .xml_intCameraZ_mm = intCameraZ_mm
        .xml_intCameraTiltAngle = intCameraTiltAngle
        .xml_intArmComPort = frmArm.intArmComPort
      End With
      ' Serializes the filled instance. Exceptions from the file or the serializer surface in the
      ' Catch below.
      SettingInstance.SaveSettingsXml(strFileName)
      Exit Sub

    Catch excError As Exception

      ' Logs the elapsed time and the full exception text. The exception is not rethrown.
      frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in SaveSettings " & excError.ToString)

    End Try
  End Sub

  '==============================================================================================
  Public Sub LoadSettings(ByVal strFileName As String)
    '''  Purpose:  Load application settings from file strFileName.

    Dim SettingInstance As BotSettings

    ' If the file is missing or unreadable, LoadSettingsXml throws before any global is touched. A
    ' failure further down leaves every earlier assignment in place and skips the rest.
    Try
      SettingInstance = BotSettings.LoadSettingsXml(strFileName)

      boolDockBackIn = SettingInstance.xml_boolDockBackIn
      tmcDock = SettingInstance.xml_tmcDock
      intDockOrientation = SettingInstance.xml_intDockOrientation
      intDockTriggerPC = SettingInstance.xml_intDockTriggerPC
      sngDockTriggerBot = SettingInstance.xml_sngDockTriggerBot
      intSettingsVersion = SettingInstance.xml_intSettingsVersion
      sngScanFOV = SettingInstance.xml_sngScanFOV
      ' XmlSerializer leaves an absent element at 0, so a missing or zero field of view becomes
      ' 58.5.
      If sngScanFOV = 0 Then sngScanFOV = 58.5
      sngScannerCalibrate = SettingInstance.xml_sngScannerCalibrate
      ' A zero calibration factor, whether missing or stored, is replaced with 1.
      If sngScannerCalibrate = 0 Then sngScannerCalibrate = 1
      sngScannerCurveAdjust = SettingInstance.xml_sngScannerCurveAdjust
      intScanOffsetDegrees = SettingInstance.xml_intScanOffsetDegrees
      tmcScanVectorOffset = SettingInstance.xml_tmcScanVectorOffset
      intDefaultElevation = SettingInstance.xml_intDefaultElevation
      sngLocalizationTime = SettingInstance.xml_sngLocalizationTime
      ' CInt rounds to the nearest integer, with halves going to the even neighbour. So 2.5
      ' becomes 2, 3.5 becomes 4, and -1.4 becomes -1. Option Strict Off lets that integer be
      ' stored back into the Single without an explicit conversion.
      sngSteeringBiasOffsetCorrection = CInt(SettingInstance.xml_sngSteeringBiasOffsetCorrection)
      ' Only the linear form, with x0 = 0, x1 non-zero and x2 = 0, is accepted, and then only x1
      ' is copied. For example, 0, 1.02, 0 sets x1 to 1.02, while 0.5, 1.02, 0 or an all-zero file
      ' resets the three coefficients to 0, 1, 0. In the accepted case, x0 and x2 keep whatever
      ' values they already held.
      If SettingInstance.xml_sngDistanceCorrectionCoeff_x0 = 0 And SettingInstance.xml_sngDistanceCorrectionCoeff_x1 <> 0 And SettingInstance.xml_sngDistanceCorrectionCoeff_x2 = 0 Then
        sngDistanceCorrectionCoeff_x1 = SettingInstance.xml_sngDistanceCorrectionCoeff_x1
      Else
        sngDistanceCorrectionCoeff_x0 = 0
        sngDistanceCorrectionCoeff_x1 = 1
        sngDistanceCorrectionCoeff_x2 = 0
      End If
      sngBotLinearAcceleration_cmps2 = SettingInstance.xml_sngBotLinearAcceleration
      ' Non-positive accelerations become 1. The maximum is copied after this clamp, so a stored
      ' -3 gives both the acceleration and its maximum a value of 1.
      If sngBotLinearAcceleration_cmps2 <= 0 Then sngBotLinearAcceleration_cmps2 = 1
      sngBotLinearAccelerationMax_cmps2 = sngBotLinearAcceleration_cmps2
      sngBotLinearVelocity_cmps = SettingInstance.xml_sngBotLinearVelocity
      ' Velocities get no clamp. Each maximum simply equals the loaded value, including 0.
      sngBotLinearVelocityMax_cmps = sngBotLinearVelocity_cmps
      sngBotAngularVelocity_dps = SettingInstance.xml_sngBotAngularVelocity
      sngBotAngularVelocityMax_dps = SettingInstance.xml_sngBotAngularVelocity
      sngBotAngularAcceleration_dps2 = SettingInstance.xml_sngBotAngularAcceleration
      If sngBotAngularAcceleration_dps2 <= 0 Then sngBotAngularAcceleration_dps2 = 1
      sngBotWheelSeparation_cm = SettingInstance.xml_sngBotWheelSeparation
      ' Non-positive geometry values fall back to fixed defaults: wheel separation 38,
      ' pen-to-centre 61, curve compensation 1.06.
      If sngBotWheelSeparation_cm <= 0 Then sngBotWheelSeparation_cm = 38
      sngPenToBotCenter_mm = SettingInstance.xml_sngPenToBotCenter_mm
      If sngPenToBotCenter_mm <= 0 Then sngPenToBotCenter_mm = 61
      sngCurveCompensation = SettingInstance.xml_sngCurveCompensation
      If sngCurveCompensation <= 0 Then sngCurveCompensation = 1.06F
      intPowerMoving = SettingInstance.xml_intPowerMoving
      ' Only an exact 0 triggers the default of 80, so a negative stored power is kept.
      ' intPowerStopped has no default at all.
      If intPowerMoving = 0 Then intPowerMoving = 80
      intPowerStopped = SettingInstance.xml_intPowerStopped
      strApiPassword = SettingInstance.xml_strApiPassword
      ' 0 (element missing) keeps the default port
      If SettingInstance.xml_intAPI1Port > 0 Then intAPI1Port = SettingInstance.xml_intAPI1Port
      If SettingInstance.xml_intAPI2Port > 0 Then intAPI2Port = SettingInstance.xml_intAPI2Port
      strBotComName = SettingInstance.xml_strBotComName
      strBotIpAddr = SettingInstance.xml_strBotIpAddr
      ' Setting the port name can throw for an unusable name. The remaining settings would then
      ' not be loaded.
      comBot.PortName = strBotComName
      strGBot825SNR = SettingInstance.xml_strGBot825SNR
      strGBot825SNL = SettingInstance.xml_strGBot825SNL
      strSerialNumber = SettingInstance.xml_strSerialNumber
      strFaceSubscriptionKey = SettingInstance.xml_strFaceSubscriptionKey
      strVisionSubscriptionKey = SettingInstance.xml_strVisionSubscriptionKey
      strFaceEndPoint = SettingInstance.xml_strFaceEndPoint
      strVisionEndPoint = SettingInstance.xml_strVisionEndPoint
      ' Applies the same 0.1 floor as SaveSettings, so a zero or negative diameter loads as 0.1.
      sngBotDiameter_i = CSng(Math.Max(SettingInstance.xml_sngBotDiameter, 0.1))
      frmArm.sngArmShoulderFlexFactor = SettingInstance.xml_sngArmShoulderFlexFactor
      frmArm.sngArmElbowFlexFactor = SettingInstance.xml_sngArmElbowFlexFactor
      sngCameraOffset = SettingInstance.xml_sngCameraOffset
      sngCameraFOV = SettingInstance.xml_sngCameraFOV
      sngCameraOffsetDegrees = SettingInstance.xml_sngCameraOffsetDegrees
      ticCameraResolution = SettingInstance.xml_ticCameraResolution
      sngZoom = SettingInstance.xml_sngZoom
      sngCcDelayS = SettingInstance.xml_sngCcDelayS
      ' boolGBotSelected is tested before it is loaded from the file further down, so this uses
      ' the value held before the call. For example, a zero delay with that flag True becomes 0.5.
      ' The next line then leaves 0.5 alone because it is no longer zero.
      If sngCcDelayS = 0 And boolGBotSelected Then sngCcDelayS = 0.5
      ' Any delay still zero after the previous line gets the general fallback of 0.3.
      If sngCcDelayS = 0 Then sngCcDelayS = 0.3
      tbpBotPose = SettingInstance.xml_tbpBotPose
      ' The global receives the instance's backing array itself, the one preallocated in
      ' BotSettings, not a separate copy.
      tlmLandMarkArray = SettingInstance.xml_tlmLandMarkArray

      ' As with landmarks, the arm form now shares the deserialized instance's backing array.
      frmArm.taoObjectArray = SettingInstance.xml_taoObjectArray
      For ivcnt As Integer = 0 To UBound(frmArm.taoObjectArray)
        ' For an Integer, comparing with Nothing is comparing with 0. A stored intGripOffset_mm of
        ' 25 therefore becomes the Z offset 25, while 0 leaves the Z offset as loaded. Files
        ' written by SaveSettings always carry 0 here.
        If frmArm.taoObjectArray(ivcnt).intGripOffset_mm <> Nothing Then frmArm.taoObjectArray(ivcnt).intGripOffsetZ_mm = frmArm.taoObjectArray(ivcnt).intGripOffset_mm
      Next
      boolSimulatedMovement = SettingInstance.xml_boolSimulatedMovement
      ' Writes straight into the main form's menu item, so that form must exist before loading.
      frmTorreRioTop.frmMain.mnuIPAddress.Checked = SettingInstance.xml_boolUseBotIpAddr
      boolEnableRcc = SettingInstance.xml_mnuEnableRcc
      frmArm.boolEnableArm = SettingInstance.xml_mnuEnableArm
      frmArm.boolEnableCoolDown = SettingInstance.xml_boolEnableCoolDown
      frmArm.boolEnable4ServoShoulder = SettingInstance.xml_mnuEnable4ServoShoulder
      boolEnableFaceRecognition = SettingInstance.xml_mnuboolEnableFaceRecognition
      boolEnableAzure = SettingInstance.xml_mnuboolEnableAzure
      boolEnableVideo = SettingInstance.xml_mnuboolEnableVideo
      boolViewLM = SettingInstance.xml_boolViewLM
      boolViewDebug = SettingInstance.xml_boolViewDebug
      boolMute = SettingInstance.xml_boolMute
      boolTiltDetectEnable = SettingInstance.xml_boolTiltDetectEnable
      boolLogFileEnable = SettingInstance.xml_boolLogFileEnable
      boolHeroSelected = SettingInstance.xml_boolHeroSelected
      boolER1Selected = SettingInstance.xml_boolER1Selected
      boolGBotSelected = SettingInstance.xml_boolGBotSelected
      boolVectorSelected = SettingInstance.xml_boolVectorSelected
      boolSwapWheels = SettingInstance.xml_boolSwapWheels
      boolCarpetCompensation = SettingInstance.xml_boolCarpetCompensation
      boolEnableBumperSwitches_ER1 = SettingInstance.xml_boolEnableBumperSwitches_ER1
      boolPatrolMode = SettingInstance.xml_boolPatrolMode
      tmcPatrolDestination = SettingInstance.xml_tmcPatrolDestination
      intPatrolInterval_min = SettingInstance.xml_intPatrolInterval_min
      intVideoSource = SettingInstance.xml_intVideoSource
      frmArm.intShoulderToElbow_mm = SettingInstance.xml_intShoulderToElbow_mm
      ' Arm link lengths and gripper range fall back to 175, 67, 140 and 75 when they are zero.
      ' Shoulder base and camera position values are taken as stored, zero included.
      If frmArm.intShoulderToElbow_mm = 0 Then frmArm.intShoulderToElbow_mm = 175
      frmArm.intElbowToWristR_mm = SettingInstance.xml_intElbowToWristR_mm
      If frmArm.intElbowToWristR_mm = 0 Then frmArm.intElbowToWristR_mm = 67
      frmArm.intWristToGripperEnd_mm = SettingInstance.xml_intWristToGripperEnd_mm
      If frmArm.intWristToGripperEnd_mm = 0 Then frmArm.intWristToGripperEnd_mm = 140
      frmArm.intShoulderBaseY_mm = SettingInstance.xml_intShoulderBaseY_mm
      frmArm.intShoulderBaseZ_mm = SettingInstance.xml_intShoulderBaseZ_mm
      frmArm.intGripperRangeDegrees = SettingInstance.xml_intGripperRangeDegrees
      If frmArm.intGripperRangeDegrees = 0 Then frmArm.intGripperRangeDegrees = 75
      intCameraY_mm = SettingInstance.xml_intCameraY_mm
      intCameraZ_mm = SettingInstance.xml_intCameraZ_mm
      intCameraTiltAngle = SettingInstance.xml_intCameraTiltAngle
      frmArm.intArmComPort = SettingInstance.xml_intArmComPort
      Exit Sub

    Catch excError As Exception

      frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in LoadSettings " & excError.ToString)

    End Try
  End Sub

  '==============================================================================================
  Public Class BotSettings
    ''' <summary>
    ''' Upper bound 128 gives 129 slots. The getter returns this array, so serialization writes
    ''' every slot, filled or not.
    ''' </summary>
    Private _xml_tlmLandMarkArray As typeLandMark() = New typeLandMark(128) {}
    ''' <summary>
    ''' Upper bound 32 gives 33 slots for arm objects.
    ''' </summary>
    Private _xml_taoObjectArray As frmArm.typeArmObject() = New frmArm.typeArmObject(32) {}

    ''' <summary>
    ''' XmlSerializer names each element after its property. Renaming a property makes older files
    ''' lose that value, which then loads as 0, False or Nothing and falls into the defaults in
    ''' LoadSettings.
    ''' </summary>
    Public Property xml_tmcDock As typeMapCoordinate
    Public Property xml_boolDockBackIn As Boolean
    Public Property xml_intDockOrientation As Integer
    Public Property xml_intDockTriggerPC As Integer
    Public Property xml_sngDockTriggerBot As Single
    Public Property xml_intSettingsVersion As Integer
    Public Property xml_sngScanFOV As Single
    Public Property xml_sngScannerCalibrate As Single
    Public Property xml_sngScannerCurveAdjust As Single
    ''' <summary>
    ''' Declared Short, which is why SaveSettings converts with CShort.
    ''' </summary>
    Public Property xml_intScanOffsetDegrees As Short
    Public Property xml_tmcScanVectorOffset As typeMapCoordinate
    Public Property xml_intDefaultElevation As Integer
    Public Property xml_sngLocalizationTime As Single
    Public Property xml_sngSteeringBiasOffsetCorrection As Single
    Public Property xml_sngDistanceCorrectionCoeff_x0 As Single
    Public Property xml_sngDistanceCorrectionCoeff_x1 As Single
    Public Property xml_sngDistanceCorrectionCoeff_x2 As Single
    Public Property xml_sngBotLinearAcceleration As Single
    Public Property xml_sngBotLinearVelocity As Single
    Public Property xml_sngBotAngularVelocity As Single
    Public Property xml_sngBotAngularAcceleration As Single
    Public Property xml_sngBotWheelSeparation As Single
    Public Property xml_sngPenToBotCenter_mm As Single
    Public Property xml_sngCurveCompensation As Single
    Public Property xml_intPowerMoving As Integer
    Public Property xml_intPowerStopped As Integer
    Public Property xml_strApiPassword As String
    Public Property xml_intAPI1Port As Integer
    Public Property xml_intAPI2Port As Integer
    Public Property xml_strBotComName As String
    Public Property xml_strBotIpAddr As String
    Public Property xml_strGBot825SNR As String
    Public Property xml_strGBot825SNL As String
    Public Property xml_strSerialNumber As String
    Public Property xml_strFaceSubscriptionKey As String
    Public Property xml_strVisionSubscriptionKey As String
    Public Property xml_strFaceEndPoint As String
    Public Property xml_strVisionEndPoint As String
    Public Property xml_sngArmShoulderFlexFactor As Single
    Public Property xml_sngArmElbowFlexFactor As Single
    Public Property xml_sngCameraOffset As Single
    Public Property xml_sngBotDiameter As Single
    Public Property xml_sngCameraFOV As Single
    Public Property xml_sngCameraOffsetDegrees As Single
    Public Property xml_ticCameraResolution As typeImageCoordinate
    Public Property xml_sngZoom As Single
    Public Property xml_sngCcDelayS As Single
    Public Property xml_tbpBotPose As typeBotPose
    ''' <summary>
    ''' Each assignment copies into the fixed backing array rather than replacing it.
    ''' </summary>
    Public Property xml_tlmLandMarkArray As typeLandMark()
      Get
        Return _xml_tlmLandMarkArray
      End Get
      Set(value As typeLandMark())
        ' The loop bound comes from the module-level tlmLandMarkArray, not from value, so value
        ' needs at least that many elements.
        For ivcnt As Integer = 0 To UBound(tlmLandMarkArray)
          _xml_tlmLandMarkArray(ivcnt) = value(ivcnt)
        Next
      End Set
    End Property
    ''' <summary>
    ''' Same copy-into-backing-array rule as the landmark property.
    ''' </summary>
    Public Property xml_taoObjectArray As frmArm.typeArmObject()
      Get
        Return _xml_taoObjectArray
      End Get
      Set(value As frmArm.typeArmObject())
        ' Bounded by the arm form's current array, not by value, so both arrays must be at least
        ' that long.
        For ivcnt As Integer = 0 To UBound(frmArm.taoObjectArray)
          _xml_taoObjectArray(ivcnt) = value(ivcnt)
        Next
      End Set
    End Property
    Public Property xml_boolSimulatedMovement As Boolean
    Public Property xml_boolUseBotIpAddr As Boolean
    Public Property xml_mnuEnableRcc As Boolean
    Public Property xml_mnuEnableArm As Boolean
    Public Property xml_boolEnableCoolDown As Boolean
    Public Property xml_mnuEnable4ServoShoulder As Boolean
    Public Property xml_mnuboolEnableFaceRecognition As Boolean
    Public Property xml_mnuboolEnableAzure As Boolean
    Public Property xml_mnuboolEnableVideo As Boolean
    Public Property xml_boolViewLM As Boolean
    Public Property xml_boolViewDebug As Boolean
    Public Property xml_boolMute As Boolean
    Public Property xml_boolTiltDetectEnable As Boolean
    Public Property xml_boolLogFileEnable As Boolean
    Public Property xml_boolHeroSelected As Boolean
    Public Property xml_boolER1Selected As Boolean
    Public Property xml_boolGBotSelected As Boolean
    Public Property xml_boolVectorSelected As Boolean
    Public Property xml_boolSwapWheels As Boolean
    Public Property xml_boolCarpetCompensation As Boolean
    Public Property xml_boolEnableBumperSwitches_ER1 As Boolean
    Public Property xml_boolPatrolMode As Boolean
    Public Property xml_tmcPatrolDestination As typeMapCoordinate
    Public Property xml_intPatrolInterval_min As Integer
    Public Property xml_intVideoSource As Integer
    Public Property xml_intShoulderToElbow_mm As Integer
    Public Property xml_intElbowToWristR_mm As Integer
    Public Property xml_intWristToGripperEnd_mm As Integer
    Public Property xml_intShoulderBaseY_mm As Integer
    Public Property xml_intShoulderBaseZ_mm As Integer
    Public Property xml_intGripperRangeDegrees As Integer
    Public Property xml_intCameraY_mm As Integer
    Public Property xml_intCameraZ_mm As Integer
    Public Property xml_intCameraTiltAngle As Integer
    Public Property xml_intArmComPort As Integer
    Public Sub New()
      ' Empty set for XML serialization
    End Sub
    ''' <summary>
    ''' The arguments are written directly into the module-level and arm-form state, not into this
    ''' instance's properties, which keep their defaults. Its rules differ from LoadSettings: most
    ''' zero values get no default, and an empty password keeps the current one. boolSlamMode is
    ''' always cleared, and a separate geometry default applies.
    ''' </summary>
    Public Sub New(
        ByVal _xml_tmcDock As typeMapCoordinate,
        ByVal _xml_boolDockBackIn As Boolean,
        ByVal _xml_intDockOrientation As Integer,
        ByVal _xml_intDockTriggerPC As Integer,
        ByVal _xml_sngDockTriggerBot As Single,
        ByVal _xml_intSettingsVersion As Integer,
        ByVal _xml_sngScanFOV As Single,
        ByVal _xml_sngScannerCalibrate As Single,
        ByVal _xml_sngScannerCurveAdjust As Single,
        ByVal _xml_intScanOffsetDegrees As Short,
        ByVal _xml_tmcScanVectorOffset As typeMapCoordinate,
        ByVal _xml_intDefaultElevation As Integer,
        ByVal _xml_sngLocalizationTime As Single,
        ByVal _xml_sngSteeringBiasOffsetCorrection As Single,
        ByVal _xml_sngDistanceCorrectionCoeff_x0 As Single,
        ByVal _xml_sngDistanceCorrectionCoeff_x1 As Single,
        ByVal _xml_sngDistanceCorrectionCoeff_x2 As Single,
        ByVal _xml_sngBotLinearAcceleration As Single,
        ByVal _xml_sngBotLinearVelocity As Single,
        ByVal _xml_sngBotAngularVelocity As Single,
        ByVal _xml_sngBotAngularAcceleration As Single,
        ByVal _xml_sngBotWheelSeparation As Single,
        ByVal _xml_sngPenToBotCenter_mm As Single,
        ByVal _xml_sngCurveCompensation As Single,
        ByVal _xml_intPowerMoving As Integer,
        ByVal _xml_intPowerStopped As Integer,
        ByVal _xml_strApiPassword As String,
        ByVal _xml_strBotComName As String,
        ByVal _xml_strBotIpAddr As String,
        ByVal _xml_strGBot825SNR As String,
        ByVal _xml_strGBot825SNL As String,
        ByVal _xml_strSerialNumber As String,
        ByVal _xml_strFaceSubscriptionKey As String,
        ByVal _xml_strVisionSubscriptionKey As String,
        ByVal _xml_strFaceEndPoint As String,
        ByVal _xml_strVisionEndPoint As String,
        ByVal _xml_sngBotDiameter As Single,
        ByVal _xml_sngArmShoulderFlexFactor As Single,
        ByVal _xml_sngArmElbowFlexFactor As Single,
        ByVal _xml_sngCameraOffset As Single,
        ByVal _xml_sngCameraFOV As Single,
        ByVal _xml_sngCameraOffsetDegrees As Single,
        ByVal _xml_ticCameraResolution As typeImageCoordinate,
        ByVal _xml_sngZoom As Single,
        ByVal _xml_sngCcDelayS As Single,
        ByVal _xml_tbpBotPose As typeBotPose,
        ByVal _xml_tlmLandMarkArray As typeLandMark(),
        ByVal _xml_taoObjectArray As frmArm.typeArmObject(),
        ByVal _xml_boolSimulatedMovement As Boolean,
        ByVal _xml_boolUseBotIpAddr As Boolean,
        ByVal _xml_mnuEnableRcc As Boolean,
        ByVal _xml_mnuEnableArm As Boolean,
        ByVal _xml_boolEnableCoolDown As Boolean,
        ByVal _xml_mnuEnable4ServoShoulder As Boolean,
        ByVal _xml_mnuboolEnableFaceRecognition As Boolean,
        ByVal _xml_mnuboolEnableAzure As Boolean,
        ByVal _xml_mnuboolEnableVideo As Boolean,
        ByVal _xml_boolViewLM As Boolean,
        ByVal _xml_boolViewDebug As Boolean,
        ByVal _xml_boolMute As Boolean,
        ByVal _xml_boolTiltDetectEnable As Boolean,
        ByVal _xml_boolLogFileEnable As Boolean,
        ByVal _xml_boolHeroSelected As Boolean,
        ByVal _xml_boolER1Selected As Boolean,
        ByVal _xml_boolGBotSelected As Boolean,
        ByVal _xml_boolVectorSelected As Boolean,
        ByVal _xml_boolSwapWheels As Boolean,
        ByVal _xml_boolCarpetCompensation As Boolean,
        ByVal _xml_boolEnableBumperSwitches_ER1 As Boolean,
        ByVal _xml_boolPatrolMode As Boolean,
        ByVal _xml_tmcPatrolDestination As typeMapCoordinate,
        ByVal _xml_intPatrolInterval_min As Integer,
        ByVal _xml_intVideoSource As Integer,
        ByVal _xml_intShoulderToElbow_mm As Integer,
        ByVal _xml_intElbowToWristR_mm As Integer,
        ByVal _xml_intWristToGripperEnd_mm As Integer,
        ByVal _xml_intShoulderBaseY_mm As Integer,
        ByVal _xml_intShoulderBaseZ_mm As Integer,
        ByVal _xml_intGripperRangeDegrees As Integer,
        ByVal _xml_intCameraY_mm As Integer,
        ByVal _xml_intCameraZ_mm As Integer,
        ByVal _xml_intCameraTiltAngle As Integer,
        ByVal _xml_intArmComPort As Integer
        )
      Try

        ' Apply the given settings to operational parameters
        tmcDock = _xml_tmcDock
        boolDockBackIn = _xml_boolDockBackIn
        intDockOrientation = _xml_intDockOrientation
        intDockTriggerPC = _xml_intDockTriggerPC
        sngDockTriggerBot = _xml_sngDockTriggerBot
        intSettingsVersion = _xml_intSettingsVersion
        sngScanFOV = _xml_sngScanFOV
        sngScannerCalibrate = _xml_sngScannerCalibrate
        sngScannerCurveAdjust = _xml_sngScannerCurveAdjust
        intScanOffsetDegrees = _xml_intScanOffsetDegrees
        tmcScanVectorOffset = _xml_tmcScanVectorOffset
        intDefaultElevation = _xml_intDefaultElevation
        sngLocalizationTime = _xml_sngLocalizationTime
        ' Rounds to an integer the same way as in LoadSettings.
        sngSteeringBiasOffsetCorrection = CInt(_xml_sngSteeringBiasOffsetCorrection)
        ' Same acceptance rule for the coefficients as in LoadSettings: only 0, non-zero, 0 keeps
        ' x1.
        If _xml_sngDistanceCorrectionCoeff_x0 = 0 And _xml_sngDistanceCorrectionCoeff_x1 <> 0 And _xml_sngDistanceCorrectionCoeff_x2 = 0 Then
          sngDistanceCorrectionCoeff_x1 = _xml_sngDistanceCorrectionCoeff_x1
        Else
          sngDistanceCorrectionCoeff_x0 = 0
          sngDistanceCorrectionCoeff_x1 = 1
          sngDistanceCorrectionCoeff_x2 = 0
        End If
        ' These values are not clamped here, and the linear maximum fields are not set. Only the
        ' angular maximum follows its argument.
        sngBotLinearAcceleration_cmps2 = _xml_sngBotLinearAcceleration
        sngBotLinearVelocity_cmps = _xml_sngBotLinearVelocity
        sngBotAngularVelocity_dps = _xml_sngBotAngularVelocity
        sngBotAngularVelocityMax_dps = _xml_sngBotAngularVelocity
        sngBotAngularAcceleration_dps2 = _xml_sngBotAngularAcceleration
        sngBotWheelSeparation_cm = _xml_sngBotWheelSeparation
        sngPenToBotCenter_mm = _xml_sngPenToBotCenter_mm
        sngCurveCompensation = _xml_sngCurveCompensation
        intPowerMoving = _xml_intPowerMoving
        intPowerStopped = _xml_intPowerStopped
        ' An empty password argument leaves the current password unchanged.
        If _xml_strApiPassword <> "" Then strApiPassword = _xml_strApiPassword
        strBotComName = _xml_strBotComName
        strBotIpAddr = _xml_strBotIpAddr
        comBot.PortName = strBotComName
        strGBot825SNR = _xml_strGBot825SNR
        strGBot825SNL = _xml_strGBot825SNL
        strSerialNumber = _xml_strSerialNumber
        strFaceSubscriptionKey = _xml_strFaceSubscriptionKey
        strVisionSubscriptionKey = _xml_strVisionSubscriptionKey
        strFaceEndPoint = _xml_strFaceEndPoint
        strVisionEndPoint = _xml_strVisionEndPoint
        sngBotDiameter_i = _xml_sngBotDiameter
        frmArm.sngArmShoulderFlexFactor = _xml_sngArmShoulderFlexFactor
        frmArm.sngArmElbowFlexFactor = _xml_sngArmElbowFlexFactor
        sngCameraOffset = _xml_sngCameraOffset
        sngCameraFOV = _xml_sngCameraFOV
        sngCameraOffsetDegrees = _xml_sngCameraOffsetDegrees
        ticCameraResolution = _xml_ticCameraResolution
        sngZoom = _xml_sngZoom
        sngCcDelayS = _xml_sngCcDelayS
        tbpBotPose = _xml_tbpBotPose
        ' Assigns the caller's arrays by reference, without the element copy the properties
        ' perform.
        tlmLandMarkArray = _xml_tlmLandMarkArray
        frmArm.taoObjectArray = _xml_taoObjectArray
        boolSimulatedMovement = _xml_boolSimulatedMovement
        frmTorreRioTop.frmMain.mnuIPAddress.Checked = _xml_boolUseBotIpAddr
        boolEnableRcc = _xml_mnuEnableRcc
        frmArm.boolEnableArm = _xml_mnuEnableArm
        frmArm.boolEnableCoolDown = _xml_boolEnableCoolDown
        frmArm.boolEnable4ServoShoulder = _xml_mnuEnable4ServoShoulder
        boolEnableFaceRecognition = _xml_mnuboolEnableFaceRecognition
        boolEnableAzure = _xml_mnuboolEnableAzure
        boolEnableVideo = _xml_mnuboolEnableVideo
        boolViewLM = _xml_boolViewLM
        boolViewDebug = _xml_boolViewDebug
        ' SLAM mode is switched off whatever the arguments say.
        boolSlamMode = False
        boolMute = _xml_boolMute
        boolTiltDetectEnable = _xml_boolTiltDetectEnable
        boolLogFileEnable = _xml_boolLogFileEnable
        boolHeroSelected = _xml_boolHeroSelected
        boolER1Selected = _xml_boolER1Selected
        boolGBotSelected = _xml_boolGBotSelected
        boolVectorSelected = _xml_boolVectorSelected
        boolSwapWheels = _xml_boolSwapWheels
        boolCarpetCompensation = _xml_boolCarpetCompensation
        boolEnableBumperSwitches_ER1 = _xml_boolEnableBumperSwitches_ER1
        boolPatrolMode = _xml_boolPatrolMode
        tmcPatrolDestination = _xml_tmcPatrolDestination
        intPatrolInterval_min = _xml_intPatrolInterval_min
        intVideoSource = _xml_intVideoSource
        frmArm.intShoulderToElbow_mm = _xml_intShoulderToElbow_mm
        frmArm.intElbowToWristR_mm = _xml_intElbowToWristR_mm
        frmArm.intWristToGripperEnd_mm = _xml_intWristToGripperEnd_mm
        frmArm.intShoulderBaseY_mm = _xml_intShoulderBaseY_mm
        frmArm.intShoulderBaseZ_mm = _xml_intShoulderBaseZ_mm
        frmArm.intGripperRangeDegrees = _xml_intGripperRangeDegrees
        intCameraY_mm = _xml_intCameraY_mm
        intCameraZ_mm = _xml_intCameraZ_mm
        intCameraTiltAngle = _xml_intCameraTiltAngle
        ' Defaults apply only when all five base and camera values are zero. Then they become 50,
        ' 355, 0, 55 and -10. If any one of them is non-zero, for example a tilt of -5, all five
        ' are kept as given.
        If frmArm.intShoulderBaseY_mm = 0 And frmArm.intShoulderBaseZ_mm = 0 And intCameraY_mm = 0 And intCameraZ_mm = 0 And intCameraTiltAngle = 0 Then
          frmArm.intShoulderBaseY_mm = 50
          frmArm.intShoulderBaseZ_mm = 355
          intCameraY_mm = 0
          intCameraZ_mm = 55
          intCameraTiltAngle = -10
        End If
        frmArm.intArmComPort = _xml_intArmComPort
      Catch excError As System.Exception
        ' Logs without the exception text. Assignments made before the failure remain.
        frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in New")
      End Try
    End Sub
    ''' <summary>
    ''' Writes this object's public read/write properties as XML. FileMode.Create creates the file
    ''' or truncates an existing one. Errors propagate to the caller, and Using closes the stream
    ''' either way.
    ''' </summary>
    Public Sub SaveSettingsXml(path As String)
      ' On Error Resume Next
      Dim ser As XmlSerializer = New XmlSerializer(Me.GetType())
      Using strm As FileStream = New FileStream(path, FileMode.Create)
        ser.Serialize(strm, Me)
      End Using
    End Sub
    ''' <summary>
    ''' FileMode.Open throws if the file does not exist, and Deserialize throws on malformed XML.
    ''' Both propagate to LoadSettings. The serializer builds the result through the parameterless
    ''' constructor and then sets each property it finds.
    ''' </summary>
    Shared Function LoadSettingsXml(path As String) As BotSettings
      ' On Error Resume Next
      Dim ret As BotSettings
      Dim ser As XmlSerializer = New XmlSerializer(GetType(BotSettings))
      Using strm As FileStream = New FileStream(path, FileMode.Open)
        ret = CType(ser.Deserialize(strm), BotSettings)
      End Using
      ' Properties absent from the file keep their default values, and LoadSettings treats those
      ' as missing.
      Return ret
    End Function
  End Class
End Module
