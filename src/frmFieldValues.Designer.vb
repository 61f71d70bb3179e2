<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmFieldValues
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
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents TxtCurrentRecord As System.Windows.Forms.TextBox
	Public WithEvents CmdCancel As System.Windows.Forms.Button
	Public WithEvents CmdShowAll As System.Windows.Forms.Button
	Public WithEvents CmdShowNext50 As System.Windows.Forms.Button
	Public WithEvents lstFieldValues As System.Windows.Forms.ListBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TxtCurrentRecord = New System.Windows.Forms.TextBox
        Me.CmdCancel = New System.Windows.Forms.Button
        Me.CmdShowAll = New System.Windows.Forms.Button
        Me.CmdShowNext50 = New System.Windows.Forms.Button
        Me.lstFieldValues = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'TxtCurrentRecord
        '
        Me.TxtCurrentRecord.AcceptsReturn = True
        Me.TxtCurrentRecord.BackColor = System.Drawing.SystemColors.Window
        Me.TxtCurrentRecord.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TxtCurrentRecord.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtCurrentRecord.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TxtCurrentRecord.Location = New System.Drawing.Point(200, 280)
        Me.TxtCurrentRecord.MaxLength = 0
        Me.TxtCurrentRecord.Name = "TxtCurrentRecord"
        Me.TxtCurrentRecord.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TxtCurrentRecord.Size = New System.Drawing.Size(25, 20)
        Me.TxtCurrentRecord.TabIndex = 4
        Me.TxtCurrentRecord.Text = "0"
        Me.TxtCurrentRecord.Visible = False
        '
        'CmdCancel
        '
        Me.CmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.CmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdCancel.Location = New System.Drawing.Point(312, 280)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdCancel.Size = New System.Drawing.Size(89, 25)
        Me.CmdCancel.TabIndex = 3
        Me.CmdCancel.Text = "Cancel"
        Me.CmdCancel.UseVisualStyleBackColor = False
        '
        'CmdShowAll
        '
        Me.CmdShowAll.BackColor = System.Drawing.Color.Transparent
        Me.CmdShowAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdShowAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdShowAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdShowAll.Location = New System.Drawing.Point(112, 280)
        Me.CmdShowAll.Name = "CmdShowAll"
        Me.CmdShowAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdShowAll.Size = New System.Drawing.Size(81, 25)
        Me.CmdShowAll.TabIndex = 2
        Me.CmdShowAll.Text = "Show All"
        Me.CmdShowAll.UseVisualStyleBackColor = False
        '
        'CmdShowNext50
        '
        Me.CmdShowNext50.BackColor = System.Drawing.Color.Transparent
        Me.CmdShowNext50.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdShowNext50.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdShowNext50.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdShowNext50.Location = New System.Drawing.Point(8, 280)
        Me.CmdShowNext50.Name = "CmdShowNext50"
        Me.CmdShowNext50.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdShowNext50.Size = New System.Drawing.Size(97, 25)
        Me.CmdShowNext50.TabIndex = 1
        Me.CmdShowNext50.Text = "Show Next 50"
        Me.CmdShowNext50.UseVisualStyleBackColor = False
        '
        'lstFieldValues
        '
        Me.lstFieldValues.BackColor = System.Drawing.SystemColors.Window
        Me.lstFieldValues.ColumnWidth = 131
        Me.lstFieldValues.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstFieldValues.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstFieldValues.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFieldValues.ItemHeight = 14
        Me.lstFieldValues.Location = New System.Drawing.Point(8, 8)
        Me.lstFieldValues.MultiColumn = True
        Me.lstFieldValues.Name = "lstFieldValues"
        Me.lstFieldValues.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstFieldValues.Size = New System.Drawing.Size(393, 256)
        Me.lstFieldValues.TabIndex = 0
        '
        'FrmFieldValues
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ClientSize = New System.Drawing.Size(408, 312)
        Me.Controls.Add(Me.TxtCurrentRecord)
        Me.Controls.Add(Me.CmdCancel)
        Me.Controls.Add(Me.CmdShowAll)
        Me.Controls.Add(Me.CmdShowNext50)
        Me.Controls.Add(Me.lstFieldValues)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = New System.Drawing.Point(3, 19)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmFieldValues"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Field Values"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
