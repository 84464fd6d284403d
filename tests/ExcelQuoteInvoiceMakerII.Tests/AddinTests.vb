Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the spreadsheet host's part for the tests: connects AddinModule to the stand-in, opens the
''' pane through the framework and answers the dialogs the code shows.
''' </summary>
Public Module AddinHost

    ''' <summary>
    ''' The spreadsheet's main window: the stand-in has none, so a plain window stands for it.
    ''' </summary>
    Public HostWindow As Form

    Public Function Connect() As AddinModule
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

    ''' <summary>
    ''' Runs action while a timer on this thread hands each modal form it shows to handle once.
    ''' </summary>
    Public Sub OnDialog(ByVal handle As Action(Of Form), ByVal action As Action)
        Dim handled As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           If f.Modal AndAlso f.Visible AndAlso handled.Add(f) Then handle(f)
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub

    ''' <summary>
    ''' Answers the message boxes action shows with replies in turn, then with Cancel; returns their
    ''' texts.
    ''' </summary>
    Public Function Answer(ByVal action As Action, ByVal ParamArray replies() As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        OnDialog(Sub(f)
                     texts.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                     f.DialogResult = If(texts.Count <= replies.Length, replies(texts.Count - 1), DialogResult.Cancel)
                 End Sub, action)
        Return texts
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
