''' <summary>
''' Answers the modal dialogs that the code under test shows, from a timer on the test's thread.
''' </summary>
Public Module Dialogs

    ''' <summary>
    ''' Runs action while a timer on this thread hands each modal form it shows to handle once.
    ''' </summary>
    Public Sub OnDialog(ByVal handle As Action(Of Form), ByVal action As Action)
        Dim handled As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           If f.Modal AndAlso f.Visible AndAlso handled.Add(f) Then handle(f)
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub

    ''' <summary>
    ''' Answers the message boxes action shows with replies in turn, then with Cancel; returns their
    ''' texts.
    ''' </summary>
    Public Function Answer(ByVal action As Action, ByVal ParamArray replies() As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        OnDialog(Sub(f)
                     texts.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                     f.DialogResult = If(texts.Count <= replies.Length, replies(texts.Count - 1), DialogResult.Cancel)
                 End Sub, action)
        Return texts
    End Function

End Module
