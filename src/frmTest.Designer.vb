<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTest
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.updnShoulder = New System.Windows.Forms.NumericUpDown()
        Me.updnElbow = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.butSet = New System.Windows.Forms.Button()
        CType(Me.updnShoulder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.updnElbow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'updnShoulder
        '
        Me.updnShoulder.Location = New System.Drawing.Point(134, 103)
        Me.updnShoulder.Maximum = New Decimal(New Integer() {115, 0, 0, 0})
        Me.updnShoulder.Minimum = New Decimal(New Integer() {90, 0, 0, -2147483648})
        Me.updnShoulder.Name = "updnShoulder"
        Me.updnShoulder.Size = New System.Drawing.Size(120, 20)
        Me.updnShoulder.TabIndex = 0
        '
        'updnElbow
        '
        Me.updnElbow.Location = New System.Drawing.Point(134, 138)
        Me.updnElbow.Minimum = New Decimal(New Integer() {90, 0, 0, -2147483648})
        Me.updnElbow.Name = "updnElbow"
        Me.updnElbow.Size = New System.Drawing.Size(120, 20)
        Me.updnElbow.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(307, 109)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Shoulder"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(307, 145)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Elbow"
        '
        'butSet
        '
        Me.butSet.Location = New System.Drawing.Point(134, 183)
        Me.butSet.Name = "butSet"
        Me.butSet.Size = New System.Drawing.Size(75, 23)
        Me.butSet.TabIndex = 4
        Me.butSet.Text = "Set"
        Me.butSet.UseVisualStyleBackColor = True
        '
        'frmTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(421, 284)
        Me.Controls.Add(Me.butSet)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.updnElbow)
        Me.Controls.Add(Me.updnShoulder)
        Me.Name = "frmTest"
        Me.Text = "frmTest"
        CType(Me.updnShoulder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.updnElbow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents updnShoulder As NumericUpDown
    Friend WithEvents updnElbow As NumericUpDown
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents butSet As Button
End Class
