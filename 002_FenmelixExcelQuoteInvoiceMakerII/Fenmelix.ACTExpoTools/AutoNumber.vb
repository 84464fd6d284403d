Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

''' <summary>
''' Where the autonumbering schemes are kept: one settings key per record type, a value per scheme
''' holding the last number used.
''' </summary>
Public Class AutoNumberSchemes

    Public Const SCHEMES_KEY As String = "Software\Fenmelix\AutoNumber\"

    Public Shared Function GetSettings(ByVal tableType As ACTFunctions.TableType) As ApplicationSettings
        Return New ApplicationSettings(SCHEMES_KEY & tableType.ToString())
    End Function

End Class

''' <summary>
''' Property grid editor of an autonumber scheme: opens frmSelect for the edited control's LayoutType.
''' </summary>
Public Class AutoNumberEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim layoutType As ACTFunctions.TableType = ACTFunctions.TableType.Unknown
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            layoutType = context.Instance.LayoutType
        End If

        Dim dlg As New frmSelect(layoutType, CStr(value))
        Dim editorService As IWindowsFormsEditorService = Nothing
        If provider IsNot Nothing Then editorService = provider.GetService(GetType(IWindowsFormsEditorService))
        Dim result As DialogResult
        If editorService IsNot Nothing Then
            result = editorService.ShowDialog(dlg)
        Else
            result = dlg.ShowDialog()
        End If

        If result = DialogResult.OK Then Return dlg.ReturnedValue
        Return value
    End Function

End Class
