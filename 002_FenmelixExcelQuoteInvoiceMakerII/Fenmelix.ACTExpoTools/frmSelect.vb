''' <summary>
''' Lists the autonumbering schemes kept for a record type; OK hands back the chosen one.
''' </summary>
Public Class frmSelect
    Inherits System.Windows.Forms.Form

    Friend WithEvents lstSchemes As System.Windows.Forms.ListBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private _ReturnedValue As String

    Public Sub New(ByVal layoutType As ACTFunctions.TableType, ByVal current As String)
        MyBase.New()
        InitializeComponent()

        _ReturnedValue = current
        ' The list holds each value name kept under this record type's autonumber key in the
        ' user's or the machine's settings, once each, so it shows every scheme the user could
        ' pick.
        lstSchemes.Items.AddRange(AutoNumberSchemes.GetSettings(layoutType).GetSettingNames())
        ' Preselects the scheme handed in, so pressing OK without touching the list keeps it.
        lstSchemes.SelectedItem = current
    End Sub

    ''' <summary>
    ''' The scheme chosen; the one handed in until OK is clicked.
    ''' </summary>
    Public ReadOnly Property ReturnedValue() As String
        Get
            Return _ReturnedValue
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' btnOK's DialogResult is OK, so the dialog closes after this runs; with nothing selected,
        ' ReturnedValue stays the scheme handed in.
        If lstSchemes.SelectedItem IsNot Nothing Then _ReturnedValue = CStr(lstSchemes.SelectedItem)
    End Sub

    Private Sub lstSchemes_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSchemes.DoubleClick
        If lstSchemes.SelectedItem IsNot Nothing Then
            ' PerformClick runs btnOK_Click and closes the dialog with OK, the same as clicking
            ' the button.
            btnOK.PerformClick()
        End If
    End Sub

    Private Sub InitializeComponent()
        Me.lstSchemes = New System.Windows.Forms.ListBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lstSchemes
        '
        Me.lstSchemes.Location = New System.Drawing.Point(12, 12)
        Me.lstSchemes.Name = "lstSchemes"
        Me.lstSchemes.Size = New System.Drawing.Size(260, 160)
        Me.lstSchemes.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(116, 182)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(197, 182)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'frmSelect
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 217)
        Me.Controls.Add(Me.lstSchemes)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select AutoNumber"
        Me.ResumeLayout(False)
    End Sub

End Class
