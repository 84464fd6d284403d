Imports Fenmelix.ACTExpoTools

''' <summary>
''' The default template folder is the addon's data folder plus \Templates, stored under the key
''' DefaultTemplateLocation.
''' </summary>
Module modAddon
    ' This module is for general-purpose information about this addon

    Public ThisAddon As New FenmelixAddon("Excel Quote-Invoice Maker II", 931, FenmelixAddon.ActVersion.v10, "", "")

    ' Create Setting objects at application level

    Friend TEMPLATE_FOLDER As New ApplicationSettings.StringSetting("DefaultTemplateLocation", ThisAddon.DataFolder & "\Templates")
    Friend DEFAULT_FILE_FORMAT As New ApplicationSettings.StringSetting("DefaultFileFormat", "xlsx")

End Module
