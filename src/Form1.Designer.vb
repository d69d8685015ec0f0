<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.AxMsRdpClient10NotSafeForScripting1 = New AxMSTSCLib.AxMsRdpClient10NotSafeForScripting()
        Me.Label_VM = New System.Windows.Forms.Label()
        Me.Label_State = New System.Windows.Forms.Label()
        Me.Label_Timeout = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        CType(Me.AxMsRdpClient10NotSafeForScripting1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxMsRdpClient10NotSafeForScripting1
        '
        Me.AxMsRdpClient10NotSafeForScripting1.Enabled = True
        Me.AxMsRdpClient10NotSafeForScripting1.Location = New System.Drawing.Point(12, 12)
        Me.AxMsRdpClient10NotSafeForScripting1.Name = "AxMsRdpClient10NotSafeForScripting1"
        Me.AxMsRdpClient10NotSafeForScripting1.OcxState = CType(resources.GetObject("AxMsRdpClient10NotSafeForScripting1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxMsRdpClient10NotSafeForScripting1.Size = New System.Drawing.Size(800, 600)
        Me.AxMsRdpClient10NotSafeForScripting1.TabIndex = 0
        Me.AxMsRdpClient10NotSafeForScripting1.TabStop = False
        '
        'Label_VM
        '
        Me.Label_VM.AutoSize = True
        Me.Label_VM.BackColor = System.Drawing.SystemColors.Control
        Me.Label_VM.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label_VM.Location = New System.Drawing.Point(12, 620)
        Me.Label_VM.MinimumSize = New System.Drawing.Size(100, 13)
        Me.Label_VM.Name = "Label_VM"
        Me.Label_VM.Size = New System.Drawing.Size(100, 15)
        Me.Label_VM.TabIndex = 1
        Me.Label_VM.Text = "VMName"
        Me.Label_VM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label_State
        '
        Me.Label_State.AutoSize = True
        Me.Label_State.BackColor = System.Drawing.SystemColors.Control
        Me.Label_State.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label_State.Location = New System.Drawing.Point(343, 620)
        Me.Label_State.MinimumSize = New System.Drawing.Size(100, 13)
        Me.Label_State.Name = "Label_State"
        Me.Label_State.Size = New System.Drawing.Size(100, 15)
        Me.Label_State.TabIndex = 2
        Me.Label_State.Text = "SessionState"
        Me.Label_State.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label_Timeout
        '
        Me.Label_Timeout.AutoSize = True
        Me.Label_Timeout.BackColor = System.Drawing.SystemColors.Control
        Me.Label_Timeout.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label_Timeout.Location = New System.Drawing.Point(712, 620)
        Me.Label_Timeout.MinimumSize = New System.Drawing.Size(100, 13)
        Me.Label_Timeout.Name = "Label_Timeout"
        Me.Label_Timeout.Size = New System.Drawing.Size(100, 15)
        Me.Label_Timeout.TabIndex = 3
        Me.Label_Timeout.Text = "Timeout"
        Me.Label_Timeout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Enabled = False
        Me.Panel1.Location = New System.Drawing.Point(7, 7)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(810, 610)
        Me.Panel1.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.ClientSize = New System.Drawing.Size(824, 641)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label_Timeout)
        Me.Controls.Add(Me.Label_State)
        Me.Controls.Add(Me.Label_VM)
        Me.Controls.Add(Me.AxMsRdpClient10NotSafeForScripting1)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "VDIWarmUp"
        CType(Me.AxMsRdpClient10NotSafeForScripting1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents AxMsRdpClient10NotSafeForScripting1 As AxMSTSCLib.AxMsRdpClient10NotSafeForScripting
    Friend WithEvents Label_VM As Label
    Friend WithEvents Label_State As Label
    Friend WithEvents Label_Timeout As Label
    Friend WithEvents Panel1 As Panel
End Class
