<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.LabelColor = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.CalculateUncertaintyCheckBox = New System.Windows.Forms.CheckBox
        Me.ContoursCheckBox = New System.Windows.Forms.CheckBox
        Me.TextBoxUncertainty = New System.Windows.Forms.MaskedTextBox
        Me.TextBoxUnitConversion = New System.Windows.Forms.MaskedTextBox
        Me.ComboBoxFont = New System.Windows.Forms.ComboBox
        Me.ComboBoxFontWeight = New System.Windows.Forms.ComboBox
        Me.ComboBoxFontSize = New System.Windows.Forms.ComboBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.TextBoxTextSpace = New System.Windows.Forms.MaskedTextBox
        Me.TextBoxLineASpace = New System.Windows.Forms.MaskedTextBox
        Me.TextBoxSubRow = New System.Windows.Forms.MaskedTextBox
        Me.TextBoxDecimalIndent = New System.Windows.Forms.MaskedTextBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.ComboBoxUnitSymbol = New System.Windows.Forms.ComboBox
        Me.LabelUnit = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.AlignmentLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label11 = New System.Windows.Forms.Label
        Me.HelpToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelColor
        '
        Me.LabelColor.BackColor = System.Drawing.SystemColors.Window
        Me.LabelColor.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.LabelColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.LabelColor.Location = New System.Drawing.Point(104, 56)
        Me.LabelColor.Name = "LabelColor"
        Me.LabelColor.Size = New System.Drawing.Size(65, 23)
        Me.LabelColor.TabIndex = 55
        Me.LabelColor.Text = "Color"
        Me.LabelColor.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.CalculateUncertaintyCheckBox)
        Me.GroupBox2.Controls.Add(Me.ContoursCheckBox)
        Me.GroupBox2.Controls.Add(Me.TextBoxUncertainty)
        Me.GroupBox2.Controls.Add(Me.TextBoxUnitConversion)
        Me.GroupBox2.Controls.Add(Me.ComboBoxFont)
        Me.GroupBox2.Controls.Add(Me.ComboBoxFontWeight)
        Me.GroupBox2.Controls.Add(Me.ComboBoxFontSize)
        Me.GroupBox2.Controls.Add(Me.GroupBox3)
        Me.GroupBox2.Controls.Add(Me.GroupBox1)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.AlignmentLabel)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.Button1)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(352, 360)
        Me.GroupBox2.TabIndex = 54
        Me.GroupBox2.TabStop = False
        '
        'CalculateUncertaintyCheckBox
        '
        Me.CalculateUncertaintyCheckBox.Location = New System.Drawing.Point(8, 176)
        Me.CalculateUncertaintyCheckBox.Name = "CalculateUncertaintyCheckBox"
        Me.CalculateUncertaintyCheckBox.Size = New System.Drawing.Size(120, 40)
        Me.CalculateUncertaintyCheckBox.TabIndex = 77
        Me.CalculateUncertaintyCheckBox.Text = "Calculate Uncertainty"
        '
        'ContoursCheckBox
        '
        Me.ContoursCheckBox.Location = New System.Drawing.Point(8, 136)
        Me.ContoursCheckBox.Name = "ContoursCheckBox"
        Me.ContoursCheckBox.Size = New System.Drawing.Size(96, 32)
        Me.ContoursCheckBox.TabIndex = 76
        Me.ContoursCheckBox.Text = "Contours"
        '
        'TextBoxUncertainty
        '
        Me.TextBoxUncertainty.BackColor = System.Drawing.Color.White
        Me.TextBoxUncertainty.Location = New System.Drawing.Point(128, 144)
        Me.TextBoxUncertainty.Mask = "00"
        Me.TextBoxUncertainty.Name = "TextBoxUncertainty"
        Me.TextBoxUncertainty.Size = New System.Drawing.Size(24, 20)
        Me.TextBoxUncertainty.TabIndex = 75
        '
        'TextBoxUnitConversion
        '
        Me.TextBoxUnitConversion.BackColor = System.Drawing.Color.White
        Me.TextBoxUnitConversion.Location = New System.Drawing.Point(288, 80)
        Me.TextBoxUnitConversion.Mask = "00,00000"
        Me.TextBoxUnitConversion.Name = "TextBoxUnitConversion"
        Me.TextBoxUnitConversion.Size = New System.Drawing.Size(56, 20)
        Me.TextBoxUnitConversion.TabIndex = 74
        '
        'ComboBoxFont
        '
        Me.ComboBoxFont.Location = New System.Drawing.Point(104, 24)
        Me.ComboBoxFont.Name = "ComboBoxFont"
        Me.ComboBoxFont.Size = New System.Drawing.Size(240, 21)
        Me.ComboBoxFont.TabIndex = 73
        '
        'ComboBoxFontWeight
        '
        Me.ComboBoxFontWeight.Items.AddRange(New Object() {"Normal", "Bold"})
        Me.ComboBoxFontWeight.Location = New System.Drawing.Point(104, 112)
        Me.ComboBoxFontWeight.Name = "ComboBoxFontWeight"
        Me.ComboBoxFontWeight.Size = New System.Drawing.Size(72, 21)
        Me.ComboBoxFontWeight.TabIndex = 72
        '
        'ComboBoxFontSize
        '
        Me.ComboBoxFontSize.Items.AddRange(New Object() {"8", "10", "12", "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72"})
        Me.ComboBoxFontSize.Location = New System.Drawing.Point(104, 80)
        Me.ComboBoxFontSize.Name = "ComboBoxFontSize"
        Me.ComboBoxFontSize.Size = New System.Drawing.Size(72, 21)
        Me.ComboBoxFontSize.TabIndex = 71
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.TextBoxTextSpace)
        Me.GroupBox3.Controls.Add(Me.TextBoxLineASpace)
        Me.GroupBox3.Controls.Add(Me.TextBoxSubRow)
        Me.GroupBox3.Controls.Add(Me.TextBoxDecimalIndent)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 248)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(336, 64)
        Me.GroupBox3.TabIndex = 70
        Me.GroupBox3.TabStop = False
        '
        'TextBoxTextSpace
        '
        Me.TextBoxTextSpace.Location = New System.Drawing.Point(280, 32)
        Me.TextBoxTextSpace.Mask = "00"
        Me.TextBoxTextSpace.Name = "TextBoxTextSpace"
        Me.TextBoxTextSpace.Size = New System.Drawing.Size(24, 20)
        Me.TextBoxTextSpace.TabIndex = 53
        '
        'TextBoxLineASpace
        '
        Me.TextBoxLineASpace.Location = New System.Drawing.Point(280, 8)
        Me.TextBoxLineASpace.Mask = "00"
        Me.TextBoxLineASpace.Name = "TextBoxLineASpace"
        Me.TextBoxLineASpace.Size = New System.Drawing.Size(24, 20)
        Me.TextBoxLineASpace.TabIndex = 52
        '
        'TextBoxSubRow
        '
        Me.TextBoxSubRow.Location = New System.Drawing.Point(112, 32)
        Me.TextBoxSubRow.Mask = "00"
        Me.TextBoxSubRow.Name = "TextBoxSubRow"
        Me.TextBoxSubRow.Size = New System.Drawing.Size(24, 20)
        Me.TextBoxSubRow.TabIndex = 55
        '
        'TextBoxDecimalIndent
        '
        Me.TextBoxDecimalIndent.Location = New System.Drawing.Point(112, 8)
        Me.TextBoxDecimalIndent.Mask = "00"
        Me.TextBoxDecimalIndent.Name = "TextBoxDecimalIndent"
        Me.TextBoxDecimalIndent.Size = New System.Drawing.Size(24, 20)
        Me.TextBoxDecimalIndent.TabIndex = 54
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.ComboBoxUnitSymbol)
        Me.GroupBox1.Controls.Add(Me.LabelUnit)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 320)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(336, 32)
        Me.GroupBox1.TabIndex = 69
        Me.GroupBox1.TabStop = False
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(104, 8)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(152, 16)
        Me.Label15.TabIndex = 56
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 16)
        Me.Label10.TabIndex = 55
        Me.Label10.Text = "Unit Sym"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ComboBoxUnitSymbol
        '
        Me.ComboBoxUnitSymbol.Location = New System.Drawing.Point(104, 0)
        Me.ComboBoxUnitSymbol.Name = "ComboBoxUnitSymbol"
        Me.ComboBoxUnitSymbol.Size = New System.Drawing.Size(136, 21)
        Me.ComboBoxUnitSymbol.TabIndex = 54
        '
        'LabelUnit
        '
        Me.LabelUnit.Location = New System.Drawing.Point(208, 0)
        Me.LabelUnit.Name = "LabelUnit"
        Me.LabelUnit.Size = New System.Drawing.Size(40, 21)
        Me.LabelUnit.TabIndex = 53
        Me.LabelUnit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(190, 80)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 16)
        Me.Label5.TabIndex = 49
        Me.Label5.Text = "Unit Conversion ="
        '
        'AlignmentLabel
        '
        Me.AlignmentLabel.Location = New System.Drawing.Point(8, 96)
        Me.AlignmentLabel.Name = "AlignmentLabel"
        Me.AlignmentLabel.Size = New System.Drawing.Size(96, 16)
        Me.AlignmentLabel.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 16)
        Me.Label1.TabIndex = 51
        Me.Label1.Text = "Font"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 16)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "Font Size"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 112)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 16)
        Me.Label3.TabIndex = 56
        Me.Label3.Text = "Font Weight"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(152, 216)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(136, 24)
        Me.Label4.TabIndex = 44
        Me.Label4.Text = "Alignment"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 56)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 16)
        Me.Label8.TabIndex = 53
        Me.Label8.Text = "Color"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(184, 144)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(160, 24)
        Me.Label9.TabIndex = 60
        Me.Label9.Text = "Executing Storm Uncertainty Calculator "
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(104, 176)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(240, 24)
        Me.Button1.TabIndex = 54
        Me.Button1.Text = "Storm Event Uncertainty Calculator"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(205, 80)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(88, 16)
        Me.Label11.TabIndex = 50
        '
        'ControlForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(368, 374)
        Me.Controls.Add(Me.GroupBox2)
        Me.Name = "ControlForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Storm Data Format"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelColor As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxUncertainty As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TextBoxUnitConversion As System.Windows.Forms.MaskedTextBox
    Friend WithEvents ComboBoxFont As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxFontWeight As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxFontSize As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxTextSpace As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TextBoxLineASpace As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TextBoxSubRow As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TextBoxDecimalIndent As System.Windows.Forms.MaskedTextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxUnitSymbol As System.Windows.Forms.ComboBox
    Friend WithEvents LabelUnit As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents AlignmentLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents HelpToolTip As System.Windows.Forms.ToolTip
    Public WithEvents ContoursCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents CalculateUncertaintyCheckBox As System.Windows.Forms.CheckBox
End Class
