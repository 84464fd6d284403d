Imports Act.UI

''' <summary>
''' The class the CRM loads from its Plugins folder. The application it hands over and the addon are
''' kept once for the whole plugin, so every new Plugin object returns them.
''' </summary>
Public Class Plugin
    Implements IPlugin

    Private Shared _ACTAPPL As ActApplication

    Public Sub OnLoad(ByVal application As ActApplication) Implements IPlugin.OnLoad
        _ACTAPPL = application
    End Sub

    Public Sub OnUnLoad() Implements IPlugin.OnUnLoad
        _ACTAPPL = Nothing
    End Sub

    Public ReadOnly Property ACTAPPL() As ActApplication
        Get
            Return _ACTAPPL
        End Get
    End Property

    Public ReadOnly Property ThisAddon() As Fenmelix.ACTExpoTools.FenmelixAddon
        Get
            Return modAddon.ThisAddon
        End Get
    End Property

End Class
