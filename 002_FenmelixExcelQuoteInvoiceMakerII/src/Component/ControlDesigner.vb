' Provides design-time behaviour for the quote-invoice button on a layout. It hides a set of
' properties from the property grid and adds two verbs that open pickers for the button's Template
' and AutoNumber. Each picker handler casts the designed Control to the button type. It assigns
' the picked value only when the user confirms with OK, then raises a change notification so the
' edit is recorded.
Imports Act.Shared.ComponentModel
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports Act.Framework
Imports Fenmelix.ACTExpoTools

Namespace Component
Public Class ControlDesigner
    Inherits LayoutControlDesigner

    ''' <summary>
    ''' Initialization method
    ''' </summary>
    ''' <param name="defaultValues">Inherited</param>
    ''' <remarks>Refer to Act.Shared.ComponentModel.componentdesigner.initializenewcomponent for more information</remarks>
    Public Overrides Sub InitializeNewComponent(ByVal defaultValues As IDictionary)
        MyBase.InitializeNewComponent(defaultValues)
    End Sub

    ''' <summary>
    ''' Filters the design object's properties.
    ''' </summary>
    ''' <param name="properties"></param>
    ''' <remarks>Refer to act.shared.componentmodel.componentdesigner.prefilterproperties for more information</remarks>
    Protected Overloads Overrides Sub PreFilterProperties(ByVal properties As System.Collections.IDictionary)
        ' hide a few properties
        properties.Remove("ImageList")
        ' IDictionary.Remove leaves the dictionary unchanged when a key is absent, so names the
        ' control lacks cause no error.
        properties.Remove("ImageIndex")
        properties.Remove("AllowDrop")
        properties.Remove("ContextMenu")
        properties.Remove("DialogResult")
        properties.Remove("Modifiers")
        properties.Remove("CausesValidation")
        properties.Remove("Anchor")
        properties.Remove("Dock")
        properties.Remove("ListComponent")
        properties.Remove("ImeMode")
        properties.Remove("AutoScroll")
        properties.Remove("AutoScrollMargin")
        properties.Remove("AutoScrollMinSize")
        properties.Remove("DockPadding")
        properties.Remove("ACTAPPL")
        properties.Remove("ThisAddon")
        properties.Remove("Plugin")
        properties.Remove("Name")
        properties.Remove("LayoutType")
        properties.Remove("ContextMenuStrip")
        MyBase.PreFilterProperties(properties)
    End Sub

    ''' <summary>
    ''' This code returns some basic DesignerVerbs for the designer
    ''' </summary>
    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            ' A new collection is built on each read of Verbs; the first verb opens the template
            ' picker and the second the autonumber picker.
            Dim myVerbs As DesignerVerbCollection = New DesignerVerbCollection
            myVerbs.Add(New DesignerVerb("Select Template...", New EventHandler(AddressOf SelectTemplate)))
            myVerbs.Add(New DesignerVerb("Select AutoNumber...", New EventHandler(AddressOf SelectScheme)))
            Return myVerbs
        End Get
    End Property


    Private Sub SelectTemplate(ByVal sender As Object, ByVal e As EventArgs)
        ' The implicit conversion only succeeds when the designed control is the quote-invoice
        ' button.
        Dim myButton As ExcelQuoteInvoiceMakerIIButton = Control
        Dim myFileDialog As New OpenFileDialog
        Dim layoutType As ACTFunctions.TableType
        layoutType = ACTExpoTools.ACTFunctions.GetTableTypeFromView(myButton.ACTAPPL)

        myFileDialog.Filter = "Excel Files (*.xlsx;*.xlsm)|*.xlsx;*.xlsm"

        ' If the stored template still exists, the dialog opens in its folder with its name
        ' preselected. If the stored path is gone, the dialog opens at its default location. If
        ' Template is empty, the dialog starts in the configured template folder.
        If myButton.Template <> String.Empty Then
            Dim myFileInfo As New System.IO.FileInfo(myButton.Template)
            If myFileInfo.Exists Then
                myFileDialog.InitialDirectory = myFileInfo.DirectoryName
                myFileDialog.FileName = myFileInfo.Name
            End If
        Else
            myFileDialog.InitialDirectory = ThisAddon.ApplicationSettings.GetSettingFromAllLocations(TEMPLATE_FOLDER)
        End If

        If myFileDialog.ShowDialog() = DialogResult.OK Then
            myButton.Template = myFileDialog.FileName
            ' Tells the designer host that the button changed, so the new Template counts as an
            ' edit to the layout.
            RaiseComponentChanged(Nothing, Nothing, Nothing)
        End If
    End Sub

    Private Sub SelectScheme(ByVal sender As Object, ByVal e As EventArgs)
        Dim myButton As ExcelQuoteInvoiceMakerIIButton = Control
        ' On OK, ReturnedValue replaces AutoNumber. Because that setter ignores Nothing, a Nothing
        ' result keeps the old scheme.
        Dim dlg As New frmSelect(myButton.LayoutType, myButton.AutoNumber)

        If dlg.ShowDialog() = DialogResult.OK Then
            myButton.AutoNumber = dlg.ReturnedValue
            RaiseComponentChanged(Nothing, Nothing, Nothing)
        End If
    End Sub
End Class
End Namespace
