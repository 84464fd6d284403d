' Shows modal message boxes saying the current Windows account lacks read/write access to a folder
' or file, with the path on its own line between blank lines.
Namespace Files
Public Class AccessMessages

    Public Shared Sub ShowNoAccessToFolderMessage(ByVal Folder As String)
        MsgBox("The current Windows user does not have read/write access to the following folder:" + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf + _
               Folder + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf + "Please contact your network administrator.")
    End Sub

    ''' <summary>
    ''' Differs from the folder message only in the word "file"; the argument is printed as given.
    ''' </summary>
    Public Shared Sub ShowNoAccessToFileMessage(ByVal Folder As String)
        MsgBox("The current Windows user does not have read/write access to the following file:" + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf + _
               Folder + Microsoft.VisualBasic.vbCrLf + Microsoft.VisualBasic.vbCrLf + "Please contact your network administrator.")
    End Sub

End Class

End Namespace
