<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class F_Progress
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
        Me.prg_Prog = New System.Windows.Forms.ProgressBar()
        Me.lbl_Cnt = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'prg_Prog
        '
        Me.prg_Prog.Location = New System.Drawing.Point(12, 12)
        Me.prg_Prog.Name = "prg_Prog"
        Me.prg_Prog.Size = New System.Drawing.Size(360, 23)
        Me.prg_Prog.TabIndex = 0
        '
        'lbl_Cnt
        '
        Me.lbl_Cnt.AutoSize = True
        Me.lbl_Cnt.Location = New System.Drawing.Point(12, 44)
        Me.lbl_Cnt.Name = "lbl_Cnt"
        Me.lbl_Cnt.Size = New System.Drawing.Size(0, 13)
        Me.lbl_Cnt.TabIndex = 1
        '
        'F_Progress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 68)
        Me.Controls.Add(Me.lbl_Cnt)
        Me.Controls.Add(Me.prg_Prog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "F_Progress"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Fortschritt"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents prg_Prog As System.Windows.Forms.ProgressBar
    Friend WithEvents lbl_Cnt As System.Windows.Forms.Label
End Class
