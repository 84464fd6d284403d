Imports System.ComponentModel
Imports Act.Framework.ComponentModel

''' <summary>
''' Helpers for the CRM's layouts at design time.
''' </summary>
Public Class Layouts

    ''' <summary>
    ''' The record type that the layout's data source is bound to, found by scanning its components;
    ''' Unknown when no component tells it.
    ''' </summary>
    Public Shared Function IdentifyTypeOfLayoutThroughScanning(ByVal components As ComponentCollection) As ACTFunctions.TableType
        For Each comp As IComponent In components
            Dim listComponent As MutableEntityListComponent = TryCast(comp, MutableEntityListComponent)
            If listComponent IsNot Nothing AndAlso listComponent.EntityType IsNot Nothing Then
                Dim found As ACTFunctions.TableType = ACTFunctions.GetTableTypeFromEntity(listComponent.EntityType)
                If found <> ACTFunctions.TableType.Unknown Then Return found
            End If
        Next
        Return ACTFunctions.TableType.Unknown
    End Function

End Class
