Imports ExcelQuoteInvoiceMakerAddInII.Files

Public Class AddinFilesTests

    ''' <summary>
    ''' Reads the FieldList.ini beside the add-in assembly, the same path AddinModule uses, so the
    ''' field-name asserts below depend on that file's contents.
    ''' </summary>
    Private ReadOnly shipped As New OldIniFile(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AddinModule).Assembly.Location), "FieldList.ini"))

    <Fact>
    Public Sub ReturnedDataReadsBackWhatItStores()
        Dim data As New ReturnedData With {.ReturnType = ReturnedData.TypeOfReturn.HistoryAndValues, .MainSourceRecordType = ReturnedData.TypeOfMainSourceRecord.Opportunity,
            .MainRecordID = "id7", .Attach = True, .CreateHistory = False, .Regarding = "Q100.xlsx", .AttachmentPath = "/tmp/Q100.xlsx", .DataFileName = "act.pad"}
        data.SendToRegistry()
        ' Reading back from "Excel Quote-Invoice Maker\Settings", Temp, Return ties this test to
        ' where SendToRegistry writes; equal ToString texts show every property survived the round
        ' trip.
        Dim back As ReturnedData = ReturnedData.GetReturnedData(GetSetting("Excel Quote-Invoice Maker\Settings", "Temp", "Return"))
        Assert.Equal(data.ToString, back.ToString)
        Assert.True(back.Attach)
        Assert.Equal(ReturnedData.TypeOfMainSourceRecord.Opportunity, back.MainSourceRecordType)
    End Sub

    <Fact>
    Public Sub NamedRangeParsesNameAndFindsRealField()
        ' The "Sheet1!" prefix is dropped and each "??" reads back as a space, as the next asserts
        ' show.
        Dim named As New NamedRange("Sheet1!ACT_C_Phone??Ext", 5, shipped)
        Assert.Equal("ACT_C_Phone Ext", named.Name)
        Assert.Equal(ReturnedData.TypeOfMainSourceRecord.Contact, named.Type)
        Assert.True(named.isReturnToAct())
        Assert.Equal("Phone Ext", named.FieldDisplayName())
        Assert.Equal("TBL_CONTACT.BUSINESS_EXTENSION", named.FieldRealName())
        ' The letter after "ACT_" picks the record type: C gives Contact, Y Company, G Group and O
        ' Opportunity.
        Assert.Equal({"Company", "Group", "Opportunity"}, {"ACT_Y_City", "ACT_G_Group", "ACT_O_Close??Date"}.Select(Function(n) New NamedRange(n, Nothing, shipped).Type.ToString()))
        Assert.Equal("TBL_OPPORTUNITY.ESTCLOSEDATE", New NamedRange("ACT_O_Close??Date", Nothing, shipped).FieldRealName())
    End Sub

    <Fact>
    Public Sub OldIniFileReadsWritesDeletesAndLists()
        ' A fresh empty temp file, so only the sections and keys written below exist.
        Dim ini As New OldIniFile(IO.Path.GetTempFileName())
        Assert.True(ini.SetKeyValue("Prices", "Unit", "12"))
        Assert.True(ini.SetKeyValue("Names", "Zip/Postal Code", "Zip"))
        ini.SetKeyValue("Names", "City", "Town")
        Assert.Equal("12", ini.GetKeyValue("prices", "UNIT"))
        Assert.Equal("none", ini.GetKeyValue("Prices", "Tax", "none"))
        ' Sections are listed in the order they were first written.
        Assert.Equal({"Prices", "Names"}, ini.GetSectionNames().Cast(Of String))
        ' The key list ends with an empty entry after the real keys, here and after the delete.
        Assert.Equal({"Zip/Postal Code", "City", ""}, ini.GetSectionKeys("names").Cast(Of String))
        Assert.True(ini.DeleteKey("Names", "City"))
        Assert.True(ini.DeleteSection("Prices"))
        Assert.Equal({"Names"}, ini.GetSectionNames().Cast(Of String))
        Assert.Equal({"Zip/Postal Code", ""}, ini.GetSectionKeys("Names").Cast(Of String))
    End Sub

    <Fact>
    Public Sub AccessMessagesNameThePath()
        ' Answer replies OK to both message boxes and returns their texts in order, each naming
        ' the path between blank lines.
        Assert.Equal({"The current Windows user does not have read/write access to the following folder:" & vbCrLf & vbCrLf & "/data" & vbCrLf & vbCrLf & "Please contact your network administrator.",
                      "The current Windows user does not have read/write access to the following file:" & vbCrLf & vbCrLf & "/data/a.ini" & vbCrLf & vbCrLf & "Please contact your network administrator."},
                     Answer(Sub()
                                AccessMessages.ShowNoAccessToFolderMessage("/data")
                                AccessMessages.ShowNoAccessToFileMessage("/data/a.ini")
                            End Sub, DialogResult.OK, DialogResult.OK))
    End Sub

End Class
