<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MergeFieldTaskPaneEQIM
    Inherits ObroVik.XL.OBDELIXExcelTaskPane

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
        Me.cboType = New System.Windows.Forms.ComboBox
        Me.lstFields = New System.Windows.Forms.ListBox
        Me.chkAutoSelect = New System.Windows.Forms.CheckBox
        Me.chkMoveRight = New System.Windows.Forms.CheckBox
        Me.chkMoveDown = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.rbProductField = New System.Windows.Forms.RadioButton
        Me.rbVariables = New System.Windows.Forms.RadioButton
        Me.rbGroupField = New System.Windows.Forms.RadioButton
        Me.rbCompany = New System.Windows.Forms.RadioButton
        Me.rbContactField = New System.Windows.Forms.RadioButton
        Me.rbMyRecordField = New System.Windows.Forms.RadioButton
        Me.rbOppField = New System.Windows.Forms.RadioButton
        Me.btnInsert = New System.Windows.Forms.Button
        Me.chkComment = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.FormattingEnabled = True
        Me.cboType.Location = New System.Drawing.Point(12, 12)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(182, 21)
        Me.cboType.TabIndex = 0
        '
        'lstFields
        '
        Me.lstFields.FormattingEnabled = True
        Me.lstFields.Location = New System.Drawing.Point(12, 274)
        Me.lstFields.Name = "lstFields"
        Me.lstFields.Size = New System.Drawing.Size(182, 238)
        Me.lstFields.TabIndex = 1
        '
        'chkAutoSelect
        '
        Me.chkAutoSelect.AutoSize = True
        Me.chkAutoSelect.Location = New System.Drawing.Point(12, 529)
        Me.chkAutoSelect.Name = "chkAutoSelect"
        Me.chkAutoSelect.Size = New System.Drawing.Size(104, 17)
        Me.chkAutoSelect.TabIndex = 2
        Me.chkAutoSelect.Text = "Auto Select next"
        Me.chkAutoSelect.UseVisualStyleBackColor = True
        '
        'chkMoveRight
        '
        Me.chkMoveRight.AutoSize = True
        Me.chkMoveRight.Location = New System.Drawing.Point(12, 552)
        Me.chkMoveRight.Name = "chkMoveRight"
        Me.chkMoveRight.Size = New System.Drawing.Size(135, 17)
        Me.chkMoveRight.TabIndex = 3
        Me.chkMoveRight.Text = "Auto Move 1 Cell Right"
        Me.chkMoveRight.UseVisualStyleBackColor = True
        '
        'chkMoveDown
        '
        Me.chkMoveDown.AutoSize = True
        Me.chkMoveDown.Location = New System.Drawing.Point(12, 575)
        Me.chkMoveDown.Name = "chkMoveDown"
        Me.chkMoveDown.Size = New System.Drawing.Size(138, 17)
        Me.chkMoveDown.TabIndex = 4
        Me.chkMoveDown.Text = "Auto Move 1 Cell Down"
        Me.chkMoveDown.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbProductField)
        Me.GroupBox1.Controls.Add(Me.rbVariables)
        Me.GroupBox1.Controls.Add(Me.rbGroupField)
        Me.GroupBox1.Controls.Add(Me.rbCompany)
        Me.GroupBox1.Controls.Add(Me.rbContactField)
        Me.GroupBox1.Controls.Add(Me.rbMyRecordField)
        Me.GroupBox1.Controls.Add(Me.rbOppField)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 49)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(182, 207)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Field Type:"
        '
        'rbProductField
        '
        Me.rbProductField.AutoSize = True
        Me.rbProductField.Location = New System.Drawing.Point(16, 127)
        Me.rbProductField.Name = "rbProductField"
        Me.rbProductField.Size = New System.Drawing.Size(84, 17)
        Me.rbProductField.TabIndex = 13
        Me.rbProductField.Text = "Product field"
        Me.rbProductField.UseVisualStyleBackColor = True
        '
        'rbVariables
        '
        Me.rbVariables.AutoSize = True
        Me.rbVariables.Location = New System.Drawing.Point(16, 175)
        Me.rbVariables.Name = "rbVariables"
        Me.rbVariables.Size = New System.Drawing.Size(68, 17)
        Me.rbVariables.TabIndex = 12
        Me.rbVariables.Text = "Variables"
        Me.rbVariables.UseVisualStyleBackColor = True
        '
        'rbGroupField
        '
        Me.rbGroupField.AutoSize = True
        Me.rbGroupField.Location = New System.Drawing.Point(16, 79)
        Me.rbGroupField.Name = "rbGroupField"
        Me.rbGroupField.Size = New System.Drawing.Size(76, 17)
        Me.rbGroupField.TabIndex = 11
        Me.rbGroupField.Text = "Group field"
        Me.rbGroupField.UseVisualStyleBackColor = True
        '
        'rbCompany
        '
        Me.rbCompany.AutoSize = True
        Me.rbCompany.Location = New System.Drawing.Point(16, 55)
        Me.rbCompany.Name = "rbCompany"
        Me.rbCompany.Size = New System.Drawing.Size(91, 17)
        Me.rbCompany.TabIndex = 10
        Me.rbCompany.Text = "Company field"
        Me.rbCompany.UseVisualStyleBackColor = True
        '
        'rbContactField
        '
        Me.rbContactField.AutoSize = True
        Me.rbContactField.Checked = True
        Me.rbContactField.Location = New System.Drawing.Point(16, 31)
        Me.rbContactField.Name = "rbContactField"
        Me.rbContactField.Size = New System.Drawing.Size(87, 17)
        Me.rbContactField.TabIndex = 6
        Me.rbContactField.TabStop = True
        Me.rbContactField.Text = "Contact Field"
        Me.rbContactField.UseVisualStyleBackColor = True
        '
        'rbMyRecordField
        '
        Me.rbMyRecordField.AutoSize = True
        Me.rbMyRecordField.Location = New System.Drawing.Point(16, 151)
        Me.rbMyRecordField.Name = "rbMyRecordField"
        Me.rbMyRecordField.Size = New System.Drawing.Size(99, 17)
        Me.rbMyRecordField.TabIndex = 7
        Me.rbMyRecordField.Text = "My Record field"
        Me.rbMyRecordField.UseVisualStyleBackColor = True
        '
        'rbOppField
        '
        Me.rbOppField.AutoSize = True
        Me.rbOppField.Location = New System.Drawing.Point(16, 103)
        Me.rbOppField.Name = "rbOppField"
        Me.rbOppField.Size = New System.Drawing.Size(101, 17)
        Me.rbOppField.TabIndex = 9
        Me.rbOppField.Text = "Opportunity field"
        Me.rbOppField.UseVisualStyleBackColor = True
        '
        'btnInsert
        '
        Me.btnInsert.Location = New System.Drawing.Point(12, 607)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(182, 23)
        Me.btnInsert.TabIndex = 6
        Me.btnInsert.Text = "Insert"
        Me.btnInsert.UseVisualStyleBackColor = True
        '
        'chkComment
        '
        Me.chkComment.AutoSize = True
        Me.chkComment.Checked = True
        Me.chkComment.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkComment.Location = New System.Drawing.Point(12, 645)
        Me.chkComment.Name = "chkComment"
        Me.chkComment.Size = New System.Drawing.Size(142, 30)
        Me.chkComment.TabIndex = 7
        Me.chkComment.Text = "Insert a comment in cells" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "with an " & _
            "Excel->ACT field"
        Me.chkComment.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkComment.UseVisualStyleBackColor = True
        '
        'MergeFieldTaskPaneEQIM
        '
        Me.ClientSize = New System.Drawing.Size(206, 724)
        Me.Controls.Add(Me.chkComment)
        Me.Controls.Add(Me.btnInsert)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkMoveDown)
        Me.Controls.Add(Me.chkMoveRight)
        Me.Controls.Add(Me.chkAutoSelect)
        Me.Controls.Add(Me.lstFields)
        Me.Controls.Add(Me.cboType)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "MergeFieldTaskPaneEQIM"
        Me.ShowIcon = False
        Me.Text = "ACT! Merge Fields"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents lstFields As System.Windows.Forms.ListBox
    Friend WithEvents chkAutoSelect As System.Windows.Forms.CheckBox
    Friend WithEvents chkMoveRight As System.Windows.Forms.CheckBox
    Friend WithEvents chkMoveDown As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbContactField As System.Windows.Forms.RadioButton
    Friend WithEvents rbMyRecordField As System.Windows.Forms.RadioButton
    Friend WithEvents rbOppField As System.Windows.Forms.RadioButton
    Friend WithEvents btnInsert As System.Windows.Forms.Button
    Friend WithEvents chkComment As System.Windows.Forms.CheckBox
    Friend WithEvents rbGroupField As System.Windows.Forms.RadioButton
    Friend WithEvents rbCompany As System.Windows.Forms.RadioButton
    Friend WithEvents rbVariables As System.Windows.Forms.RadioButton
    Friend WithEvents rbProductField As System.Windows.Forms.RadioButton
End Class
