Imports System.IO
Imports System.Text.RegularExpressions
Imports Act.Framework
Imports Fenmelix.ACTExpoTools

''' <summary>
''' What the layout button runs: the template filled with the current record, opened in the spreadsheet
''' application. The placeholders are the ones the add-in's merge-field pane writes.
''' </summary>
Public Class clsButton

    Private Shared ReadOnly PLACEHOLDER As New Regex("\[\[(C|Y|G|O|P|My|V):([^\]]+?)\]\]", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ROW_SUFFIX As New Regex("^(.+)\.Row(\d+)$", RegexOptions.IgnoreCase)

    Private _Record As Entity
    Private _MyRecord As Contact
    Private _LayoutType As ACTFunctions.TableType
    Private _AutoNumber As String
    Private _NextNumber As String

    ''' <summary>
    ''' Opens the template as a new workbook, replaces the placeholders of every used cell of every
    ''' sheet and shows it. With useDefaultFileFormat "True" the workbook is saved at once, beside the
    ''' template, in the default file format of the template settings.
    ''' </summary>
    Public Sub Clicked(ByVal template As String, ByVal autoNumber As String, ByVal layoutType As ACTFunctions.TableType, ByVal useDefaultFileFormat As String)
        Dim actApp As Act.UI.ActApplication = New Plugin().ACTAPPL
        _Record = actApp.CurrentView.CurrentRecord
        _MyRecord = actApp.ActFramework.CurrentUser
        _LayoutType = layoutType
        _AutoNumber = autoNumber
        _NextNumber = Nothing

        Dim xlApp As Excel._Application = CreateObject("Excel.Application")
        Dim xlBook As Excel.Workbook = xlApp.Workbooks.Add(template)
        For Each xlSheet As Excel.Worksheet In xlBook.Worksheets
            For Each xlCell As Excel.Range In xlSheet.UsedRange.Cells
                Dim text As String = CStr(xlCell.Value)
                If text IsNot Nothing AndAlso PLACEHOLDER.IsMatch(text) Then xlCell.Value = Merge(text)
            Next
        Next

        If useDefaultFileFormat = "True" Then
            Dim extension As String = ThisAddon.ApplicationSettings.GetSettingFromAllLocations(DEFAULT_FILE_FORMAT)
            Dim fileName As String = Path.Combine(Path.GetDirectoryName(template), Path.GetFileNameWithoutExtension(template) & " " & Now.ToString("yyyyMMdd-HHmmss") & "." & extension)
            xlBook.SaveAs(fileName, If(extension.ToLower() = "xlsm", 52, 51))
        End If
        xlApp.Visible = True
        xlBook.Activate()
    End Sub

    ''' <summary>
    ''' The cell's text with its placeholders replaced; a cell that is one placeholder takes the field's value itself.
    ''' </summary>
    Private Function Merge(ByVal text As String) As Object
        Dim whole As Match = PLACEHOLDER.Match(text)
        If whole.Success AndAlso whole.Length = text.Length Then Return FieldValue(whole)
        Return PLACEHOLDER.Replace(text, Function(m) CStr(FieldValue(m)))
    End Function

    Private Function FieldValue(ByVal placeholder As Match) As Object
        Dim field As String = placeholder.Groups(2).Value
        Select Case placeholder.Groups(1).Value.ToUpper()
            Case "C"
                Return ValueOf(CurrentContact(), field)
            Case "Y"
                Return ValueOf(CurrentCompany(), field)
            Case "G"
                Return ValueOf(CurrentGroup(), field)
            Case "MY"
                Return ValueOf(_MyRecord, field)
            Case "O", "P"
                Dim row As Match = ROW_SUFFIX.Match(field)
                If Not row.Success Then Return String.Empty
                Dim lines As IList = CurrentOpportunities()
                If placeholder.Groups(1).Value.ToUpper() = "P" Then
                    If lines.Count = 0 Then Return String.Empty
                    lines = CType(lines(0), Opportunity).Products
                End If
                Dim index As Integer = CInt(row.Groups(2).Value) - 1
                If index < 0 OrElse index >= lines.Count Then Return String.Empty
                Return ValueOf(CType(lines(index), Entity), row.Groups(1).Value)
            Case Else
                Select Case field
                    Case "Today's Date"
                        Return Today
                    Case "AutoNumber"
                        Return NextAutoNumber()
                End Select
        End Select
        Return String.Empty
    End Function

    Private Shared Function ValueOf(ByVal record As Entity, ByVal field As String) As Object
        If record Is Nothing OrElse record(field) Is Nothing Then Return String.Empty
        Return record(field)
    End Function

    Private Shared Function FirstOf(ByVal records As IList) As Entity
        If records.Count = 0 Then Return Nothing
        Return records(0)
    End Function

    ''' <summary>
    ''' The records of one type linked to the current record; the current record itself when it is of that type.
    ''' </summary>
    Private Function Linked(ByVal recordType As Type, ByVal links As String) As IList
        If recordType.IsInstanceOfType(_Record) Then Return New List(Of Entity) From {_Record}
        Return CType(_Record.GetType().GetProperty(links).GetValue(_Record), IList)
    End Function

    Private Function CurrentContact() As Entity
        Return FirstOf(Linked(GetType(Contact), "Contacts"))
    End Function

    Private Function CurrentCompany() As Entity
        Return FirstOf(Linked(GetType(Company), "Companies"))
    End Function

    Private Function CurrentGroup() As Entity
        Return FirstOf(Linked(GetType(Act.Framework.Group), "Groups"))
    End Function

    ''' <summary>
    ''' On an opportunity layout the current opportunity is the first; otherwise the record's opportunities.
    ''' </summary>
    Private Function CurrentOpportunities() As IList
        Return Linked(GetType(Opportunity), "Opportunities")
    End Function

    ''' <summary>
    ''' The number after the last one the scheme used, stored as used; one number for the whole workbook.
    ''' </summary>
    Private Function NextAutoNumber() As String
        If _NextNumber Is Nothing Then
            Dim schemes As ApplicationSettings = AutoNumberSchemes.GetSettings(_LayoutType)
            Dim scheme As New ApplicationSettings.StringSetting(_AutoNumber, "0")
            _NextNumber = CStr(CLng(schemes.GetSettingFromAllLocations(scheme)) + 1)
            schemes.SaveSetting(scheme, _NextNumber)
        End If
        Return _NextNumber
    End Function

End Class
