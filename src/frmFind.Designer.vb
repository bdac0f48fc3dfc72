<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmFind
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
        Me.txtObjectName = New System.Windows.Forms.TextBox()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.butFind = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Object or person"
        '
        'txtObjectName
        '
        Me.txtObjectName.Location = New System.Drawing.Point(150, 12)
        Me.txtObjectName.Name = "txtObjectName"
        Me.txtObjectName.Size = New System.Drawing.Size(120, 20)
        Me.txtObjectName.TabIndex = 1
        '
        'lblResult
        '
        Me.lblResult.AutoSize = True
        Me.lblResult.Location = New System.Drawing.Point(12, 42)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.TabIndex = 2
        Me.lblResult.Text = ""
        '
        'butFind
        '
        Me.butFind.Location = New System.Drawing.Point(195, 68)
        Me.butFind.Name = "butFind"
        Me.butFind.Size = New System.Drawing.Size(75, 23)
        Me.butFind.TabIndex = 3
        Me.butFind.Text = "Find"
        Me.butFind.UseVisualStyleBackColor = True
        '
        'frmFind
        '
        Me.AcceptButton = Me.butFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(290, 103)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtObjectName)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.butFind)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmFind"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtObjectName As System.Windows.Forms.TextBox
    Friend WithEvents lblResult As System.Windows.Forms.Label
    Friend WithEvents butFind As System.Windows.Forms.Button
End Class
