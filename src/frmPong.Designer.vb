<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPong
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
        Me.components = New System.ComponentModel.Container()
        Me.tmrBall = New System.Windows.Forms.Timer(Me.components)
        Me.lblPaddleLeft = New System.Windows.Forms.Label()
        Me.lblPaddleRight = New System.Windows.Forms.Label()
        Me.lblBall = New System.Windows.Forms.Label()
        Me.lblLeftScore = New System.Windows.Forms.Label()
        Me.lblRightScore = New System.Windows.Forms.Label()
        Me.tmrPaddle = New System.Windows.Forms.Timer(Me.components)
        Me.tmrBreak = New System.Windows.Forms.Timer(Me.components)
        Me.tmrUpdateScreen = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'tmrBall
        '
        Me.tmrBall.Interval = 10
        '
        'lblPaddleLeft
        '
        Me.lblPaddleLeft.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblPaddleLeft.Enabled = False
        Me.lblPaddleLeft.Location = New System.Drawing.Point(7, 42)
        Me.lblPaddleLeft.Name = "lblPaddleLeft"
        Me.lblPaddleLeft.Size = New System.Drawing.Size(5, 16)
        Me.lblPaddleLeft.TabIndex = 1
        '
        'lblPaddleRight
        '
        Me.lblPaddleRight.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblPaddleRight.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblPaddleRight.Location = New System.Drawing.Point(170, 42)
        Me.lblPaddleRight.Name = "lblPaddleRight"
        Me.lblPaddleRight.Size = New System.Drawing.Size(5, 16)
        Me.lblPaddleRight.TabIndex = 2
        '
        'lblBall
        '
        Me.lblBall.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblBall.Enabled = False
        Me.lblBall.Location = New System.Drawing.Point(92, 42)
        Me.lblBall.Name = "lblBall"
        Me.lblBall.Size = New System.Drawing.Size(5, 5)
        Me.lblBall.TabIndex = 3
        Me.lblBall.Visible = False
        '
        'lblLeftScore
        '
        Me.lblLeftScore.AutoSize = True
        Me.lblLeftScore.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblLeftScore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLeftScore.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblLeftScore.Location = New System.Drawing.Point(60, 8)
        Me.lblLeftScore.Name = "lblLeftScore"
        Me.lblLeftScore.Size = New System.Drawing.Size(18, 20)
        Me.lblLeftScore.TabIndex = 4
        Me.lblLeftScore.Text = "0"
        '
        'lblRightScore
        '
        Me.lblRightScore.AutoSize = True
        Me.lblRightScore.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblRightScore.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRightScore.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblRightScore.Location = New System.Drawing.Point(121, 8)
        Me.lblRightScore.Name = "lblRightScore"
        Me.lblRightScore.Size = New System.Drawing.Size(18, 20)
        Me.lblRightScore.TabIndex = 5
        Me.lblRightScore.Text = "0"
        '
        'tmrPaddle
        '
        Me.tmrPaddle.Interval = 10
        '
        'tmrBreak
        '
        Me.tmrBreak.Interval = 3000
        '
        'tmrUpdateScreen
        '
        Me.tmrUpdateScreen.Interval = 60
        '
        'frmPong
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.BackgroundImage = My.Resources.Resources.pong_table
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(184, 96)
        Me.Controls.Add(Me.lblBall)
        Me.Controls.Add(Me.lblPaddleRight)
        Me.Controls.Add(Me.lblPaddleLeft)
        Me.Controls.Add(Me.lblRightScore)
        Me.Controls.Add(Me.lblLeftScore)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPong"
        Me.Opacity = 0R
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Pong"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblPaddleLeft As Label
    Friend WithEvents lblPaddleRight As Label
    Friend WithEvents lblBall As Label
    Friend WithEvents lblLeftScore As Label
    Friend WithEvents tmrBall As Timer
    Friend WithEvents lblRightScore As Label
    Friend WithEvents tmrPaddle As Timer
    Friend WithEvents tmrBreak As Timer
    Friend WithEvents tmrUpdateScreen As Timer
End Class
