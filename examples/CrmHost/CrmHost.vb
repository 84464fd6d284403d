Imports System.IO
Imports System.Reflection
Imports Act.Framework
Imports Act.UI
Imports Fenmelix.ExcelQuoteInvoiceMakerII.Button.Component

''' <summary>
''' Does the CRM's part and no more: an application with a current record, the plugins of the Plugins
''' folder loaded and handed the application, and a layout carrying the button.
''' Arguments: template [autonumber [layout [UseDefaultFileFormat]]], layout Opportunity for an opportunity layout, else a contact one.
''' </summary>
Module CrmHost

    Sub Main(ByVal args As String())
        Dim me_ As New Contact
        me_("Contact") = "Ann Smith"
        me_("E-mail") = "ann.smith@example.com"

        Dim company As New Company
        company("Company") = "Northwind Ltd"
        Dim contact As New Contact
        contact("Contact") = "John Carter"
        contact("Company") = "Northwind Ltd"
        contact("Phone") = "+1 555 0100"
        contact.Companies.Add(company)
        Dim opportunity As New Opportunity
        opportunity("Opportunity Name") = "Office chairs"
        opportunity("Amount") = 1250
        For Each name As String In {"Chair", "Desk"}
            Dim product As New Product
            product("Name") = name
            product("Quantity") = 5
            opportunity.Products.Add(product)
        Next
        contact.Opportunities.Add(opportunity)
        opportunity.Contacts.Add(contact)
        For Each entity As Entity In New Entity() {me_, company, contact, opportunity}
            entity.Update()
        Next

        Dim current As Entity = contact
        If args.Length > 2 AndAlso args(2) = "Opportunity" Then current = opportunity
        Dim app As New ActApplication(New ActFramework With {.CurrentUser = me_}) With {.CurrentView = New ActView(current)}
        LoadPlugins(app)

        Dim layout As New Form With {.Text = "Layout - " & current.GetType().Name}
        Dim button As New ExcelQuoteInvoiceMakerIIButton With {.ButtonText = "Run template", .Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(160, 32)}
        If args.Length > 0 Then button.Template = args(0)
        If args.Length > 1 Then button.AutoNumber = args(1)
        If args.Length > 3 AndAlso args(3) = "UseDefaultFileFormat" Then button.UseDefaultFileFormat = True
        layout.Controls.Add(button)
        Application.Run(layout)
    End Sub

    ''' <summary>
    ''' Loads each assembly of the Plugins folder beside the program and hands each plugin class the application.
    ''' </summary>
    Private Sub LoadPlugins(ByVal app As ActApplication)
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")
        If Not Directory.Exists(folder) Then Return
        For Each file As String In Directory.GetFiles(folder)
            If Not file.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each pluginType As Type In Assembly.LoadFrom(file).GetExportedTypes()
                If GetType(IPlugin).IsAssignableFrom(pluginType) AndAlso Not pluginType.IsAbstract Then
                    CType(Activator.CreateInstance(pluginType), IPlugin).OnLoad(app)
                End If
            Next
        Next
    End Sub

End Module
