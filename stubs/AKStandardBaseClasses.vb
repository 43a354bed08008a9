' Stand-in for AK.Standard.BaseClasses (the maker's shared base library, not to be had): the
' program's version, the number check, registry access on Microsoft.Win32.Registry, the
' application data (version, INI file), error texts and help. The online help can't be had, so
' ShowHelp shows a dialog naming the help context it was asked for.
Imports Microsoft.Win32

Namespace AK.Standard.BaseClasses

    Public Class clsProduktVersion
        ''' <summary>The version of the program's assembly.</summary>
        Public Shared ReadOnly Property Aktuell As Version
            Get
                Return If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly()).GetName().Version
            End Get
        End Property
    End Class

    Public Class clsGlobalFunctions
        Public Shared Function IsNumber(value As String) As Boolean
            Return IsNumeric(value)
        End Function
    End Class

    Public Class clsRegistry

        Public Enum eRegistryType
            HKEY_CURRENT_USER
            HKEY_LOCAL_MACHINE
        End Enum

        Public Function GetSetting(type As eRegistryType, key As String, name As String, defaultValue As String) As String
            Using regKey = Root(type).OpenSubKey(key)
                Return If(regKey?.GetValue(name), defaultValue).ToString
            End Using
        End Function

        Public Sub SaveSetting(type As eRegistryType, key As String, name As String, value As String)
            Using regKey = Root(type).CreateSubKey(key)
                regKey.SetValue(name, value)
            End Using
        End Sub

        Private Shared Function Root(type As eRegistryType) As RegistryKey
            Return If(type = eRegistryType.HKEY_CURRENT_USER, Registry.CurrentUser, Registry.LocalMachine)
        End Function

    End Class

    Public Class clsApplication
        Public ReadOnly Property Version As New clsVersion
        Public ReadOnly Property NetObjects As New clsNetObjects
        Public ReadOnly Property System As New clsSystem
    End Class

    Public Class clsVersion
        Public Property Version_Major As Integer
        Public Property Version_Minor As Integer
        Public Property Version_Build As Integer

        Public ReadOnly Property Version As String
            Get
                Return $"{Version_Major}.{Version_Minor}.{Version_Build}"
            End Get
        End Property

        ''' <summary>The program's path with the extension .ini.</summary>
        Public ReadOnly Property INIFile As String
            Get
                Return IO.Path.ChangeExtension(Application.ExecutablePath, ".ini")
            End Get
        End Property

        Public ReadOnly Property INIFileData As clsINIFileData
            Get
                Return New clsINIFileData(INIFile)
            End Get
        End Property
    End Class

    Public Class clsINIFileData
        ''' <summary>Key ConnectionString_License of section [Default]; "" when absent.</summary>
        Public ReadOnly Property Default_ConnectionString_License As String = ""

        Friend Sub New(iniFile As String)
            If Not IO.File.Exists(iniFile) Then Return
            Dim section = ""
            For Each line In IO.File.ReadAllLines(iniFile).Select(Function(l) l.Trim)
                If line.StartsWith("[") Then
                    section = line.Trim("["c, "]"c)
                ElseIf section.Equals("Default", StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") AndAlso
                        line.Substring(0, line.IndexOf("=")).Trim.Equals("ConnectionString_License", StringComparison.OrdinalIgnoreCase) Then
                    _Default_ConnectionString_License = line.Substring(line.IndexOf("=") + 1)
                End If
            Next
        End Sub
    End Class

    Public Class clsNetObjects
        Public ReadOnly Property Registry As New clsRegistry
        Public ReadOnly Property Access As New clsAccess
    End Class

    Public Class clsAccess
        ''' <summary>There is no Oracle here: the text stays as it came.</summary>
        Public Function TranslateOracleError(message As String) As String
            Return message
        End Function
    End Class

    Public Class clsSystem
        Public Sub ShowHelp(context As [Enum], topic As String)
            Components.clsGlobalFunctions.ShowTaskDialog(Form.ActiveForm, "Hilfe", "Die Online-Hilfe ist hier nicht verfügbar.", Microsoft.Samples.TaskDialogIcon.Information,
                "Angeforderter Hilfekontext: " & context.ToString & If(topic = "", "", " / " & topic), Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
        End Sub
    End Class

End Namespace
