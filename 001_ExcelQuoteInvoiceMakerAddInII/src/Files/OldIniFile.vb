' Reads and writes an INI-format file through the Windows private-profile API, using the path in
' _FileFullPath for every call. Reads fill fixed-size buffers and split the null-separated lists
' the API returns into ArrayLists; writes and deletions turn the API's nonzero-on-success result
' into a Boolean. Most methods rethrow any exception wrapped in a new Exception whose message
' names the file.
Imports System.Text
Imports System.Collections.Specialized

Namespace Files
Public Class OldIniFile

    Private _FileFullPath As String

    ''' <summary>
    ''' Buffer size for values and for the section-name list; MAX_ENTRY1 sizes the key-name list.
    ''' </summary>
    Private Const MAX_ENTRY As Integer = 32768
    Private Const MAX_ENTRY1 As Integer = 65535

    Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer As Byte(), ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileSection Lib "kernel32.dll" Alias "WritePrivateProfileSectionA" (ByVal lpAppName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Retrieve the value for a given section in your inifile using Key Value
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, ByVal lpDefault As String, <Out()> ByVal lpReturnedString() As Char, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Sub New(ByVal FullPath As String)
        _FileFullPath = FullPath
    End Sub
    ''' <summary>
    ''' Changing this redirects later calls, since each one reads Filename at call time.
    ''' </summary>
    Public Property Filename() As String
        Get
            Return _FileFullPath
        End Get
        Set(ByVal Value As String)
            _FileFullPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Tries the key in lower case and, only if the result is empty, again in upper case, reusing
    ''' the same buffer; a nonempty default therefore stops the second lookup.
    ''' </summary>
    Public Function GetKeyValue(ByVal section As String, ByVal key As String, ByVal defVal As String) As String
        Try
            Dim tmpStr As New StringBuilder(MAX_ENTRY)
            ' The StringBuilder argument selects the ANSI declaration.
            GetPrivateProfileString(section, key.ToLower, defVal, tmpStr, MAX_ENTRY, Filename)
            If tmpStr.ToString = "" Then
                GetPrivateProfileString(section, key.ToUpper, defVal, tmpStr, MAX_ENTRY, Filename)
            End If
            Return tmpStr.ToString
        Catch ex As Exception
            Throw New Exception("Unable to retrieve data from the data file" + Microsoft.VisualBasic.vbCrLf + _FileFullPath, ex)
        End Try
    End Function

    Public Function GetKeyValue(ByVal section As String, ByVal key As String) As String
        Return GetKeyValue(section, key, "")
    End Function

    ''' <summary>
    ''' The API creates the section and key when they do not exist yet.
    ''' </summary>
    Public Function SetKeyValue(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Try
            Dim Result As Integer
            Result = WritePrivateProfileString(section, key, value, Filename)
            Return (Result <> 0)
        Catch ex As Exception
            Throw New Exception("Unable to write to the data file" + Microsoft.VisualBasic.vbCrLf + _FileFullPath, ex)
        End Try
    End Function

    Public Function DeleteKey(ByVal section As String, ByVal key As String) As Boolean
        Try
            Dim Result As Integer
            ' Passing Nothing as the value makes the API remove the key.
            Result = WritePrivateProfileString(section, key, Nothing, Filename)
            Return (Result <> 0)
        Catch ex As Exception
            Throw New Exception("Unable to delete a key in the data file" + Microsoft.VisualBasic.vbCrLf + _FileFullPath, ex)
        End Try
    End Function

    Public Function DeleteSection(ByVal section As String) As Boolean
        Try
            Dim Result As Integer
            ' Nothing is passed as the section contents; the result reflects only the API's return
            ' code.
            Result = WritePrivateProfileSection(section, Nothing, Filename)
            Return (Result <> 0)
        Catch ex As Exception
            Throw New Exception("Unable to delete a section in the data file" + Microsoft.VisualBasic.vbCrLf + _FileFullPath, ex)
        End Try
    End Function

    ''' <summary>
    ''' Each name arrives ended by a null, so sections [A] and [B] give "A\0B\0\0"; trimming the
    ''' nulls and splitting on null yields "A" and "B".
    ''' </summary>
    Public Function GetSectionNames() As ArrayList
        Try
            Dim Temp As Byte() = New Byte(MAX_ENTRY) {}
            GetPrivateProfileSectionNames(Temp, MAX_ENTRY, Filename)
            Dim SecString As String = Encoding.ASCII.GetString(Temp).Trim(New Char(0) {})
            Dim SecList As String() = SecString.Split(New Char(0) {})
            Return New ArrayList(SecList)
        Catch ex As Exception
            Throw New Exception("Unable to get section names from the data file" + Microsoft.VisualBasic.vbCrLf + _FileFullPath, ex)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing key asks the API for every key name in the section, null-separated, and the Char()
    ''' buffer selects the Auto declaration.
    ''' </summary>
    Public Function GetSectionKeys(ByVal SectionName As String) As ArrayList
        Dim buffer As Char() = New Char(MAX_ENTRY1) {}
        Dim currentKey As New StringBuilder
        Dim ParsedStringList As New StringCollection
        Dim NullcharCount As Integer = 0
        Dim Result As Integer = GetPrivateProfileString(SectionName, Nothing, "", buffer, MAX_ENTRY1, Filename)

        ' A null closes the current name and adds it; on reaching a second null in a row the loop
        ' adds the empty text between them and stops. For "a\0b\0\0", "a" is added at index 1 and
        ' "b" at index 3.
        For i As Integer = 0 To Result
            If CStr(buffer(i)) <> vbNullChar Then
                NullcharCount = 0
                currentKey.Append(buffer(i))
            Else
                ParsedStringList.Add(currentKey.ToString)
                currentKey.Length = 0
                NullcharCount = NullcharCount + 1
                If NullcharCount > 1 Then
                    Exit For
                End If
            End If
        Next
        Return New ArrayList(ParsedStringList)
    End Function

End Class
End Namespace
