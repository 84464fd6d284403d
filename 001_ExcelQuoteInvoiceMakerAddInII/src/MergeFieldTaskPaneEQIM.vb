' Lets the user tag the active Excel cell with a field picked from a list loaded from
' AddinModule.iniFieldFile, in one of two modes chosen in cboType. In the first mode a bracketed
' placeholder such as [[C:Field]] is written into the cell text, and Opp and Product placeholders
' get a row number. In the second mode the cell gets a workbook name of the form
' ACT_<code>_<field>, plus an optional explanatory cell comment. The radio buttons pick the record
' type and reload the list through PopulateFieldList. btnInsert_Click, also reached by
' double-clicking the list, does the writing and can then advance both the list selection and the
' active cell; InitializePane sets the pane up the first time it becomes visible.
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class MergeFieldTaskPaneEQIM
    Inherits ObroVik.XL.OBDELIXExcelTaskPane

    ''' <summary>
    ''' Taken from AddinModule.CurrentInstance when the pane is constructed and used for every later
    ''' access to the active cell, sheet and workbook.
    ''' </summary>
    Private ExcelApp As Excel._Application
    ''' <summary>
    ''' Set only at the end of a successful InitializePane, so repeated VisibleChanged events don't
    ''' reload the list or add the direction items again.
    ''' </summary>
    Private alreadyInitialized As Boolean

    ''' <summary>
    ''' Selects which INI sections PopulateFieldList reads: Contact and MyRecord share the
    ''' ContactFields sections, Product reads a single section, and Variable lists two fixed entries
    ''' instead.
    ''' </summary>
    Public Enum TypeOfRecord
        Contact = 0
        Company = 1
        Group = 2
        Opp = 3
        Product = 4
        MyRecord = 5
        Variable = 6
    End Enum

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        ExcelApp = AddinModule.CurrentInstance.ExcelApp
    End Sub

    ''' <summary>
    ''' Starts the list on contact fields and fills cboType, where index 0 is the placeholder-text
    ''' mode and index 1 the named-cell mode that btnInsert_Click and cboType_SelectedIndexChanged
    ''' test for.
    ''' </summary>
    Public Sub InitializePane()
        Try
            If Not alreadyInitialized Then
                PopulateFieldList(TypeOfRecord.Contact)
                cboType.Items.AddRange(New Object() {"ACT! -> Excel", "Excel -> ACT!"})
                If lstFields.Items.Count > 0 Then
                    lstFields.SelectedIndex = 0 ' pre-select the first item in the list otherwise the user gets confused
                End If

                ' Setting the index raises cboType_SelectedIndexChanged, which sets which radio
                ' buttons are enabled for the first mode.
                If cboType.SelectedIndex = -1 Then cboType.SelectedIndex = 0

                alreadyInitialized = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Also called from lstFields_DoubleClick with Nothing for both arguments, which this handler
    ''' never reads.
    ''' </summary>
    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click
        Dim strSpace As String = Nothing

        If lstFields.SelectedIndex = -1 Then
            MessageBox.Show("Please select a field!", "Excel Quote-Invoice Maker")
        Else
            ' The COM reference to this cell is released before each early Exit Sub and again at
            ' the end.
            Dim rngCell As Excel.Range = ExcelApp.ActiveCell
            Dim sNewName As String = String.Empty
            Select Case cboType.SelectedIndex
                Case 0
                    ' An empty cell takes the placeholder directly; otherwise the user chooses Yes
                    ' to overwrite, No to append, or Cancel to leave the cell untouched. No is the
                    ' default button.
                    If rngCell.Value Is Nothing Then
                        rngCell.Value = GetValueToDisplay()
                    Else
                        Select Case MessageBox.Show("Do you want to overwrite the current cell?" & Chr(13) & _
                            "Click Yes to overwrite or No to append to the cell content.", "Excel Quote-Invoice Maker", _
                            MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                            Case Windows.Forms.DialogResult.Yes
                                rngCell.Value = GetValueToDisplay()
                            Case Windows.Forms.DialogResult.No
                                ' A single space is put between the old text and the placeholder
                                ' unless the existing text ends with one.
                                If Not rngCell.Value.ToString().EndsWith(" ") Then
                                    strSpace = " "
                                End If
                                ' For example, a cell holding "Dear" with a contact field "Name"
                                ' becomes "Dear [[C:Name]]", while "Dear " gets no extra space.
                                rngCell.Value = rngCell.Value & strSpace & GetValueToDisplay()
                            Case Windows.Forms.DialogResult.Cancel
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(rngCell)
                                Exit Sub
                        End Select
                    End If
                ' Named-cell mode: any ACT_ names already on this cell must be removed, with the
                ' user's consent, before the new name is added; declining leaves the cell as it
                ' was.
                Case 1
                    Dim aryAlreadyAppliedNames As List(Of String) = NamesAlreadyAppliedToCell(rngCell)
                    If aryAlreadyAppliedNames.Count > 0 Then

                        If MessageBox.Show("The cell already contains an Excel->ACT Field. Do you want to overwrite it?", "Excel Quote-Invoice Maker", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            For iNameIndex As Integer = 0 To aryAlreadyAppliedNames.Count - 1
                                If aryAlreadyAppliedNames(iNameIndex) <> String.Empty Then
                                    ExcelApp.ActiveWorkbook.Names.Item(aryAlreadyAppliedNames(iNameIndex)).Delete()
                                End If
                            Next
                        Else
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(rngCell)
                            Exit Sub
                        End If
                    End If
                    Dim strTypeCode As String = Nothing
                    Dim strTypeIdentifier As String = Nothing

                    ' Only these four types are handled here, because cboType_SelectedIndexChanged
                    ' disables the other three buttons in this mode and moves their selection to
                    ' Contact.
                    If rbContactField.Checked Then
                        strTypeCode = "C"
                        strTypeIdentifier = "Contact"
                    ElseIf rbCompany.Checked Then
                        strTypeCode = "Y"
                        strTypeIdentifier = "Company"
                    ElseIf rbGroupField.Checked Then
                        strTypeCode = "G"
                        strTypeIdentifier = "Group"
                    ElseIf rbOppField.Checked Then
                        strTypeCode = "O"
                        strTypeIdentifier = "Opportunity"
                    End If

                    ' Builds the name from a type code and the field name. Spaces become "??", "/"
                    ' becomes "?..?" and "-" becomes "?.?"; for example, the contact field "Home
                    ' Phone" gives ACT_C_Home??Phone.
                    sNewName = String.Format("ACT_{0}_{1}", strTypeCode, Replace(lstFields.Items(lstFields.SelectedIndex), " ", "??"))
                    sNewName = Replace(sNewName, "/", "?..?")
                    sNewName = Replace(sNewName, "-", "?.?")
                    ' The name depends only on type and field, not on the cell, so each field can
                    ' be mapped to only one cell per workbook.
                    If ExistsName(sNewName) Then ' take out to allow duplicates
                        MessageBox.Show("Another cell is already mapped to this field!", "Excel Quote-Invoice Maker II", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(rngCell)
                        Exit Sub
                    Else
                        ' Assigning Range.Name creates a workbook name that refers to this cell,
                        ' which is what NamesAlreadyAppliedToCell later matches by address.
                        rngCell.Name = sNewName
                    End If

                    If chkComment.Checked = True Then
                        ' Any existing comment is removed first so that AddComment is called on a
                        ' cell that has none.
                        If rngCell.Comment IsNot Nothing Then rngCell.Comment.Delete()
                        rngCell.AddComment().Text(String.Format("EXCEL->ACT!: This cell is mapped to the ACT! '{0}' {1} field", _
                            lstFields.Items(lstFields.SelectedIndex), strTypeIdentifier))
                    End If

            End Select

            'auto select next 
            If chkAutoSelect.Checked Then
                ' Advances to the next field, wrapping to the first one after the last.
                If lstFields.SelectedIndex < lstFields.Items.Count - 1 Then
                    lstFields.SelectedIndex = lstFields.SelectedIndex + 1
                Else
                    lstFields.SelectedIndex = 0
                End If
            End If

            ' After moving down, rngCell is reacquired so that a right move starts from the new
            ' cell; with both boxes checked, B2 becomes B3 and then C3.
            If chkMoveDown.Checked Then
                rngCell.Offset(1, 0).Activate()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rngCell)
                rngCell = ExcelApp.ActiveCell
            End If

            If chkMoveRight.Checked Then
                rngCell.Offset(0, 1).Activate()
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rngCell)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no field file is loaded, so the list keeps its previous items. Otherwise
    ''' it lists the keys of the base section, then those of numbered sections 1 to 8, in that
    ''' order.
    ''' </summary>
    Private Sub PopulateFieldList(ByVal recType As TypeOfRecord)

        If AddinModule.iniFieldFile IsNot Nothing Then
            Dim MAX_PAGES As Integer = 8

            Dim i As Integer

            lstFields.Items.Clear()

            ' Upper bound MAX_PAGES gives nine slots, 0 to 8: the base section plus eight numbered
            ' pages.
            Dim aryAllFieldNames(MAX_PAGES) As System.Collections.ArrayList

            Select Case recType
                Case TypeOfRecord.Contact, TypeOfRecord.MyRecord
                    aryAllFieldNames(0) = AddinModule.iniFieldFile.GetSectionKeys("ContactFields")
                    For i = 1 To MAX_PAGES
                        aryAllFieldNames(i) = AddinModule.iniFieldFile.GetSectionKeys("ContactFields" & i)
                    Next
                Case TypeOfRecord.Company
                    aryAllFieldNames(0) = AddinModule.iniFieldFile.GetSectionKeys("CompanyFields")
                    For i = 1 To MAX_PAGES
                        aryAllFieldNames(i) = AddinModule.iniFieldFile.GetSectionKeys("CompanyFields" & i)
                    Next
                Case TypeOfRecord.Group
                    aryAllFieldNames(0) = AddinModule.iniFieldFile.GetSectionKeys("GroupFields")
                    For i = 1 To MAX_PAGES
                        aryAllFieldNames(i) = AddinModule.iniFieldFile.GetSectionKeys("GroupFields" & i)
                    Next
                Case TypeOfRecord.Opp
                    aryAllFieldNames(0) = AddinModule.iniFieldFile.GetSectionKeys("OppFields")
                    For i = 1 To MAX_PAGES
                        aryAllFieldNames(i) = AddinModule.iniFieldFile.GetSectionKeys("OppFields" & i)
                    Next
                Case TypeOfRecord.Product
                    aryAllFieldNames(0) = AddinModule.iniFieldFile.GetSectionKeys("ProductFields")

                ' Variable fills no slots, so the loop below adds nothing after these two fixed
                ' entries.
                Case TypeOfRecord.Variable
                    lstFields.Items.Add("Today's Date")
                    lstFields.Items.Add("AutoNumber")
            End Select
            If aryAllFieldNames IsNot Nothing Then
                For iPage As Integer = 0 To MAX_PAGES
                    ' Slots left as Nothing, such as pages 1 to 8 for Product, are skipped.
                    If aryAllFieldNames(iPage) IsNot Nothing Then
                        For i = 0 To aryAllFieldNames(iPage).Count - 1
                            lstFields.Items.Add(aryAllFieldNames(iPage)(i))
                        Next
                    End If
                Next
            End If

        End If
    End Sub

    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        ' The My Record, Product and Variables types are offered only in placeholder-text mode,
        ' and the comment option only in named-cell mode.
        rbMyRecordField.Enabled = cboType.SelectedIndex = 0
        rbProductField.Enabled = cboType.SelectedIndex = 0
        rbVariables.Enabled = cboType.SelectedIndex = 0
        chkComment.Visible = (cboType.SelectedIndex = 1)
        If cboType.SelectedIndex = 1 Then rbContactField.Enabled = True
        ' Checking Contact raises rbContactField_CheckedChanged, which reloads the list with
        ' contact fields.
        If cboType.SelectedIndex = 1 AndAlso (rbMyRecordField.Checked OrElse rbProductField.Checked OrElse rbVariables.Checked) Then rbContactField.Checked = True
    End Sub

    ''' <summary>
    ''' Returns the placeholder as prefix + field + suffix, for example [[G:Name]]. Opp and Product
    ''' placeholders get ".RowN]]", where N is one more than the highest row already used for that
    ''' field on the active sheet.
    ''' </summary>
    Private Function GetValueToDisplay() As Object
        Dim strPrefix As String = Nothing
        Dim strSuffix As String = "]]"
        If rbContactField.Checked Then
            strPrefix = "[[C:"
        ElseIf rbCompany.Checked Then
            strPrefix = "[[Y:"
        ElseIf rbGroupField.Checked Then
            strPrefix = "[[G:"
        ElseIf rbVariables.Checked Then
            strPrefix = "[[V:"
        ElseIf rbMyRecordField.Checked Then
            strPrefix = "[[My:"
        ElseIf rbOppField.Checked Then
            strPrefix = "[[O:"
            Dim iNextAvailableValue As Integer = GetNextValue(strPrefix, CType(lstFields.Items(lstFields.SelectedIndex), String))
            If iNextAvailableValue = 0 Then
                MsgBox("You've reached the limit of rows you can insert!", MsgBoxStyle.Exclamation, "Excel Quote-Invoice Maker")
                Return Nothing
            End If
            strSuffix = ".Row" & iNextAvailableValue & "]]"
        ElseIf rbProductField.Checked Then
            strPrefix = "[[P:"
            Dim iNextAvailableRow As Integer = GetNextValue(strPrefix, CType(lstFields.Items(lstFields.SelectedIndex), String))
            If iNextAvailableRow = 0 Then
                MsgBox("You've reached the limit of rows you can insert!", MsgBoxStyle.Exclamation, "Excel Quote-Invoice Maker")
                Return Nothing
            End If
            strSuffix = ".Row" & iNextAvailableRow & "]]"
        End If
        Return strPrefix & lstFields.Items(lstFields.SelectedIndex) & strSuffix
    End Function

    ''' <summary>
    ''' Scans every cell of the active sheet's used range for string values containing prefix +
    ''' field + ".Row", and returns the highest number found plus one, or 1 when there is none.
    ''' </summary>
    Private Function GetNextValue(ByVal prefix As String, ByVal fieldDisplayName As String) As Integer
        Dim lngMaxValue As Integer = 0
        Dim cells As Excel.Range = ExcelApp.ActiveSheet.UsedRange
        Dim cell As Object
        For Each cell In cells.Cells
            If Not IsError(cell) Then
                Try
                    If cell.value IsNot Nothing AndAlso TypeOf cell.value Is String Then
                        ' Only the first occurrence within each cell is examined.
                        Dim iIndexRow As Integer = cell.Value.ToString().IndexOf(prefix & fieldDisplayName & ".Row")
                        If iIndexRow > -1 Then
                            Dim strValue As String = Nothing
                            Try
                                ' The 8 covers the four-character prefix ([[O: or [[P:) and
                                ' ".Row". For "[[O:Qty.Row2]]" the start is 0 + 3 + 8 = 11, giving
                                ' "2]]", which becomes "2" once the brackets are stripped.
                                strValue = cell.value.ToString().Substring(iIndexRow + fieldDisplayName.Length + 8).Replace("]", "")
                            Catch ex As Exception

                            End Try
                            ' If other text follows the placeholder, the remainder is not numeric
                            ' and the cell is ignored.
                            If IsNumeric(strValue) AndAlso CInt(strValue) > lngMaxValue Then
                                lngMaxValue = CInt(strValue)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        Runtime.InteropServices.Marshal.ReleaseComObject(cells)

        Return lngMaxValue + 1
    End Function

    ''' <summary>
    ''' Returns a list of Excel->ACT Field Names on the given range
    ''' </summary>
    ''' <param name="cell">The Excel cell to check for names against</param>
    ''' <returns>list of names</returns>
    ''' <remarks></remarks>
    Private Function NamesAlreadyAppliedToCell(ByVal cell As Excel.Range) As List(Of String)
        Dim listRetVal As New List(Of String)
        Dim sNames As Excel.Names = ExcelApp.ActiveWorkbook.Names
        Dim i As Integer

        ' The names are first copied as strings, so the Delete in the Catch below acts on the
        ' workbook and not on the list being looped over.
        If sNames.Count > 0 Then
            Dim aryAllNames As New List(Of String)
            For i = 0 To sNames.Count - 1
            Next
            Dim ActiveWorkbookName As Object
            For Each ActiveWorkbookName In sNames
                aryAllNames.Add(ActiveWorkbookName.Name)
            Next

            For i = 0 To aryAllNames.Count - 1
                Try
                    If aryAllNames(i).StartsWith("ACT_", StringComparison.Ordinal) Then
                        Dim rngTarget As Excel.Range = sNames.Item(aryAllNames(i)).RefersToRange
                        ' The address alone carries no sheet, so the worksheet name is compared as
                        ' well.
                        If rngTarget.Address = cell.Address AndAlso rngTarget.Worksheet.Name = cell.Worksheet.Name Then
                            listRetVal.Add(aryAllNames(i))
                        End If
                    End If
                Catch ex As Exception
                    ' A name whose RefersToRange can't be read is deleted from the workbook as a
                    ' side effect of this check.
                    sNames.Item(aryAllNames(i)).Delete()
                End Try
            Next

        End If

        Runtime.InteropServices.Marshal.ReleaseComObject(sNames)
        Return listRetVal
    End Function

    ''' <summary>
    ''' Linear scan of the workbook names, which are indexed from 1, comparing each name with sName
    ''' using the = operator.
    ''' </summary>
    Private Function ExistsName(ByVal sName As String) As Boolean
        Dim bExists As Boolean
        Dim sNames As Excel.Names = ExcelApp.ActiveWorkbook.Names
        Dim i As Integer
        For i = 1 To sNames.Count
            If sNames.Item(i).Name = sName Then
                bExists = True
                Exit For
            End If
        Next
        Runtime.InteropServices.Marshal.ReleaseComObject(sNames)
        Return bExists
    End Function

    ''' <summary>
    ''' Tries sName_1 through sName_200 and returns the first suffix with no existing name; for
    ''' example, with X_1 and X_2 present it returns 3. It returns 0 when all 200 are taken.
    ''' </summary>
    Private Function Next_Available_Index(ByVal sName As String) As Integer
        Dim retVal As Integer = 0
        Dim iTmp As Integer = 1
        Do
            If Not ExistsName(sName & "_" & iTmp) Then
                retVal = iTmp
                Exit Do
            End If
            iTmp += 1
        Loop Until iTmp > 200
        Return retVal
    End Function

    Private Sub lstFields_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFields.DoubleClick
        Me.btnInsert_Click(Nothing, Nothing)
    End Sub

    Private Sub MergeFieldTaskPane_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both the button being cleared and the one being set, so only the
    ''' newly checked button reloads the list.
    ''' </summary>
    Private Sub rbContactField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbContactField.CheckedChanged
        If rbContactField.Checked Then Me.PopulateFieldList(TypeOfRecord.Contact)
    End Sub

    Private Sub rbMyRecordField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMyRecordField.CheckedChanged
        If rbMyRecordField.Checked Then Me.PopulateFieldList(TypeOfRecord.MyRecord)
    End Sub

    Private Sub rbOppField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOppField.CheckedChanged
        If rbOppField.Checked Then Me.PopulateFieldList(TypeOfRecord.Opp)
    End Sub

    Private Sub rbCompany_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCompany.CheckedChanged
        If rbCompany.Checked Then PopulateFieldList(TypeOfRecord.Company)
    End Sub

    Private Sub rbGroupField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGroupField.CheckedChanged
        If rbGroupField.Checked Then Me.PopulateFieldList(TypeOfRecord.Group)
    End Sub

    Private Sub rbProductField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbProductField.CheckedChanged
        If rbProductField.Checked Then PopulateFieldList(TypeOfRecord.Product)
    End Sub

    Private Sub rbVariables_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbVariables.CheckedChanged
        If rbVariables.Checked Then PopulateFieldList(TypeOfRecord.Variable)
    End Sub

    Private Sub MergeFieldTaskPaneEQIM_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Runs on every show, but alreadyInitialized makes the setup happen only once.
        If Me.Visible Then InitializePane()
    End Sub
End Class
