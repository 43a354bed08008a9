' Stand-in for AK.Standard.RessourcenFiles (the maker's icon library, not to be had): the icon
' numbers that src names, each value the number in its name. No icons are drawn (missing art).
Namespace AK.Standard.RessourcenFiles

    Public Class clsRessourcen
    End Class

    Public Enum eIcons16
        None = 0
        Help7006 = 7006
        Call7011 = 7011
        Key7202 = 7202
        Import7276 = 7276
        Import7277 = 7277
        Export7278 = 7278
        MergeData7279 = 7279
        DatabaseConnect7579 = 7579
        DatabaseConnect7581 = 7581
    End Enum

    Public Enum eIcons32
        None = 0
        ToolsSetupDatabaseOptionsFile3014 = 3014
        DatabaseConnect3015 = 3015
        Help3036 = 3036
        DatabaseConnect3295 = 3295
        DocumentSignature3311 = 3311
        Lock3314 = 3314
        ConfigEyedropper3316 = 3316
        Synch3320 = 3320
        Server3323 = 3323
    End Enum

End Namespace
