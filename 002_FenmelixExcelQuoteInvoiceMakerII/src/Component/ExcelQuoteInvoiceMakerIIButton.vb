Imports Act.Shared.ComponentModel
Imports Act.UI
Imports Act.Framework.ComponentModel
Imports Fenmelix.ACTExpoTools
Imports System.Windows.Forms
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace Component
''' <summary>
''' The layout designer uses ControlDesigner for this control, which adds the template and scheme
''' verbs and hides the plugin-related properties.
''' </summary>
<Designer(GetType(ControlDesigner)), LayoutToolboxItemFriendlyName()> _
<ToolboxItemFilter("Standard"), Tabable(True), CustomControl(True)> _
Public Class ExcelQuoteInvoiceMakerIIButton
    Inherits EQIMButtonCtl

#Region " Declarations "

    ' --> We need to keep this information public
    Public Shared CLSBUTTON_INSTANCE As String = "Fenmelix.ExcelQuoteInvoiceMakerII.clsButton" 'Class within the plugin prockect
    ''' <summary>
    ''' CreateInstance looks these names up by full type name, so they must match the classes in the
    ''' plugin exactly.
    ''' </summary>
    Public Shared PLUGIN_INSTANCE As String = "Fenmelix.ExcelQuoteInvoiceMakerII.Plugin" 'Class within the plugin prockect
    Public Shared PLUGIN_DLL As String = "Fenmelix.ExcelQuoteInvoiceMakerII.DLL" 'Name of the plugin file itself
    ' --> We need these variables mainly for designer and/or ACTAPPL when used without the addon.
    Private _ACTAPPL As Act.UI.ActApplication
    Private _Addon As Object
    Private dataSource As MutableEntityListComponent
    Private ListManager As CurrencyManager
    Private _Field As DBFieldDescriptor
    Private _LayoutType As ACTFunctions.TableType
    Private _Plugin As Assembly = Nothing

#End Region

#Region " Events "

    Public Sub New()
        ' --> Make sure that code is not running in design mode (the site is set only after the
        ' constructor, so the click checks again)
        If Not Me.DesignMode Then

            AddHandler Button1.Click, AddressOf Button_Click

        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the plugin file is absent or in design mode. A failing CreateInstance only
    ''' leaves ObjButton empty. Saving the current record and trying once more is the only retry
    ''' before the error message.
    ''' </summary>
    Public Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Plugin IsNot Nothing AndAlso Not Me.DesignMode Then
            ' The plugin is indeed present
            ' We try to create an instance of this complex object
            Dim ObjButton As Object = Nothing
            Try
                ObjButton = Plugin.CreateInstance(CLSBUTTON_INSTANCE)
            Catch ex As Exception
            End Try

            ' Late-bound call. The plugin's Clicked receives the template path, the scheme, the
            ' layout type and the file-format flag as True or False.
            If ObjButton IsNot Nothing Then
                ' If the plugin is there, then we call the plugin's class to do all the work.
                ObjButton.Clicked(Template, AutoNumber, LayoutType, CStr(UseDefaultFileFormat))
            Else
                ' If the object is missing, we try to save the current record and try again
                Try
                    ACTFunctions.SaveCurrentRecord(ACTAPPL)
                Catch ex As Exception
                End Try
                ' Let's try again to create an instance of our class
                Try
                    ObjButton = Plugin.CreateInstance(CLSBUTTON_INSTANCE)
                Catch ex As Exception
                End Try

                If ObjButton IsNot Nothing Then
                    ' If this time our object is present, we can call the right function
                    ObjButton.Clicked(Template, AutoNumber, LayoutType, CStr(UseDefaultFileFormat))
                Else
                    ' The object is still not instanciated right... just display an error message to the user
                    MsgBox("Unable to create an instance of the button!")
                End If
            End If

        End If
    End Sub

    Protected Overrides Sub SetBoundsCore(ByVal x As Integer, _
    ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, _
    ByVal specified As BoundsSpecified)
        ' Keeps the control at least 4 by 4 pixels. For example, a request of 0 by 50 becomes 4 by
        ' 50.
        If width < 4 Then
            width = 4
        End If

        If height < 4 Then
            height = 4
        End If

        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

#End Region

#Region " Public Properties "

    Public Shared ReadOnly Property LayoutToolboxFriendlyName() As String
        Get
            Return "Excel Quote-Invoice Maker II Button"
        End Get
    End Property

    Public ReadOnly Property version() As String
        Get
            Return ThisAddon.Version
        End Get
    End Property

    Public ReadOnly Property ACTAPPL() As Act.UI.ActApplication
        Get
            ' Only a non-empty result is cached. While it stays Nothing, every read creates a new
            ' plugin object and asks again.
            If _ACTAPPL Is Nothing Then
                Try
                    If Plugin IsNot Nothing Then
                        Dim PlugInObj As Object = Plugin.CreateInstance(PLUGIN_INSTANCE)
                        _ACTAPPL = PlugInObj.ACTAPPL
                    End If
                Catch ex As Exception

                End Try

            End If

            Return _ACTAPPL
        End Get
    End Property

    Public ReadOnly Property ThisAddon() As Object
        Get
            ' Same caching as ACTAPPL.
            If _Addon Is Nothing Then
                Try
                    If Plugin IsNot Nothing Then
                        Dim PlugInObj As Object = Plugin.CreateInstance(PLUGIN_INSTANCE)
                        _Addon = PlugInObj.ThisAddon
                    End If
                Catch ex As Exception

                End Try

            End If

            Return _Addon
        End Get
    End Property

    Public ReadOnly Property Plugin() As Assembly
        Get
            If _Plugin Is Nothing Then
                Try
                    ' Looks only in the Plugins folder beside the running application. A missing
                    ' file returns Nothing and is checked again on the next read.
                    Dim pluginFile As New FileInfo(My.Application.Info.DirectoryPath & "\Plugins\" & PLUGIN_DLL)
                    If pluginFile.Exists Then
                        _Plugin = Assembly.LoadFrom(pluginFile.FullName)
                    End If
                    ' Via this object, we now have access to all public classes, subs, functions, properties in the plugin.
                Catch ex As Exception
                End Try
            End If
            Return _Plugin
        End Get
    End Property

    Public ReadOnly Property LayoutType() As ACTFunctions.TableType
        Get
            ' The enum's zero value counts as not yet known, so a zero result is looked up again
            ' on every read. In design mode the type comes from scanning the layout's components,
            ' otherwise from the current view. Any failure returns the zero value.
            If _LayoutType = Nothing Then
                Try
                    If DesignMode Then
                        _LayoutType = Layouts.IdentifyTypeOfLayoutThroughScanning(Site.Container.Components)
                    Else
                        _LayoutType = ACTFunctions.GetTableTypeFromView(ACTAPPL)
                    End If

                Catch ex As Exception

                End Try
            End If
            Return _LayoutType
        End Get
    End Property

#End Region

End Class
End Namespace
