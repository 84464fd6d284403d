Imports Microsoft.Win32

''' <summary>
''' Settings kept as registry values under one key: the user's hive first, then the machine's.
''' </summary>
Public Class ApplicationSettings

    ''' <summary>
    ''' A text setting: its value name and the value used when no location holds it.
    ''' </summary>
    Public Class StringSetting
        Private _Key As String
        Private _DefaultValue As String

        Public Sub New(ByVal key As String, ByVal defaultValue As String)
            _Key = key
            _DefaultValue = defaultValue
        End Sub

        Public ReadOnly Property Key() As String
            Get
                Return _Key
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String
            Get
                Return _DefaultValue
            End Get
        End Property
    End Class

    Private _KeyPath As String

    Public Sub New(ByVal keyPath As String)
        _KeyPath = keyPath
    End Sub

    ''' <summary>
    ''' The setting's value from the user's settings, else from the machine's, else its default.
    ''' </summary>
    Public Function GetSettingFromAllLocations(ByVal setting As StringSetting) As String
        For Each key As RegistryKey In OpenLocations()
            Dim value As Object = key.GetValue(setting.Key)
            If value IsNot Nothing Then Return CStr(value)
        Next
        Return setting.DefaultValue
    End Function

    ''' <summary>
    ''' Keeps the setting's value in the user's settings.
    ''' </summary>
    Public Sub SaveSetting(ByVal setting As StringSetting, ByVal value As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(_KeyPath)
            key.SetValue(setting.Key, value)
        End Using
    End Sub

    ''' <summary>
    ''' The names of the settings kept in any location, each once.
    ''' </summary>
    Public Function GetSettingNames() As String()
        Dim names As New List(Of String)
        For Each key As RegistryKey In OpenLocations()
            For Each name As String In key.GetValueNames()
                If Not names.Contains(name) Then names.Add(name)
            Next
        Next
        Return names.ToArray()
    End Function

    ''' <summary>
    ''' The settings key in the user's hive, then in the machine's; a hive without it is skipped.
    ''' </summary>
    Private Iterator Function OpenLocations() As IEnumerable(Of RegistryKey)
        For Each hive As RegistryKey In New RegistryKey() {Registry.CurrentUser, Registry.LocalMachine}
            Using key As RegistryKey = hive.OpenSubKey(_KeyPath)
                If key IsNot Nothing Then Yield key
            End Using
        Next
    End Function

End Class
