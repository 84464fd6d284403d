' Dialog that collects history options for a saved workbook and passes them on through
' ReturnedData. On load it fills the Regarding box with the file name from the constructor and
' labels the attach checkbox from the registry's Addin-AttachType value. Create writes the choices
' with SendToRegistry and closes the dialog with OK.
Imports System.IO

Public Class frmCreateHistory
    Private ExcelApp As Excel._Application

    Private _fileName As String
    Public Sub New(ByVal fileName As String)
        InitializeComponent()
        _fileName = fileName
    End Sub

    Private Sub frmCreateHistory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ExcelApp = AddinModule.CurrentInstance.ExcelApp
        Dim objETMWorkbook As Excel.Workbook = ExcelApp.ActiveWorkbook

        Dim info As New FileInfo(_fileName)
        ' FileInfo.Name keeps only the file name and extension, for example "Q1.xlsx".
        txtRegarding.Text = info.Name
        System.Runtime.InteropServices.Marshal.ReleaseComObject(objETMWorkbook)

        ' The setting defaults to "2" when absent; values 2 and 3 hide GroupBox1, and any value
        ' outside 0 to 3 leaves the checkbox text unchanged.
        AddinModule.attachType = CInt(AddinModule.key.GetValue("Addin-AttachType", "2"))
        Select Case AddinModule.attachType
            Case 0
                chkAttach.Text = "Attach to ACT! History Tab as a File"
            Case 1
                chkAttach.Text = "Attach to ACT! History Tab as a Shortcut"
            Case 2
                chkAttach.Text = "Attach to ACT! Documents Tab as a File"
                GroupBox1.Visible = False
            Case 3
                chkAttach.Text = "Attach to ACT! Documents Tab as a Shortcut"
                GroupBox1.Visible = False
        End Select
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        Dim objReturnedData As New ReturnedData
        objReturnedData.ReturnType = ReturnedData.TypeOfReturn.History
        objReturnedData.Attach = chkAttach.Checked
        objReturnedData.CreateHistory = chkHistory.Checked
        objReturnedData.Regarding = txtRegarding.Text
        objReturnedData.AttachmentPath = AddinModule.savedFileName
        objReturnedData.SendToRegistry()

        ' Setting DialogResult on a modally shown form closes it and hands the value back to the
        ' caller.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

End Class
