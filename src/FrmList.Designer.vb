<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmList
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents lblPrompt As System.Windows.Forms.Label
	Public WithEvents lstChoices As System.Windows.Forms.ListBox
	Public WithEvents txtCurrentValue As System.Windows.Forms.TextBox
	Public WithEvents CmdOK As System.Windows.Forms.Button
	Public WithEvents CmdCancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblPrompt = New System.Windows.Forms.Label
        Me.lstChoices = New System.Windows.Forms.ListBox
        Me.txtCurrentValue = New System.Windows.Forms.TextBox
        Me.CmdOK = New System.Windows.Forms.Button
        Me.CmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.Location = New System.Drawing.Point(8, 8)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(224, 17)
        Me.lblPrompt.TabIndex = 0
        '
        'lstChoices
        '
        Me.lstChoices.ItemHeight = 14
        Me.lstChoices.Location = New System.Drawing.Point(8, 28)
        Me.lstChoices.Name = "lstChoices"
        Me.lstChoices.Size = New System.Drawing.Size(224, 116)
        Me.lstChoices.TabIndex = 1
        '
        'txtCurrentValue
        '
        Me.txtCurrentValue.Location = New System.Drawing.Point(8, 150)
        Me.txtCurrentValue.Name = "txtCurrentValue"
        Me.txtCurrentValue.Size = New System.Drawing.Size(33, 20)
        Me.txtCurrentValue.TabIndex = 4
        Me.txtCurrentValue.Visible = False
        '
        'CmdOK
        '
        Me.CmdOK.Location = New System.Drawing.Point(80, 150)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.Size = New System.Drawing.Size(73, 25)
        Me.CmdOK.TabIndex = 2
        Me.CmdOK.Text = "OK"
        '
        'CmdCancel
        '
        Me.CmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CmdCancel.Location = New System.Drawing.Point(159, 150)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.CmdCancel.TabIndex = 3
        Me.CmdCancel.Text = "Cancel"
        '
        'FrmList
        '
        Me.AcceptButton = Me.CmdOK
        Me.CancelButton = Me.CmdCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(240, 183)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.lstChoices)
        Me.Controls.Add(Me.txtCurrentValue)
        Me.Controls.Add(Me.CmdOK)
        Me.Controls.Add(Me.CmdCancel)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmList"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
