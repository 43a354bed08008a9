Public Class clsEnums
    Enum eMenuConstants
        ''' <summary>
        ''' Ribbon group values use the 100 range; menu command values use the 1000 range.
        ''' </summary>
        cRibbon_Group_Config = 101
        cRibbon_Group_ImExport = 102
        cRibbon_Group_Help     = 103

        cMenu_SelectDataBase           = 1001
        cMenu_CheckDataBase            = 1002
        cMenu_ProxySettings            = 1003
        cMenu_SelectDataBaseConnection = 1004

        ''' <summary>
        ''' Import, export, refresh and help commands start at 1010, separate from the configuration
        ''' commands.
        ''' </summary>
        cMenu_ExportLizenzdaten = 1010
        cMenu_ImportLizenzdatenWeb = 1011
        cMenu_ImportLizenzdatenFile = 1012
        cMenu_RefreshLizenz       = 1013
        cMenu_Help = 1014
    End Enum

End Class
