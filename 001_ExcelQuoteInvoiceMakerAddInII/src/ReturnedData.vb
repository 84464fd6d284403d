''' <summary>
''' Holds the settings for one return of data as eight fields and round-trips them through a
''' caret-delimited string. SendToRegistry stores that string in the settings store, and
''' GetReturnedData rebuilds an instance from it, reading the fields in the same order.
''' </summary>
Public Class ReturnedData

    Public Enum TypeOfReturn
        History
        ValuesOnly
        HistoryAndValues

    End Enum


    Public Enum TypeOfMainSourceRecord
        Other
        Contact
        Company
        Group
        Opportunity
    End Enum

    Public Property ReturnType As TypeOfReturn
    Public Property MainSourceRecordType As TypeOfMainSourceRecord
    Public Property MainRecordID As String
    Public Property Attach As Boolean
    Public Property CreateHistory As Boolean
    Public Property Regarding As String
    Public Property AttachmentPath As String
    Public Property DataFileName As String


    Public Sub New()

    End Sub

    Public ReadOnly Property ToString As String
        Get
            ' Enums and Booleans are written as integers, and CInt(True) is -1, so a
            ' HistoryAndValues, Company return with Attach set begins "2^2^id^-1^0^".
            Return String.Format("{0}^{1}^{2}^{3}^{4}^{5}^{6}^{7}", CInt(ReturnType), CInt(MainSourceRecordType), MainRecordID, CInt(Attach), CInt(CreateHistory), Regarding, AttachmentPath, DataFileName)
        End Get
    End Property

    Public Sub SendToRegistry()
        ' Each call overwrites the single "Return" value under the "Temp" section.
        SaveSetting("Excel Quote-Invoice Maker\Settings", "Temp", "Return", Me.ToString)
    End Sub

    Public Shared Function GetReturnedData(ByVal stringValue As String) As ReturnedData
        Dim aReturn As New ReturnedData
        ' At least eight parts are needed, or indexing throws, and a caret inside any text field
        ' shifts every later field.
        Dim aArray() As String = Split(stringValue, "^")
        aReturn.ReturnType = CInt(aArray(0))
        aReturn.MainSourceRecordType = CInt(aArray(1))
        aReturn.MainRecordID = aArray(2)
        ' The implicit conversion turns "-1" into True and "0" into False.
        aReturn.Attach = aArray(3)
        aReturn.CreateHistory = aArray(4)
        aReturn.Regarding = aArray(5)
        aReturn.AttachmentPath = aArray(6)
        aReturn.DataFileName = aArray(7)
        Return aReturn
    End Function


End Class
