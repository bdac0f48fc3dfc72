<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLM_Image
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLM_Image))
        Me.picLM_Large = New System.Windows.Forms.PictureBox()
        CType(Me.picLM_Large, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLM_Large
        '
        Me.picLM_Large.Location = New System.Drawing.Point(3, 1)
        Me.picLM_Large.Name = "picLM_Large"
        Me.picLM_Large.Size = New System.Drawing.Size(640, 480)
        Me.picLM_Large.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLM_Large.TabIndex = 0
        Me.picLM_Large.TabStop = False
        '
        'frmLM_Image
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 483)
        Me.Controls.Add(Me.picLM_Large)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmLM_Image"
        Me.ShowInTaskbar = False
        Me.Text = "LM Image"
        CType(Me.picLM_Large, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picLM_Large As PictureBox
End Class
