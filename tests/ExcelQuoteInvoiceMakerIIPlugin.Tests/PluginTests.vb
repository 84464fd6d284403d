Imports System.IO
Imports System.Reflection
Imports Act.Framework
Imports Act.UI
Imports Microsoft.Win32
Imports Fenmelix.ACTExpoTools
Imports Fenmelix.ExcelQuoteInvoiceMakerII.Button.Component

''' <summary>
''' The plugin in the Plugins folder beside the program, run through the layout button's own click.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder, so the template and the documents saved
    ''' beside it never mix between tests; Dispose deletes the folder with all its contents.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _Template As String = Path.Combine(_Folder, "Quote.xlsx")

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    ''' <summary>
    ''' Loads the plugin as the CRM does, handing it an application showing the record, and puts the button on a layout.
    ''' </summary>
    Private Shared Function ButtonOnLayout(ByVal app As ActApplication, ByVal template As String) As ExcelQuoteInvoiceMakerIIButton
        ' The plugin is loaded from the Plugins folder beside the test binaries, and OnLoad hands
        ' it the application whose current view supplies the record.
        Dim plugin As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins", "Fenmelix.ExcelQuoteInvoiceMakerII.DLL"))
        CType(plugin.CreateInstance("Fenmelix.ExcelQuoteInvoiceMakerII.Plugin"), IPlugin).OnLoad(app)
        Dim layout As New Form
        Dim button As New ExcelQuoteInvoiceMakerIIButton With {.Template = template, .UseDefaultFileFormat = True}
        layout.Controls.Add(button)
        layout.Show()
        Return button
    End Function

    Private Sub WriteTemplate(ByVal ParamArray placeholders As String())
        Dim book As Excel.Workbook = New Excel.Application().Workbooks.Add()
        Dim sheet As Excel.Worksheet = book.Worksheets(1)
        ' Placeholder n goes to row n of column A, which is the column ClickAndRead reads back.
        For row As Integer = 1 To placeholders.Length
            sheet.Cells(row, 1).Value = placeholders(row - 1)
        Next
        book.SaveAs(_Template)
    End Sub

    ''' <summary>
    ''' Clicks the button and reads column A of the document the plugin saved beside the template.
    ''' </summary>
    Private Function ClickAndRead(ByVal button As ExcelQuoteInvoiceMakerIIButton, ByVal rows As Integer) As List(Of String)
        CType(button.Controls(0), Windows.Forms.Button).PerformClick()
        ' The saved document is the one .xlsx that isn't the template; Array.Find gives Nothing if
        ' the click saved none.
        Dim saved As String = Array.Find(Directory.GetFiles(_Folder, "*.xlsx"), Function(f) f <> _Template)
        Dim sheet As Excel.Worksheet = New Excel.Application().Workbooks.Open(saved).Worksheets(1)
        ' Deleting the document leaves only the template, so the next click's document is the one
        ' found.
        File.Delete(saved)
        Dim values As New List(Of String)
        For row As Integer = 1 To rows
            ' CStr turns an empty cell's Nothing into an empty string, which is how a missing row
            ' shows.
            values.Add(CStr(sheet.Cells(row, 1).Value))
        Next
        Return values
    End Function

    <Fact>
    Public Sub ContactLayoutFillsFieldsAndNextAutoNumber()
        Dim contact As New Contact
        contact("Company") = "Northwind Ltd"
        contact("Phone") = "+1 555 0100"
        ' The Contact scheme Quotes starts at 41. The first click fills 42 and the second 43, so
        ' each click advances the stored number.
        Registry.CurrentUser.CreateSubKey(AutoNumberSchemes.SCHEMES_KEY & "Contact").SetValue("Quotes", "41")
        WriteTemplate("[[C:Company]]", "[[C:Phone]]", "Quote [[V:AutoNumber]]")
        Dim button As ExcelQuoteInvoiceMakerIIButton = ButtonOnLayout(New ActApplication(New ActFramework) With {.CurrentView = New ActView(contact)}, _Template)
        button.AutoNumber = "Quotes"

        Assert.Equal({"Northwind Ltd", "+1 555 0100", "Quote 42"}, ClickAndRead(button, 3))
        Assert.Equal("Quote 43", ClickAndRead(button, 3)(2))
        Registry.CurrentUser.DeleteSubKeyTree(AutoNumberSchemes.SCHEMES_KEY & "Contact")
    End Sub

    <Fact>
    Public Sub OpportunityLayoutFillsRowsAndEmptiesMissingOnes()
        Dim opportunity As New Opportunity
        opportunity("Amount") = "1250"
        For Each name As String In {"Chair", "Desk"}
            Dim product As New Product
            product("Name") = name
            opportunity.Products.Add(product)
        Next
        ' Amount.Row1 takes the opportunity's 1250 and Name.Row2 takes the second product, Desk.
        ' There is no second opportunity row, so Amount.Row2 comes out empty.
        WriteTemplate("[[O:Amount.Row1]]", "[[P:Name.Row2]]", "[[O:Amount.Row2]]")
        Dim button As ExcelQuoteInvoiceMakerIIButton = ButtonOnLayout(New ActApplication(New ActFramework) With {.CurrentView = New ActView(opportunity)}, _Template)

        Assert.Equal({"1250", "Desk", ""}, ClickAndRead(button, 3))
    End Sub

    <Fact>
    Public Sub ButtonReadsApplicationAndAddonFromPlugin()
        Dim app As New ActApplication(New ActFramework)
        Dim button As ExcelQuoteInvoiceMakerIIButton = ButtonOnLayout(app, _Template)

        ' The application the button holds is the very object handed to OnLoad, and the version it
        ' reports is the plugin DLL's assembly version.
        Assert.Same(app, button.ACTAPPL)
        Assert.Equal(AssemblyName.GetAssemblyName(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins", "Fenmelix.ExcelQuoteInvoiceMakerII.DLL")).Version.ToString(), button.version)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

End Class
