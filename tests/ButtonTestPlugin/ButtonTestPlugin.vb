''' <summary>
''' Keeps the application that the host hands the plugin, as the real plugin does.
''' </summary>
Public Class Plugin
    Implements Act.UI.IPlugin

    Private Shared _ACTAPPL As Act.UI.ActApplication

    Public Sub OnLoad(ByVal application As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
        _ACTAPPL = application
    End Sub

    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
        _ACTAPPL = Nothing
    End Sub

    Public ReadOnly Property ACTAPPL() As Act.UI.ActApplication
        Get
            Return _ACTAPPL
        End Get
    End Property
End Class

''' <summary>
''' Counts the attempts to create it and refuses every one.
''' </summary>
Public Class clsButton
    Public Shared Attempts As Integer

    Public Sub New()
        Attempts += 1
        Throw New InvalidOperationException("clsButton refused")
    End Sub
End Class
