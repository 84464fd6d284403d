Imports Microsoft.Win32
Imports ExcelQuoteInvoiceMakerAddInII.Files

''' <summary>
''' The add-in module the spreadsheet host loads. It puts the merge field pane in the task-pane
''' manager and shows the Create History dialog after a workbook is saved.
''' </summary>
<ProgId("ExcelQuoteInvoiceMakerAddInII.AddinModule")> _
Public Class AddinModule
    Inherits ObroVik.XL.OBDELIXAddinModule

    Public Shared CurrentInstance As AddinModule
    Public Shared iniFieldFile As OldIniFile
    Public Shared key As RegistryKey
    Public Shared attachType As Integer
    Public Shared savedFileName As String

    Public ReadOnly TaskPanesManager As ObroVik.XL.OBDELIXExcelTaskPanesManager
    Private WithEvents ExcelEvents As Excel.Application

    Public Sub New()
        MyBase.New()
        Me.AddinName = "Excel Quote-Invoice Maker II"
        Me.RegistryKey = "Software\Fenmelix\Excel Quote-Invoice Maker II"
        CurrentInstance = Me
        ' The field list ships beside the add-in assembly, not beside the host.
        iniFieldFile = New OldIniFile(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AddinModule).Assembly.Location), "FieldList.ini"))
        key = Registry.CurrentUser.CreateSubKey(Me.RegistryKey)

        ' The manager creates the pane by its full class name from this assembly.
        TaskPanesManager = New ObroVik.XL.OBDELIXExcelTaskPanesManager
        Dim item As New ObroVik.XL.OBDELIXExcelTaskPanesCollectionItem
        item.TaskPaneClassName = GetType(MergeFieldTaskPaneEQIM).FullName
        item.Position = ObroVik.XL.OBDELIXExcelTaskPanePosition.Right
        TaskPanesManager.Items.Add(item)
        TaskPanesManager.SetOwner(Me)
    End Sub

    Public ReadOnly Property ExcelApp() As Excel._Application
        Get
            Return CType(HostApplication, Excel._Application)
        End Get
    End Property

    Private Sub AddinModule_AddinInitialize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.AddinInitialize
        ExcelEvents = CType(HostApplication, Excel.Application)
    End Sub

    Private Sub ExcelEvents_WorkbookAfterSave(ByVal Wb As Excel.Workbook, ByVal Success As Boolean) Handles ExcelEvents.WorkbookAfterSave
        savedFileName = Wb.FullName
        Using form As New frmCreateHistory(savedFileName)
            form.ShowDialog()
        End Using
    End Sub
End Class
