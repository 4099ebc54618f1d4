<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Me.lblRequest = New System.Windows.Forms.Label()
        Me.lblOverlay = New System.Windows.Forms.Label()
        Me.TimerStart = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lblRequest
        '
        Me.lblRequest.AutoSize = True
        Me.lblRequest.Location = New System.Drawing.Point(8, 27)
        Me.lblRequest.Name = "lblRequest"
        Me.lblRequest.Size = New System.Drawing.Size(35, 13)
        Me.lblRequest.TabIndex = 1
        Me.lblRequest.Text = "<File>"
        '
        'lblOverlay
        '
        Me.lblOverlay.AutoSize = True
        Me.lblOverlay.Location = New System.Drawing.Point(8, 9)
        Me.lblOverlay.Name = "lblOverlay"
        Me.lblOverlay.Size = New System.Drawing.Size(53, 13)
        Me.lblOverlay.TabIndex = 2
        Me.lblOverlay.Text = "lblOverlay"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(229, 47)
        Me.Controls.Add(Me.lblOverlay)
        Me.Controls.Add(Me.lblRequest)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "Form1"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRequest As System.Windows.Forms.Label
    Friend WithEvents lblOverlay As System.Windows.Forms.Label
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
End Class
