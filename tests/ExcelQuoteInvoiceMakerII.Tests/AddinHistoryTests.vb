''' <summary>
''' Checks what follows a save of the active workbook: each test connects a fresh add-in, saves to
''' one fixed temp path through SaveAnd, and works the dialog that the save brings up. The first
''' test walks the four Addin-AttachType values and cancels each time; the second fills the dialog
''' and clicks Create. Both then read the caret-separated Temp\Return setting to see what the dialog
''' left behind.
''' </summary>
Public Class AddinHistoryTests

    Private ReadOnly file As String = IO.Path.Combine(IO.Path.GetTempPath(), "Q100.xlsx")

    ''' <summary>
    ''' Saves the active workbook as the host does and hands the Create History dialog to handle.
    ''' </summary>
    Private Sub SaveAnd(ByVal addin As AddinModule, ByVal handle As Action(Of Form))
        OnDialog(handle, Sub() addin.ExcelApp.ActiveWorkbook.SaveAs(file))
    End Sub

    <Fact>
    Public Sub AfterSaveDialogShowsFileAndAttachCaptionAndCancelStoresNothing()
        Dim addin As AddinModule = Connect()
        ' Seeding Return with a marker lets the last assertion show that four Cancel clicks wrote
        ' nothing over it.
        SaveSetting("Excel Quote-Invoice Maker\Settings", "Temp", "Return", "none")
        Dim seen As New List(Of String)
        For attach As Integer = 0 To 3
            ' Values 0 and 1 give History-tab captions with GroupBox1 shown, and values 2 and 3
            ' give Documents-tab captions with it hidden.
            AddinModule.key.SetValue("Addin-AttachType", attach.ToString())
            SaveAnd(addin, Sub(f)
                               seen.Add(String.Join("|", Ctl(Of TextBox)(f, "txtRegarding").Text, Ctl(Of CheckBox)(f, "chkAttach").Text, Ctl(Of GroupBox)(f, "GroupBox1").Visible))
                               Ctl(Of Button)(f, "btnCancel").PerformClick()
                           End Sub)
        Next
        Assert.Equal({"Q100.xlsx|Attach to ACT! History Tab as a File|True", "Q100.xlsx|Attach to ACT! History Tab as a Shortcut|True",
                      "Q100.xlsx|Attach to ACT! Documents Tab as a File|False", "Q100.xlsx|Attach to ACT! Documents Tab as a Shortcut|False"}, seen)
        Assert.Equal(file, AddinModule.savedFileName)
        Assert.Equal("none", GetSetting("Excel Quote-Invoice Maker\Settings", "Temp", "Return"))
    End Sub

    <Fact>
    Public Sub CreateStoresReturnedData()
        Dim addin As AddinModule = Connect()
        SaveAnd(addin, Sub(f)
                           Ctl(Of CheckBox)(f, "chkAttach").Checked = True
                           Ctl(Of TextBox)(f, "txtRegarding").Text = "Quote 100"
                           Ctl(Of Button)(f, "btnCreate").PerformClick()
                       End Sub)
        Assert.Equal("0^0^^-1^0^Quote 100^" & file & "^", GetSetting("Excel Quote-Invoice Maker\Settings", "Temp", "Return"))
    End Sub

End Class
