' Declares the arm form's shared state: servo instruction codes, error bits, communication result
' codes, register addresses and servo IDs, plus the arm's segment lengths and many Shared request
' and busy flags. No method here reads or writes these values; the constructor only builds the
' form, and the field initializers run before it does. Fields marked Shared exist once for the
' whole program, so any code can reach them through the class name, and every form instance sees
' the same values.
Imports System.IO.Ports
Imports System.Threading
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmArm
    Inherits System.Windows.Forms.Form

    Private boolArmApiBusy As Boolean = False
    Public Const MAXNUM_TXPARAM = (150)
    Public Const MAXNUM_RXPARAM = (60)
    Public Const BROADCAST_ID = (254)
    ''' <summary>
    ''' Instruction codes run 1 through 6 in sequence; only the sync-write code, 131, sits outside
    ''' that range.
    ''' </summary>
    Public Const INST_PING = (1)
    Public Const INST_READ = (2)
    Public Const INST_WRITE = (3)
    Public Const INST_REG_WRITE = (4)
    Public Const INST_ACTION = (5)
    Public Const INST_RESET = (6)
    Public Const INST_SYNC_WRITE = (131) '0x83
    'Error bit definitions:
    Public Const ERRBIT_VOLTAGE = (1)
    ''' <summary>
    ''' Each ERRBIT value occupies its own bit, so several can be combined in one byte and tested
    ''' with And; for example, 36 is OVERHEAT (4) plus OVERLOAD (32).
    ''' </summary>
    Public Const ERRBIT_ANGLE = (2)
    Public Const ERRBIT_OVERHEAT = (4)
    Public Const ERRBIT_RANGE = (8)
    Public Const ERRBIT_CHECKSUM = (16)
    Public Const ERRBIT_OVERLOAD = (32)
    Public Const ERRBIT_INSTRUCTION = (64)


    'Communication results:
    Public Const constCOMM_TXSUCCESS = (0)         ' Transmission Succes 
    ''' <summary>
    ''' Communication results are plain codes from 0 to 7, not bit flags, so a result is matched by
    ''' equality and only one code applies at a time.
    ''' </summary>
    Public Const constCOMM_RXSUCCESS = (1)          ' Received Data has no error
    Public Const constCOMM_TXFAIL = (2)         ' Failed transmit instruction packet
    Public Const constCOMM_RXFAIL = (3)         ' Failed get status packet
    Public Const COMM_TXERROR = (4)         ' Incorrect instruction packet
    Public Const COMM_RXWAITING = (5)         ' now recieving status packet
    Public Const COMM_RXTIMEOUT = (6)         ' recieve timeout
    Public Const COMM_RXCORRUPT = (7)         ' recieved packet has incorrect header

    'Data Addresses:
    Private Const constPresentPosition = (36)
    ''' <summary>
    ''' Register addresses are listed out of numeric order; the CW/CCW compliance margin and slope
    ''' pairs sit next to each other at 26 to 29. Only the torque limit and torque enable addresses
    ''' are Public.
    ''' </summary>
    Private Const constGoalPosition = (30)
    Private Const constCWComplianceMargin = (26)
    Private Const constCCWComplianceMargin = (27)
    Private Const constCWComplianceSlope = (28)
    Private Const constCCWComplianceSlope = (29)
    Private Const constMovingSpeed = (32)
    Private Const constAlarmShutDown = (18)
    Public Const constTorqueLimit = (34)
    Private Const constTorqueMax = 14
    Private Const constAlarm = (17)
    Private Const constLoad = (40)
    Private Const constVoltage = (42)
    Private Const constTemperature = (43)
    Private Const constHiTemperature = (11)
    Private Const constMoving = (46)
    Private Const constPunch = (48)
    Private Const constReturnDelayTime = (5)
    Public Const constTorqueEnable = (24)

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private boolArmAlreadyClosed As Boolean = False

    ''' <summary>
    ''' constWristRToWrist is 0, so it adds nothing to the arm length total computed below.
    ''' </summary>
    Private Const constMaxJointAngle As Integer = 115
    Private Const constWristROffset As Integer = 27
    Private Const constWristRToWrist As Integer = 0
    Private Const constBaseAngleYZ As Integer = 0

    Public intShoulderBaseY_mm As Integer = 50
    Public intShoulderBaseZ_mm As Integer = 355
    ''' <summary>
    ''' Instance initializers run after the Shared fields are set, so this evaluates to 175 + 67 + 0
    ''' + 140 = 382 mm. It is computed only once, when the form is constructed, so later changes to
    ''' the Shared segment lengths do not update it.
    ''' </summary>
    Public intArmLength_mm As Integer = intShoulderToElbow_mm + intElbowToWristR_mm + constWristRToWrist + intWristToGripperEnd_mm

    Public intGripperRangeDegrees As Integer = 75
    Public sngArmShoulderFlexFactor As Single = 0
    Public sngArmElbowFlexFactor As Single = 0
    ''' <summary>
    ''' These structures are Shared, so every instance of the form reads and writes the same joint
    ''' angles and coordinates.
    ''' </summary>
    Public Shared taaArmAngles As typeArmAngles
    Public Shared tjcJointCoordinates As typeJointCoordinate

    Public sngGripperOpenAngle As Single = 0.0
    Public sngGripperClosedAngle As Single = 99
    Private Const constDefaultBaudNum As Byte = (1)
    'Segments for point location in 3D space (x,y,z)
    Public Shared tpcPointLocate As typePointCoordinate
    Public Shared taaNewArmAnglesAPI As typeArmAngles
    Public Shared tpcGripperEnd As typePointCoordinate
    Private Const constYSegment As Byte = (0)
    Private Const constZSegment As Byte = (1)
    Private Const constShoulderSegment As Byte = (2)
    Private Const constElbowSegment As Byte = (3)
    Private Const constWristRotateSegment As Byte = (4)
    Private Const constWristSegment As Byte = (5)
    Private Const constGripperSegment As Byte = (6)
    ''' <summary>
    ''' The values of intArmSegmentSelect, as the constants above number them.
    ''' </summary>
    Public Enum ARM_SEGMENT
        ''' <summary>
        ''' XGRIPPER takes the Y segment's value, 0. No member maps to constWristSegment (5), so the
        ''' named values are 0 through 4 and 6.
        ''' </summary>
        XGRIPPER = constYSegment
        ZGRIPPER = constZSegment
        SHOULDER = constShoulderSegment
        ELBOW = constElbowSegment
        WRIST_ROTATE = constWristRotateSegment
        GRIPPER = constGripperSegment
    End Enum
    ''' <summary>
    ''' Servo IDs 1 through 8 are each used exactly once, and none equals BROADCAST_ID.
    ''' </summary>
    Private Const constShoulderR2Servo As Byte = (1)
    Private Const constShoulderRServo As Byte = 2
    Private Const constShoulderLServo As Byte = 3
    Private Const constShoulderL2Servo As Byte = 8
    Private Const constElbowLServo As Byte = 4
    Private Const constElbowRServo As Byte = (5)
    Private Const constWristRotateServo As Byte = (6)
    Private Const constGripperServo As Byte = (7)

    Public Shared boolLocationFocused As Boolean = False
    Public Shared intShoulderToElbow_mm As Integer = 175
    Public Shared intElbowToWristR_mm As Integer = 67
    Public Shared intWristToGripperEnd_mm As Integer = 140
    Public Shared boolEnableArm As Boolean = True
    Public Shared boolEnable4ServoShoulder As Boolean = False

    ''' <summary>
    ''' A VB array bound is its upper index, so this holds 33 entries, indexed 0 through 32.
    ''' </summary>
    Public Shared taoObjectArray(32) As typeArmObject
    Public Shared intArmComPort As Integer = 999
    ''' <summary>
    ''' This has ten slots, indexed 0 through 9, which covers every servo ID declared above.
    ''' </summary>
    Public Shared timeJointMove(9) As DateTime
    Public boolGetSnackBusy As Boolean = False

    ''' <summary>
    ''' Every request flag starts False and is Shared, so any code in the program can set or clear
    ''' it without a form instance.
    ''' </summary>
    Public Shared boolArmClose As Boolean = False
    Public Shared boolCloseGripperAPI As Boolean = False
    Public Shared boolOpenGripperAPI As Boolean = False
    Public Shared boolHomeArmAPI As Boolean = False
    Public Shared boolLookUpAPI As Boolean = False
    Public Shared boolArmOut As Boolean = False
    Public Shared boolArmIn As Boolean = False
    Public Shared boolArmDown As Boolean = False
    Public Shared boolArmUp As Boolean = False
    Public Shared boolLookDownAPI As Boolean = False
    Public Shared boolMoveToNewAnglesAPI As Boolean = False
    Public Shared boolPickUpAPI As Boolean = False
    Public Shared boolPutDownAPI As Boolean = False
    Public Shared boolPullAPI As Boolean = False
    Public Shared boolGetAPI As Boolean = False
    Public Shared boolGet2API As Boolean = False
    Public Shared boolGet3API As Boolean = False
    Public Shared boolPointLocate As Boolean = False

    Public Shared intXAPI As Integer = 999
    Public Shared intXAPI2 As Integer = 999
    Public Shared intXAPI3 As Integer = 999
    Public Shared intXAPI4 As Integer = 999
    Public Shared intXAPI5 As Integer = 999
    Public Shared boolArmDoneAPI As Boolean = False
    Public Shared boolArmMoving As Boolean = False
    Public Shared boolArmConnected As Boolean = False
    ''' <summary>
    ''' The start value 2 is ARM_SEGMENT.SHOULDER.
    ''' </summary>
    Public Shared intArmSegmentSelect As Integer = 2
    Public Shared boolEnableCoolDown As Boolean = False

    ''' <summary>
    ''' The busy flags are plain Boolean fields with no locking around them. Most are Shared, but
    ''' boolGetObjectBusy and the two after it belong to each form instance.
    ''' </summary>
    Public Shared boolArmUpdateBusy As Boolean = False
    Private sngShoulderDeflection As Single = 0
    Private sngElbowDeflection As Single = 0
    Public Shared boolArmWatchdogBusy As Boolean = False
    Public Shared strPreviousCalling As String = ""
    Public Shared boolGetArmAccessBusy As Boolean = False
    Public Shared boolArmInterfaceBusy As Boolean = False
    Public Shared boolArmLoadBusy As Boolean = False
    Public boolGetObjectBusy As Boolean = False
    Private boolSegment_MouseWheelBusy As Boolean = False
    Private boolMouseDown As Boolean = False

    ''' <summary>
    ''' The field initializers, including the arm length sum, have already run by the time
    ''' InitializeComponent is called.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
