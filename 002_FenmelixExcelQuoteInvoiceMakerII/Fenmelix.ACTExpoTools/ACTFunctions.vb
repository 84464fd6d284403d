Imports Act.UI
Imports Act.Framework

''' <summary>
''' Common operations on the running CRM.
''' </summary>
Public Class ACTFunctions

    ''' <summary>
    ''' The record types of the CRM. Unknown (zero) means the type is not known yet.
    ''' </summary>
    Public Enum TableType
        Unknown = 0
        Contact
        Company
        Group
        Opportunity
    End Enum

    ''' <summary>
    ''' The record type of the view the user has open; Unknown without an application or a view.
    ''' </summary>
    Public Shared Function GetTableTypeFromView(ByVal actApp As ActApplication) As TableType
        If actApp Is Nothing OrElse actApp.CurrentView Is Nothing OrElse actApp.CurrentView.CurrentRecord Is Nothing Then
            Return TableType.Unknown
        End If
        Return GetTableTypeFromEntity(actApp.CurrentView.CurrentRecord.GetType())
    End Function

    ''' <summary>
    ''' The record type of a record class of the CRM.
    ''' </summary>
    Friend Shared Function GetTableTypeFromEntity(ByVal entityType As Type) As TableType
        If GetType(Contact).IsAssignableFrom(entityType) Then Return TableType.Contact
        If GetType(Company).IsAssignableFrom(entityType) Then Return TableType.Company
        If GetType(Group).IsAssignableFrom(entityType) Then Return TableType.Group
        If GetType(Opportunity).IsAssignableFrom(entityType) Then Return TableType.Opportunity
        Return TableType.Unknown
    End Function

    ''' <summary>
    ''' Saves the edits made to the record shown in the current view.
    ''' </summary>
    Public Shared Sub SaveCurrentRecord(ByVal actApp As ActApplication)
        actApp.CurrentView.SaveCurrentRecord()
    End Sub

End Class
