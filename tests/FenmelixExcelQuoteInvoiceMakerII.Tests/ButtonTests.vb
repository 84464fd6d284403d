Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports Act.Framework
Imports Act.UI
Imports Fenmelix.ACTExpoTools
Imports Fenmelix.ExcelQuoteInvoiceMakerII.Button.Component

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The button on a layout at run time, with its plugin absent or present in the Plugins folder beside the program.
''' </summary>
Public Class ButtonTests

    ''' <summary>
    ''' Every test shares this folder, and tests here delete or fill it; the assembly attribute
    ''' above runs them one at a time.
    ''' </summary>
    Private Shared ReadOnly PluginsFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")

    ''' <summary>
    ''' Puts the test plugin in the Plugins folder and loads it as the CRM does, handing it the application.
    ''' </summary>
    Private Shared Function LoadTestPlugin(ByVal app As ActApplication) As Assembly
        Directory.CreateDirectory(PluginsFolder)
        Dim pluginFile As String = Path.Combine(PluginsFolder, "Fenmelix.ExcelQuoteInvoiceMakerII.DLL")
        ' The test plugin is copied only when no plugin file is there yet, so an earlier copy is
        ' loaded as it stands.
        If Not File.Exists(pluginFile) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestPlugin", "Fenmelix.ExcelQuoteInvoiceMakerII.dll"), pluginFile)
        Dim plugin As Assembly = Assembly.LoadFrom(pluginFile)
        CType(plugin.CreateInstance("Fenmelix.ExcelQuoteInvoiceMakerII.Plugin"), IPlugin).OnLoad(app)
        Return plugin
    End Function

    Private Shared Function OnLayout() As ExcelQuoteInvoiceMakerIIButton
        Dim layout As New Form
        Dim button As New ExcelQuoteInvoiceMakerIIButton
        layout.Controls.Add(button)
        ' Showing the layout form gives the button and its inner Windows Forms button handles
        ' before they are clicked.
        layout.Show()
        Return button
    End Function

    Private Shared Sub Click(ByVal button As ExcelQuoteInvoiceMakerIIButton)
        ' The button's first child is the Windows Forms button that takes the click.
        CType(button.Controls(0), Windows.Forms.Button).PerformClick()
    End Sub

    <Fact>
    Public Sub ClickWithoutPluginFileDoesNothing()
        ' With the folder gone there is no plugin file, so the click must raise no message and
        ' leave Plugin as Nothing.
        If Directory.Exists(PluginsFolder) Then Directory.Delete(PluginsFolder, True)
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout()

        Assert.Empty(Answer(Sub()
                                Click(button)
                                ' DoEvents runs any messages the click posted before the
                                ' assertions look.
                                Application.DoEvents()
                            End Sub))
        Assert.Null(button.Plugin)
    End Sub

    <Fact>
    Public Sub ClickWhenClsButtonCannotBeCreatedSavesRecordRetriesAndTells()
        Dim contact As New Contact
        Dim app As New ActApplication(New ActFramework) With {.CurrentView = New ActView(contact)}
        Dim plugin As Assembly = LoadTestPlugin(app)
        Dim attempts As FieldInfo = plugin.GetType("Fenmelix.ExcelQuoteInvoiceMakerII.clsButton").GetField("Attempts")
        ' Attempts is a shared counter in the test plugin. It is reset because the same loaded
        ' assembly serves every test.
        attempts.SetValue(Nothing, 0)
        contact("Company") = "Northwind"
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout()

        Assert.Contains("Unable to create an instance of the button!", Answer(Sub() Click(button)))
        ' The edited record is no longer dirty, so it was saved. Attempts reads 2, so creation was
        ' tried twice before the message.
        Assert.False(contact.IsDirty)
        Assert.Equal(2, attempts.GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub LayoutTypeAtRunTimeComesFromCurrentView()
        LoadTestPlugin(New ActApplication(New ActFramework) With {.CurrentView = New ActView(New Opportunity)})
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout()

        ' At run time the layout type follows the record of the current view handed to the plugin.
        Assert.Equal(ACTFunctions.TableType.Opportunity, button.LayoutType)
    End Sub

    <Fact>
    Public Sub AppearancePassesThroughAndButtonFillsControl()
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout()
        Dim inner As Windows.Forms.Button = CType(button.Controls(0), Windows.Forms.Button)
        Dim picture As New Bitmap(8, 8)

        button.ButtonText = "Quote"
        button.FlatStyle = FlatStyle.Flat
        button.Image = picture
        button.ImageAlign = ContentAlignment.TopLeft
        button.TextAlign = ContentAlignment.BottomRight
        Assert.Equal("Quote", inner.Text)
        Assert.Equal(FlatStyle.Flat, inner.FlatStyle)
        Assert.Same(picture, inner.Image)
        Assert.Equal(ContentAlignment.TopLeft, inner.ImageAlign)
        Assert.Equal(ContentAlignment.BottomRight, inner.TextAlign)

        button.Size = New Size(200, 60)
        Assert.Equal(New Size(200, 60), inner.Size)
        ' Asking for width 0 and height 50 gives 4 by 50: the width is raised to 4 and the height
        ' is kept.
        button.SetBounds(0, 0, 0, 50)
        Assert.Equal(New Size(4, 50), button.Size)
    End Sub

    <Fact>
    Public Sub TemplateAndAutoNumberIgnoreNothing()
        Dim button As New ExcelQuoteInvoiceMakerIIButton
        button.Template = "Quote.xlsx"
        button.AutoNumber = "Invoices"

        ' Both setters ignore Nothing, so the earlier values stay; UseDefaultFileFormat starts
        ' False.
        button.Template = Nothing
        button.AutoNumber = Nothing
        Assert.Equal("Quote.xlsx", button.Template)
        Assert.Equal("Invoices", button.AutoNumber)
        Assert.False(button.UseDefaultFileFormat)
    End Sub

End Class
