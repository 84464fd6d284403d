' Wraps one Excel defined name and its value, normalising the name and then reading fields from it
' by position. Character 5 picks the record type, and the text from character 7 on is the field's
' display name. That display name is looked up in the matching section of an OldIniFile to get the
' field's real name.
Imports ExcelQuoteInvoiceMakerAddInII.Files

Public Class NamedRange
    Public Property Name() As String
    Public Property Value() As Object

    Private _iniFieldFile As OldIniFile
    Private _fieldRealName As String

    ''' <summary>
    ''' Drops any sheet qualifier before "!" and turns the sequences "?..?", "?.?" and "??" into
    ''' "/", "-" and a space, so "Sheet1!ACT_C_Main??Phone" becomes "ACT_C_Main Phone".
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal value As Object, ByVal iniFieldFile As OldIniFile)
        If name.Contains("!") Then
            name = name.Substring(name.IndexOf("!") + 1)
        End If
        name = Replace(name, "?..?", "/")
        name = Replace(name, "?.?", "-")
        name = Replace(name, "??", " ")
        Me.Name = name
        Me.Value = value
        _iniFieldFile = iniFieldFile
    End Sub

    Public ReadOnly Property Type() As ReturnedData.TypeOfMainSourceRecord
        Get
            Select Case Me.Prefix
                Case "C"
                    Return ReturnedData.TypeOfMainSourceRecord.Contact
                Case "Y"
                    Return ReturnedData.TypeOfMainSourceRecord.Company
                Case "G"
                    Return ReturnedData.TypeOfMainSourceRecord.Group
                Case "O"
                    Return ReturnedData.TypeOfMainSourceRecord.Opportunity
                Case Else
                    Return ReturnedData.TypeOfMainSourceRecord.Other
            End Select
        End Get
    End Property

    Public ReadOnly Property Prefix() As String
        Get
            ' Needs a name of at least five characters; "ACT_C_Phone" gives "C", which Type maps
            ' to Contact.
            Return Name.Substring(4, 1)
        End Get
    End Property

    Public Function isReturnToAct() As Boolean
        Return Me.Name.Length >= 6 AndAlso Me.Name.Substring(0, 4) = "ACT_"
    End Function

    Public Function FieldDisplayName() As String
        Return Replace(Me.Name.Substring(6), "??", " ")
    End Function

    ''' <summary>
    ''' The lookup runs once and its result is cached in _fieldRealName; with no OldIniFile this
    ''' returns Nothing.
    ''' </summary>
    Public Function FieldRealName() As String
        If _fieldRealName Is Nothing AndAlso _iniFieldFile IsNot Nothing Then
            _fieldRealName = _iniFieldFile.GetKeyValue(GetFieldSection(), Me.FieldDisplayName)
        End If
        Return _fieldRealName
    End Function

    Private Function GetFieldSection() As String
        Select Case Me.Type
            Case ReturnedData.TypeOfMainSourceRecord.Contact
                Return "ContactFields"
            Case ReturnedData.TypeOfMainSourceRecord.Company
                Return "CompanyFields"
            Case ReturnedData.TypeOfMainSourceRecord.Group
                Return "GroupFields"
            Case ReturnedData.TypeOfMainSourceRecord.Opportunity
                Return "OppFields"
            Case Else
                Return Nothing
        End Select
    End Function

End Class
