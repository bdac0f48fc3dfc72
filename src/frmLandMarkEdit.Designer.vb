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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.UpDnLocX = New System.Windows.Forms.NumericUpDown()
        Me.UpDnLocY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidX = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidY = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidWidth = New System.Windows.Forms.NumericUpDown()
        Me.UpDnValidHeight = New System.Windows.Forms.NumericUpDown()
        Me.SuspendLayout()
        '
        'UpDnLocX
        '
        Me.UpDnLocX.Location = New System.Drawing.Point(150, 10)
        Me.UpDnLocX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnLocX.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnLocX.Name = "UpDnLocX"
        Me.UpDnLocX.Size = New System.Drawing.Size(120, 20)
        '
        'UpDnLocY
        '
        Me.UpDnLocY.Location = New System.Drawing.Point(150, 40)
        Me.UpDnLocY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnLocY.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnLocY.Name = "UpDnLocY"
        Me.UpDnLocY.Size = New System.Drawing.Size(120, 20)
        '
        'UpDnValidX
        '
        Me.UpDnValidX.Location = New System.Drawing.Point(150, 70)
        Me.UpDnValidX.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidX.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidX.Name = "UpDnValidX"
        Me.UpDnValidX.Size = New System.Drawing.Size(120, 20)
        '
        'UpDnValidY
        '
        Me.UpDnValidY.Location = New System.Drawing.Point(150, 100)
        Me.UpDnValidY.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidY.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidY.Name = "UpDnValidY"
        Me.UpDnValidY.Size = New System.Drawing.Size(120, 20)
        '
        'UpDnValidWidth
        '
        Me.UpDnValidWidth.Location = New System.Drawing.Point(150, 130)
        Me.UpDnValidWidth.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidWidth.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidWidth.Name = "UpDnValidWidth"
        Me.UpDnValidWidth.Size = New System.Drawing.Size(120, 20)
        '
        'UpDnValidHeight
        '
        Me.UpDnValidHeight.Location = New System.Drawing.Point(150, 160)
        Me.UpDnValidHeight.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.UpDnValidHeight.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnValidHeight.Name = "UpDnValidHeight"
        Me.UpDnValidHeight.Size = New System.Drawing.Size(120, 20)
        '
        'frmLandMarkEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 260)
        Me.Controls.Add(Me.UpDnLocX)
        Me.Controls.Add(Me.UpDnLocY)
        Me.Controls.Add(Me.UpDnValidX)
        Me.Controls.Add(Me.UpDnValidY)
        Me.Controls.Add(Me.UpDnValidWidth)
        Me.Controls.Add(Me.UpDnValidHeight)
        Me.Name = "frmLandMarkEdit"
        Me.Text = "Landmarks"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents UpDnLocX As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnLocY As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidX As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidY As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents UpDnValidHeight As System.Windows.Forms.NumericUpDown
End Class
