<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLandMarkEdit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UpDnLandMark = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtLandMarkName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.UpDnLocX = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.UpDnLocY = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.UpDnHeight = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.UpDnValidX = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.UpDnValidY = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.UpDnValidWidth = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.UpDnValidHeight = New System.Windows.Forms.NumericUpDown()
        Me.OK_Button = New System.Windows.Forms.Button()
        CType(Me.UpDnLandMark, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnLocX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnLocY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDnValidHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Landmark"
        '
        'UpDnLandMark
        '
        Me.UpDnLandMark.Location = New System.Drawing.Point(150, 12)
        Me.UpDnLandMark.Maximum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.UpDnLandMark.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnLandMark.Name = "UpDnLandMark"
        Me.UpDnLandMark.Size = New System.Drawing.Size(120, 20)
        Me.UpDnLandMark.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Name"
        '
        'txtLandMarkName
        '
        Me.txtLandMarkName.Location = New System.Drawing.Point(150, 40)
        Me.txtLandMarkName.Name = "txtLandMarkName"
        Me.txtLandMarkName.Size = New System.Drawing.Size(120, 20)
        Me.txtLandMarkName.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Location X"
        '
        'UpDnLocX
        '
        Me.UpDnLocX.Location = New System.Drawing.Point(150, 68)
        Me.UpDnLocX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnLocX.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnLocX.Name = "UpDnLocX"
        Me.UpDnLocX.Size = New System.Drawing.Size(120, 20)
        Me.UpDnLocX.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 98)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Location Y"
        '
        'UpDnLocY
        '
        Me.UpDnLocY.Location = New System.Drawing.Point(150, 96)
        Me.UpDnLocY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnLocY.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnLocY.Name = "UpDnLocY"
        Me.UpDnLocY.Size = New System.Drawing.Size(120, 20)
        Me.UpDnLocY.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 126)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Height above floor (mm)"
        '
        'UpDnHeight
        '
        Me.UpDnHeight.Location = New System.Drawing.Point(150, 124)
        Me.UpDnHeight.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnHeight.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnHeight.Name = "UpDnHeight"
        Me.UpDnHeight.Size = New System.Drawing.Size(120, 20)
        Me.UpDnHeight.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 154)
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Valid region X"
        '
        'UpDnValidX
        '
        Me.UpDnValidX.Location = New System.Drawing.Point(150, 152)
        Me.UpDnValidX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidX.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidX.Name = "UpDnValidX"
        Me.UpDnValidX.Size = New System.Drawing.Size(120, 20)
        Me.UpDnValidX.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 182)
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Valid region Y"
        '
        'UpDnValidY
        '
        Me.UpDnValidY.Location = New System.Drawing.Point(150, 180)
        Me.UpDnValidY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidY.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidY.Name = "UpDnValidY"
        Me.UpDnValidY.Size = New System.Drawing.Size(120, 20)
        Me.UpDnValidY.TabIndex = 13
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 210)
        Me.Label8.Name = "Label8"
        Me.Label8.TabIndex = 14
        Me.Label8.Text = "Valid region width"
        '
        'UpDnValidWidth
        '
        Me.UpDnValidWidth.Location = New System.Drawing.Point(150, 208)
        Me.UpDnValidWidth.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidWidth.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidWidth.Name = "UpDnValidWidth"
        Me.UpDnValidWidth.Size = New System.Drawing.Size(120, 20)
        Me.UpDnValidWidth.TabIndex = 15
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 238)
        Me.Label9.Name = "Label9"
        Me.Label9.TabIndex = 16
        Me.Label9.Text = "Valid region height"
        '
        'UpDnValidHeight
        '
        Me.UpDnValidHeight.Location = New System.Drawing.Point(150, 236)
        Me.UpDnValidHeight.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidHeight.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidHeight.Name = "UpDnValidHeight"
        Me.UpDnValidHeight.Size = New System.Drawing.Size(120, 20)
        Me.UpDnValidHeight.TabIndex = 17
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(195, 264)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 18
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = True
        '
        'frmLandMarkEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(290, 299)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UpDnLandMark)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtLandMarkName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.UpDnLocX)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.UpDnLocY)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.UpDnHeight)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.UpDnValidX)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.UpDnValidY)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.UpDnValidWidth)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.UpDnValidHeight)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmLandMarkEdit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Landmarks"
        CType(Me.UpDnLandMark, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnLocX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnLocY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDnValidHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UpDnLandMark As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtLandMarkName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents UpDnLocX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents UpDnLocY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents UpDnHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents UpDnValidX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents UpDnValidY As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents UpDnValidWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents UpDnValidHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents OK_Button As System.Windows.Forms.Button
End Class
