Partial Class frmArm
    Inherits System.Windows.Forms.Form

    Friend WithEvents butReset As Button
    Friend WithEvents timerArmUpdate As Timer
    Friend WithEvents tsslPosition As ToolStripStatusLabel
    Friend WithEvents pbxArm As PictureBox
    Friend WithEvents tsslXY As ToolStripStatusLabel
    Friend WithEvents tsslJoint As ToolStripStatusLabel
    Friend WithEvents butHome As Button
    Friend WithEvents butStop As Button
    Friend WithEvents rtbDynaParam As RichTextBox
    Friend WithEvents timerArmWatchDog As Timer
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents butMoreDetails As Button
    Friend WithEvents updnServo As NumericUpDown
    Friend WithEvents updnComPort As NumericUpDown
    Friend WithEvents lblComPort As Label
    Friend WithEvents gbxCameraOffsets As GroupBox
    Friend WithEvents upDnCameraTilt As NumericUpDown
    Friend WithEvents Label13 As Label
    Friend WithEvents UpDnCameraZ As NumericUpDown
    Friend WithEvents Label12 As Label
    Friend WithEvents upDnCameraY As NumericUpDown
    Friend WithEvents Label11 As Label
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents updnShoulderBaseZ As NumericUpDown
    Friend WithEvents Label15 As Label
    Friend WithEvents updnShoulderBaseY As NumericUpDown
    Friend WithEvents Label16 As Label
    Friend WithEvents updnShoulderFlexFactor As NumericUpDown
    Friend WithEvents Label14 As Label
    Friend WithEvents updnElbowFlexFactor As NumericUpDown
    Friend WithEvents Label17 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents radio4Servo As RadioButton
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents updnWristToGripperEnd As NumericUpDown
    Friend WithEvents Label19 As Label
    Friend WithEvents upDnEbowToWristR As NumericUpDown
    Friend WithEvents Label20 As Label
    Friend WithEvents updnShoulderElbow As NumericUpDown
    Friend WithEvents Label21 As Label
    Friend WithEvents radioCoolDownEnable As RadioButton
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label23 As Label
    Friend WithEvents upDnGripperRangeDegrees As NumericUpDown
End Class
