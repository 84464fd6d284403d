Imports ExcelQuoteInvoiceMakerAddInII.Files

''' <summary>
''' xunit builds a new instance for each test, so every test gets its own add-in, workbook and pane
''' from the field below. Dispose only hides the shared host window, which the next Connect disposes
''' and replaces.
''' </summary>
Public Class AddinPaneTests
    Implements IDisposable

    Private pane As MergeFieldTaskPaneEQIM = OpenPane()

    Public Sub Dispose() Implements IDisposable.Dispose
        HostWindow.Hide()
    End Sub

    Private ReadOnly Property Fields() As ListBox
        Get
            Return Ctl(Of ListBox)(pane, "lstFields")
        End Get
    End Property

    ''' <summary>
    ''' Checks the radio button, selects the field, activates the cell and clicks Insert, answering
    ''' the message boxes with replies; returns their texts.
    ''' </summary>
    Private Function Insert(ByVal radio As String, ByVal field As String, ByVal address As String, ByVal ParamArray replies() As DialogResult) As List(Of String)
        ' The radio goes first because checking one refills the list, which would drop a selection
        ' made before it.
        Ctl(Of RadioButton)(pane, radio).Checked = True
        Fields.SelectedItem = field
        ' The pane works on whatever cell is active, so the address only takes effect through
        ' Activate.
        Cell(address).Activate()
        Return Answer(Sub() Ctl(Of Button)(pane, "btnInsert").PerformClick(), replies)
    End Function

    Private Function Names() As List(Of String)
        Dim list As New List(Of String)
        ' Names is walked late-bound, so each name is read through Object and comes back in the
        ' collection's own order.
        For Each n As Object In AddinModule.CurrentInstance.ExcelApp.ActiveWorkbook.Names
            list.Add(n.Name)
        Next
        Return list
    End Function

    <Fact>
    Public Sub PaneOpensOnceListsFieldsAndDirectionSetsRadios()
        Dim ini As String = IO.Path.GetTempFileName()
        ' The field file has a second contact section besides ContactFields, and the list must
        ' show the entries of both.
        IO.File.WriteAllText(ini, "[ContactFields1]" & vbCrLf & "Spouse=s" & vbCrLf & "[ContactFields]" & vbCrLf & "Company=c" & vbCrLf)
        AddinModule.iniFieldFile = New OldIniFile(ini)
        ' Switching to rbCompany and back while the pane is hidden makes it reload the contact
        ' fields after the field file was swapped.
        pane.Hide()
        Ctl(Of RadioButton)(pane, "rbCompany").Checked = True
        Ctl(Of RadioButton)(pane, "rbContactField").Checked = True
        pane.Show()
        Assert.Equal({"Company", "Spouse"}, Fields.Items.Cast(Of String).Where(Function(f) f <> ""))
        Dim combo As ComboBox = Ctl(Of ComboBox)(pane, "cboType")
        Assert.Equal({"ACT! -> Excel", "Excel -> ACT!"}, combo.Items.Cast(Of String))
        combo.SelectedIndex = 1
        ' With Excel -> ACT! chosen, rbOppField is the only one of these four that stays enabled.
        Assert.Equal({False, False, False, True}, {"rbMyRecordField", "rbProductField", "rbVariables", "rbOppField"}.Select(Function(r) Ctl(Of RadioButton)(pane, r).Enabled))
        Assert.True(Ctl(Of CheckBox)(pane, "chkComment").Visible)
        combo.SelectedIndex = 0
        Assert.False(Ctl(Of CheckBox)(pane, "chkComment").Visible)
        Ctl(Of RadioButton)(pane, "rbVariables").Checked = True
        Assert.Equal({"Today's Date", "AutoNumber"}, Fields.Items.Cast(Of String))
        ' Excel -> ACT! has no variables, so the contact fields take their place.
        combo.SelectedIndex = 1
        Assert.True(Ctl(Of RadioButton)(pane, "rbContactField").Checked)
        Assert.Equal("Company", Fields.Items(0))
    End Sub

    <Fact>
    Public Sub EachRadioListsItsFields()
        ' Each entry is 'radio|fields'; only that many leading items are compared, so the list may
        ' hold more.
        For Each t In {"rbCompany|Company,Address 1,City,Phone", "rbGroupField|Group,Description", "rbOppField|Opportunity Name,Amount,Close Date,Stage", "rbProductField|Name,Item Number,Quantity,Price", "rbMyRecordField|Company,Contact,First Name"}
            Dim parts() As String = t.Split("|"c)
            Ctl(Of RadioButton)(pane, parts(0)).Checked = True
            Assert.Equal(parts(1).Split(","c), Fields.Items.Cast(Of String).Take(parts(1).Split(","c).Length))
        Next
    End Sub

    <Fact>
    Public Sub InsertWritesPlaceholderIntoEmptyCell()
        ' Each entry is 'radio|field|placeholder'. The placeholder's prefix follows the radio: C
        ' for contact, Y for company, G for group, V for variables and My for the user's own
        ' record.
        For Each t In {"rbContactField|Company|[[C:Company]]", "rbCompany|Company|[[Y:Company]]", "rbGroupField|Group|[[G:Group]]", "rbVariables|AutoNumber|[[V:AutoNumber]]", "rbMyRecordField|Title|[[My:Title]]"}
            Dim parts() As String = t.Split("|"c)
            ' Emptying A1 first keeps the overwrite prompt away, so Insert needs no replies.
            Cell("A1").Value = Nothing
            Insert(parts(0), parts(1), "A1")
            Assert.Equal(parts(2), Cell("A1").Value)
        Next
    End Sub

    <Fact>
    Public Sub InsertIntoFilledCellOverwritesAppendsOrCancels()
        For Each reply In {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Cell("A1").Value = "Dear"
            Insert("rbContactField", "Company", "A1", reply)
            ' Yes replaces the text, No appends after a space ('Dear [[C:Company]]'), and Cancel
            ' leaves 'Dear'.
            Assert.Equal(If(reply = DialogResult.Yes, "[[C:Company]]", If(reply = DialogResult.No, "Dear [[C:Company]]", "Dear")), Cell("A1").Value)
        Next
    End Sub

    <Fact>
    Public Sub OpportunityAndProductPlaceholdersTakeNextRow()
        ' An Opportunity placeholder already at Row2 makes the next one Row3; with no Product
        ' placeholder yet, that one starts at Row1.
        Cell("C5").Value = "[[O:Amount.Row2]]"
        Insert("rbOppField", "Amount", "A1")
        Insert("rbProductField", "Price", "A2")
        Assert.Equal("[[O:Amount.Row3]]", Cell("A1").Value)
        Assert.Equal("[[P:Price.Row1]]", Cell("A2").Value)
    End Sub

    <Fact>
    Public Sub InsertWithoutFieldAsksForOne()
        Fields.SelectedIndex = -1
        Assert.Equal({"Please select a field!"}, Answer(Sub() Ctl(Of Button)(pane, "btnInsert").PerformClick(), DialogResult.OK))
    End Sub

    <Fact>
    Public Sub DoubleClickInsertsSelectsNextAndMovesDownAndRight()
        Ctl(Of CheckBox)(pane, "chkAutoSelect").Checked = True
        Ctl(Of CheckBox)(pane, "chkMoveDown").Checked = True
        Ctl(Of CheckBox)(pane, "chkMoveRight").Checked = True
        Ctl(Of RadioButton)(pane, "rbVariables").Checked = True
        Fields.SelectedIndex = 1
        Cell("B2").Activate()
        ' OnDoubleClick is protected, so it is reached through reflection to raise the list's
        ' DoubleClick as a user would.
        Answer(Sub() GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Fields, {EventArgs.Empty}))
        Assert.Equal("[[V:AutoNumber]]", Cell("B2").Value)
        ' The list has two entries, so the next one after index 1 is index 0.
        Assert.Equal(0, Fields.SelectedIndex)
        ' B2 moved one row down and one column right gives C3.
        Assert.Equal("$C$3", AddinModule.CurrentInstance.ExcelApp.ActiveCell.Address)
    End Sub

    <Fact>
    Public Sub ExcelToActNamesCellAndComments()
        Ctl(Of ComboBox)(pane, "cboType").SelectedIndex = 1
        Insert("rbContactField", "Zip/Postal Code", "B3")
        ' Excel -> ACT! maps a cell by giving it a workbook name built from ACT_ and the field's
        ' letter, and by adding a comment that names the field.
        Assert.Equal({"ACT_C_Zip?..?Postal??Code"}, Names())
        Assert.Equal("$B$3", AddinModule.CurrentInstance.ExcelApp.ActiveWorkbook.Names.Item("ACT_C_Zip?..?Postal??Code").RefersToRange.Address)
        Assert.Equal("EXCEL->ACT!: This cell is mapped to the ACT! 'Zip/Postal Code' Contact field", Cell("B3").Comment.Text())
    End Sub

    <Fact>
    Public Sub ExcelToActReplacesMappingOnYesKeepsOnNoRefusesFieldMappedElsewhere()
        Ctl(Of ComboBox)(pane, "cboType").SelectedIndex = 1
        Insert("rbCompany", "Phone", "B3")
        ' Stage on the cell already mapped to Phone asks first. Yes swaps ACT_Y_Phone for
        ' ACT_O_Stage, and No on Group keeps that mapping.
        Insert("rbOppField", "Stage", "B3", DialogResult.Yes)
        Insert("rbGroupField", "Group", "B3", DialogResult.No)
        Assert.Equal({"ACT_O_Stage"}, Names())
        ' A field mapped to one cell can't be mapped to a second, and the refusal leaves the names
        ' as they were.
        Assert.Equal({"Another cell is already mapped to this field!"}, Insert("rbOppField", "Stage", "B4", DialogResult.OK))
        Assert.Equal({"ACT_O_Stage"}, Names())
    End Sub

    <Fact>
    Public Sub ExcelToActSameAddressOnAnotherSheetIsAnotherCell()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "TwoSheets.xlsx")
        Using book As New ClosedXML.Excel.XLWorkbook
            book.AddWorksheet("Sheet1")
            book.AddWorksheet("Sheet2")
            book.SaveAs(file)
        End Using
        ' Opening the workbook makes it active, so the first Insert maps B3 on its Sheet1.
        Dim workbook As Excel.Workbook = AddinModule.CurrentInstance.ExcelApp.Workbooks.Open(file)
        Ctl(Of ComboBox)(pane, "cboType").SelectedIndex = 1
        Insert("rbCompany", "Phone", "B3")
        ' Cell resolves addresses on the active sheet, so activating Sheet2 points the second
        ' Insert's B3 there. No prompt appears and both names stay.
        CType(workbook.Worksheets("Sheet2"), Excel.Worksheet).Range("A1").Activate()
        Assert.Empty(Insert("rbOppField", "Stage", "B3"))
        Assert.Equal({"ACT_O_Stage", "ACT_Y_Phone"}, Names().OrderBy(Function(n) n))
    End Sub

End Class
