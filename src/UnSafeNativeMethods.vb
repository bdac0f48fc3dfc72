''' <summary>
''' The Dynamixel SDK 1.x (Robotis), the native library that drives the arm's servos over their bus.
''' The library is dynamixel.dll on Windows; Mono looks for libdynamixel.so.
''' </summary>
Friend NotInheritable Class UnSafeNativeMethods

    Private Sub New()
    End Sub

    Friend Declare Function dxl_initialize Lib "dynamixel" (ByVal devIndex As Integer, ByVal baudnum As Integer) As Integer
    Friend Declare Sub dxl_terminate Lib "dynamixel" ()
    Friend Declare Sub dxl_ping Lib "dynamixel" (ByVal id As Integer)
    Friend Declare Function dxl_get_result Lib "dynamixel" () As Integer
    Friend Declare Function dxl_get_rxpacket_error Lib "dynamixel" (ByVal errbit As Integer) As Integer
    Friend Declare Function dxl_read_byte Lib "dynamixel" (ByVal id As Integer, ByVal address As Integer) As Integer
    Friend Declare Sub dxl_write_byte Lib "dynamixel" (ByVal id As Integer, ByVal address As Integer, ByVal value As Integer)
    Friend Declare Function dxl_read_word Lib "dynamixel" (ByVal id As Integer, ByVal address As Integer) As Integer
    Friend Declare Sub dxl_write_word Lib "dynamixel" (ByVal id As Integer, ByVal address As Integer, ByVal value As Integer)

End Class
