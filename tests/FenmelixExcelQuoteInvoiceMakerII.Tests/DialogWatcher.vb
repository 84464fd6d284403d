Imports System.Reflection

''' <summary>
''' Answers the first modal dialog that opens while it runs, and keeps the texts that dialog held.
''' </summary>
Friend Class DialogWatcher
    Implements IDisposable

    Private WithEvents _Timer As New Timer With {.Interval = 100}
    Private ReadOnly _Answer As Action(Of Form)
    Public ReadOnly Texts As New List(Of String)
    Public Seen As Boolean

    Public Sub New(ByVal answer As Action(Of Form))
        _Answer = answer
        _Timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _Timer.Tick
        For Each dialog As Form In Application.OpenForms
            If dialog.Modal Then
                _Timer.Stop()
                Seen = True
                Texts.Add(dialog.Text)
                ' A message box draws its text itself, so it is read from the form's fields.
                For Each field As FieldInfo In dialog.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
                    If field.FieldType Is GetType(String) AndAlso field.GetValue(dialog) IsNot Nothing Then Texts.Add(CStr(field.GetValue(dialog)))
                Next
                _Answer(dialog)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' All the controls of a dialog, nested ones included.
    ''' </summary>
    Public Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Timer.Dispose()
    End Sub
End Class
