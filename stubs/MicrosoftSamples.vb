' Stand-in for the Microsoft.Samples TaskDialog wrapper (not served): the icon and button enums
' that src passes to AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog.
Namespace Microsoft.Samples

    Public Enum TaskDialogIcon
        Information
        Warning
    End Enum

    <Flags>
    Public Enum TaskDialogCommonButtons
        Ok = 1
        Yes = 2
        No = 4
    End Enum

End Namespace
