''' <summary>
''' Does the spreadsheet host's part for the add-in: makes the application, opens the workbook named
''' on the command line (or adds one) and loads the add-in as a COM add-in. The framework cannot
''' embed the pane in a host window here (no Windows DLLs), so a plain window stands for the
''' spreadsheet's and shows the pane the framework creates on its right. Closing the window saves the
''' workbook, which brings up the add-in's Create History dialog.
''' </summary>
Module ExcelHost

    Sub Main(ByVal args() As String)
        Dim app As New Excel.Application
        Dim book As Excel.Workbook = If(args.Length > 0, app.Workbooks.Open(args(0)), app.Workbooks.Add())
        app.Visible = True

        ' The add-in is found by its ProgId in its assembly beside the host, as the registry names them.
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExcelQuoteInvoiceMakerAddInII.dll"))
        Dim addin As Object = CreateObject("ExcelQuoteInvoiceMakerAddInII.AddinModule")
        addin.OnConnection(app)
        addin.OnStartupComplete()

        ' On Windows the framework's hook finds the host's main window and hands it to the manager
        ' (ADXXC_GETXLHANDLEMESSAGEID = 355); here the host does it.
        Dim window As New Form With {.Text = book.Name & " - spreadsheet host", .Width = 640, .Height = 760}
        Dim manager As Object = addin.TaskPanesManager
        manager.GetType().GetMethod("OnCustomCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(manager, {New IntPtr(355), window.Handle})

        Dim pane As Form = addin.TaskPanesManager.Items(0).CreateTaskPaneInstance()
        pane.Dock = DockStyle.Right
        window.Controls.Add(pane)
        pane.Show()
        Application.Run(window)

        book.Save()
        addin.OnBeginShutdown()
        addin.OnDisconnection()
        Console.WriteLine("Saved " & book.FullName)
    End Sub

End Module
