Imports System.IO
Imports System.Reflection

''' <summary>
''' One Fenmelix addon of the CRM: its name, its data folder and its settings.
''' </summary>
Public Class FenmelixAddon

    Public Enum ActVersion
        v10
    End Enum

    Private _Name As String
    Private _Id As Integer
    Private _ActVersion As ActVersion
    Private _DataFolder As String
    Private _Version As String
    Private _ApplicationSettings As ApplicationSettings

    ''' <summary>
    ''' An empty customDataFolder or customSettingsKey keeps the default per-user folder and settings key
    ''' under Fenmelix\name.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal id As Integer, ByVal actVersion As ActVersion, ByVal customDataFolder As String, ByVal customSettingsKey As String)
        _Name = name
        _Id = id
        _ActVersion = actVersion
        If customDataFolder <> String.Empty Then
            _DataFolder = customDataFolder
        Else
            _DataFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Fenmelix"), name)
        End If
        If customSettingsKey = String.Empty Then customSettingsKey = "Software\Fenmelix\" & name
        _ApplicationSettings = New ApplicationSettings(customSettingsKey)
        ' The version is the one of the assembly that creates the addon (the product itself).
        _Version = Assembly.GetCallingAssembly().GetName().Version.ToString()
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' The per-user folder for this addon's data, created on first use.
    ''' </summary>
    Public ReadOnly Property DataFolder() As String
        Get
            Directory.CreateDirectory(_DataFolder)
            Return _DataFolder
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property

    Public ReadOnly Property ApplicationSettings() As ApplicationSettings
        Get
            Return _ApplicationSettings
        End Get
    End Property

End Class
