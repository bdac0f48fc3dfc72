<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmObjects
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
        Me.UpDnObject = New System.Windows.Forms.NumericUpDown()
        Me.SuspendLayout()
        '
        'UpDnObject
        '
        Me.UpDnObject.Location = New System.Drawing.Point(150, 10)
        Me.UpDnObject.Maximum = New Decimal(New Integer() {32, 0, 0, 0})
        Me.UpDnObject.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.UpDnObject.Name = "UpDnObject"
        Me.UpDnObject.Size = New System.Drawing.Size(120, 20)
        '
        'frmObjects
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 260)
        Me.Controls.Add(Me.UpDnObject)
        Me.Name = "frmObjects"
        Me.Text = "Objects"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents UpDnObject As System.Windows.Forms.NumericUpDown
End Class
