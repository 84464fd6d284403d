Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the spreadsheet host's part for the tests: connects AddinModule to the stand-in and opens
''' the pane through the framework.
''' </summary>
Public Module AddinHost

    ''' <summary>
    ''' The spreadsheet's main window: the stand-in has none, so a plain window stands for it.
    ''' </summary>
    Public HostWindow As Form

    Public Function Connect() As AddinModule
        ' The first window would otherwise install Windows Forms' context on the runner's pool thread,
        ' where xunit's continuations wait for a message loop that never runs.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Dim app As New Excel.Application
        app.Workbooks.Add()
        Dim addin As New AddinModule
        addin.OnConnection(app)
        addin.OnStartupComplete()
        If HostWindow IsNot Nothing Then HostWindow.Dispose()
        HostWindow = New Form
        ' On Windows the framework's hook finds the host's main window and hands it to the manager
        ' (ADXXC_GETXLHANDLEMESSAGEID = 355); here the host does it.
        Dim manager As Object = addin.TaskPanesManager
        manager.GetType().GetMethod("OnCustomCommand", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(manager, {New IntPtr(355), HostWindow.Handle})
        Return addin
    End Function

    ''' <summary>
    ''' The pane as the framework creates it, made visible in the host window.
    ''' </summary>
    Public Function OpenPane() As MergeFieldTaskPaneEQIM
        Dim pane As MergeFieldTaskPaneEQIM = Connect().TaskPanesManager.Items(0).CreateTaskPaneInstance()
        pane.Dock = DockStyle.Right
        HostWindow.Controls.Add(pane)
        HostWindow.Show()
        pane.Show()
        Return pane
    End Function

    Public Function Ctl(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    Public Function Cell(ByVal address As String) As Excel.Range
        Return AddinModule.CurrentInstance.ExcelApp.ActiveSheet.Range(address)
    End Function

End Module

Public Class AddinTests

    <Fact>
    Public Sub HostLoadsAddinAndFrameworkCreatesItsPane()
        Dim addin As AddinModule = Connect()
        Assert.Same(addin, AddinModule.CurrentInstance)
        Assert.IsType(Of Excel.Application)(addin.ExcelApp)
        Assert.Equal("TBL_CONTACT.COMPANYNAME", AddinModule.iniFieldFile.GetKeyValue("ContactFields", "Company"))
        Assert.IsType(Of MergeFieldTaskPaneEQIM)(addin.TaskPanesManager.Items(0).CreateTaskPaneInstance())
    End Sub

End Class
