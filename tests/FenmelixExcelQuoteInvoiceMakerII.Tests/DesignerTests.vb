Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports Microsoft.Win32
Imports Act.Framework
Imports Act.Framework.ComponentModel
Imports Fenmelix.ACTExpoTools
Imports Fenmelix.ExcelQuoteInvoiceMakerII.Button.Component

''' <summary>
''' The button on a layout in the CRM's layout designer: its verbs, its properties and its layout type.
''' </summary>
Public Class DesignerTests
    Implements IDisposable

    ''' <summary>
    ''' This is the add-on's registry key under the current user. Dispose removes it, passing False
    ''' so that a missing key raises nothing.
    ''' </summary>
    Private Const ADDON_KEY As String = "Software\Fenmelix\Excel Quote-Invoice Maker II"
    ''' <summary>
    ''' The surface hosts a UserControl root as the layout. Components made through its host get
    ''' designers, and those designers supply the verbs that RunVerb looks up.
    ''' </summary>
    Private ReadOnly _Surface As New DesignSurface(GetType(UserControl))
    Private ReadOnly _Host As IDesignerHost = CType(_Surface.GetService(GetType(IDesignerHost)), IDesignerHost)
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    ''' <summary>
    ''' A layout bound to the given record type carrying the button.
    ''' </summary>
    Private Function OnLayout(ByVal entityType As Type) As ExcelQuoteInvoiceMakerIIButton
        ' The entity list component is created first and sets the record type that the button's
        ' LayoutType then reports.
        CType(_Host.CreateComponent(GetType(MutableEntityListComponent)), MutableEntityListComponent).EntityType = entityType
        Return CType(_Host.CreateComponent(GetType(ExcelQuoteInvoiceMakerIIButton)), ExcelQuoteInvoiceMakerIIButton)
    End Function

    Private Sub RunVerb(ByVal button As ExcelQuoteInvoiceMakerIIButton, ByVal verbText As String, ByVal answer As Action(Of Form))
        For Each verb As DesignerVerb In _Host.GetDesigner(button).Verbs
            ' Only the verb with matching text runs, and OnDialog passes the dialog that the verb
            ' raises to answer.
            If verb.Text = verbText Then OnDialog(answer, Sub() verb.Invoke())
        Next
    End Sub

    ''' <summary>
    ''' All the controls of a dialog, nested ones included.
    ''' </summary>
    Private Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        ' The walk is depth first, with each control before its children, so it reaches the
        ' controls nested inside file dialogs.
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Types the file's path into an open file dialog and opens it.
    ''' </summary>
    Private Shared Sub OpenFile(ByVal dialog As Form, ByVal fileName As String)
        ' The file-name box is taken to be the first combo box with no text. The path goes there,
        ' and then the button labelled Open is clicked.
        Dim boxes As List(Of Control) = AllControls(dialog).FindAll(Function(c) TypeOf c Is ComboBox AndAlso c.Text = String.Empty)
        boxes(0).Text = fileName
        CType(AllControls(dialog).Find(Function(c) TypeOf c Is Windows.Forms.Button AndAlso c.Text = "Open"), Windows.Forms.Button).PerformClick()
    End Sub

    <Fact>
    Public Sub SelectTemplateOpensAtDefaultLocationThenAtTemplateFolder()
        Dim template As String = Path.Combine(_Folder, "Quote.xlsx")
        ' An empty file is enough for the dialog to list it.
        File.WriteAllText(template, "")
        ' DefaultTemplateLocation points at the temp folder, so the first dialog must show that
        ' folder's name.
        Registry.CurrentUser.CreateSubKey(ADDON_KEY).SetValue("DefaultTemplateLocation", _Folder)
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout(GetType(Contact))

        Dim shown As List(Of String) = Nothing
        RunVerb(button, "Select Template...", Sub(dialog)
                                                  shown = AllControls(dialog).ConvertAll(Function(c) c.Text)
                                                  OpenFile(dialog, template)
                                              End Sub)
        Assert.Contains(Path.GetFileName(_Folder), shown)
        Assert.Equal(template, button.Template)

        ' With Template set, the dialog opens in its folder, showing Quote.xlsx and the Excel
        ' filter. Closing it without choosing keeps Template.
        RunVerb(button, "Select Template...", Sub(dialog)
                                                  shown = AllControls(dialog).ConvertAll(Function(c) c.Text)
                                                  dialog.Close()
                                              End Sub)
        Assert.Contains("Excel Files (*.xlsx;*.xlsm)", shown)
        Assert.Contains("Quote.xlsx", shown)
        Assert.Equal(template, button.Template)
    End Sub

    <Fact>
    Public Sub SelectAutoNumberListsSchemesOfLayoutTypeAndSetsChosenOne()
        Dim schemes As RegistryKey = Registry.CurrentUser.CreateSubKey(AutoNumberSchemes.SCHEMES_KEY & "Company")
        ' Two Company schemes give the list names to choose between.
        schemes.SetValue("Quotes", 0)
        schemes.SetValue("Invoices", 7)
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout(GetType(Company))
        button.AutoNumber = "Invoices"

        Dim selected As Object = Nothing
        RunVerb(button, "Select AutoNumber...", Sub(dialog)
                                                    Dim list As ListBox = CType(AllControls(dialog).Find(Function(c) TypeOf c Is ListBox), ListBox)
                                                    selected = list.SelectedItem
                                                    list.SelectedItem = "Quotes"
                                                    dialog.AcceptButton.PerformClick()
                                                End Sub)
        ' The dialog opens with the button's current AutoNumber selected, and accepting it stores
        ' the new choice.
        Assert.Equal("Invoices", selected)
        Assert.Equal("Quotes", button.AutoNumber)
        Registry.CurrentUser.DeleteSubKeyTree(AutoNumberSchemes.SCHEMES_KEY & "Company")
    End Sub

    <Fact>
    Public Sub LayoutTypeComesFromLayoutComponentsAndPropertiesAreFiltered()
        Dim button As ExcelQuoteInvoiceMakerIIButton = OnLayout(GetType(Group))

        Assert.Equal(ACTFunctions.TableType.Group, button.LayoutType)
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(button)
        ' These run-time properties don't appear to the designer at all, while Template does.
        For Each hidden As String In {"ACTAPPL", "ThisAddon", "Plugin", "LayoutType", "Dock", "ContextMenuStrip"}
            Assert.Null(properties(hidden))
        Next
        Assert.NotNull(properties("Template"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(ADDON_KEY, False)
        ' Disposing the surface releases the components created on it.
        _Surface.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

End Class
