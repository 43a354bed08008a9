''' <summary>
''' Holds one nested enum of menu identifiers, keeping ribbon group values (101–103) apart from
''' ribbon button values, which start at 1001.
''' </summary>
Public Class clsEnums
    Enum eMenuConstants
        cRibbon_Group_Config = 101
        cRibbonGroup_ImportExport = 102
        cRibbon_Group_Help     = 103

        cRibbonButtonSetConnection_UDL           = 1001
        cRibbonButtonCreateTables            = 1002
        cRibbonButtonProxySettings            = 1003
        cRibbonButtonSetConnection_Properties = 1004

        ''' <summary>
        ''' The buttons from 1010 on form a second block, so 1005 to 1009 stay unassigned.
        ''' </summary>
        cRibbonButtonExportLicenseData = 1010
        cRibbonButtonImportLicenseData_License = 1011
        cRibbonButtonImportLicenseData_LicenseFile = 1012
        cRibbonButtonUpdateLicenseData       = 1013
        cRibbonButtonHelp = 1014
    End Enum

End Class
