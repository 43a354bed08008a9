' Main ribbon window for managing a license database: the constructor builds the ribbon and status
' bar, creates the license database object, connects it from an INI connection string or from the
' registry, and reports the result in the status text box. Every ribbon button and skin entry goes
' through Menu_Clicked, which runs the chosen action by its menu constant and then calls
' RefreshButtons. RefreshButtons enables buttons from two pieces of shared state: whether
' _LizDataBase has a live Connection, and the _CreateTables flag. Most actions finish by calling
' CheckDataBaseStatus, which rebuilds the status report. AddMessage appends to the status box, so
' the box keeps a growing log until a caller clears it. The chosen skin is saved per user in the
' registry and read back at the next start.
Imports AK.Standard.Components
Imports AK.Standard.Components.Forms.DevEx
Imports AK.Standard.DevEx
Imports AK.Standard.RessourcenFiles
Imports AK.MultiBaseCS.BaseClasses

Imports Microsoft.Samples
Imports System.ComponentModel
Imports DevExpress.XtraBars
Imports DevExpress.LookAndFeel

Imports AK.MultiBaseCS.BaseClasses.clsEnums
Imports AK.Standard.BaseClasses
Imports AK.Standard
''' <summary>
''' Formular zur Konfiguration und Aktualisierung der MultiBaseCS Lizenzdaten
''' </summary>
Public Class frmMainExt
   
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Used as the ribbon caption and as the title of every task dialog this form shows.
    ''' </summary>
    Const cAppTitle As String = "MultiBaseCS Lizenzmanager"
    ''' <summary>
    ''' Supplies the version numbers, the INI settings, registry access and error translation used
    ''' throughout the form; declared WithEvents, so its events can be handled here.
    ''' </summary>
    Private WithEvents _App As New clsApplication
    ''' <summary>
    ''' Stays Nothing if its constructor throws, which is why RefreshButtons and several actions
    ''' read it through ?. or check it for Nothing first.
    ''' </summary>
    Private WithEvents _LizDataBase As clsDataBaseLicense = Nothing
    ''' <summary>
    ''' Set only by CheckDataBaseStatus and CreateTables when the structure check fails;
    ''' RefreshButtons enables the "check/create structure" button from this flag alone.
    ''' </summary>
    Private _CreateTables As Boolean = False
    ''' <summary>
    ''' Human-readable origin of the current connection (INI file, registry, dialog or connection
    ''' file), printed at the top of each status report.
    ''' </summary>
    Private _LicenseConnectionSource As String = ""
    ''' <summary>
    ''' Receives the Id of the ribbon button under the mouse, or 0 when the highlighted link is not
    ''' a button.
    ''' </summary>
    Private _HoverMenuItem As clsEnums.eMenuConstants

    Private statusVersion As DevExpress.XtraBars.BarStaticItem

    ''' <summary>
    ''' Passed to every ribbon button and to ShowHelp, so all help requests open the same topic.
    ''' </summary>
    Private _HelpContext As eHelpContext = eHelpContext.HID_win_Main
    Private _Res As New AK.Standard.RessourcenFiles.clsRessourcen
    Private _Ribbon As clsRibbon
    ''' <summary>
    ''' Starts as Black, but PrepareRibbon overwrites it with the value stored in the registry
    ''' before the form is shown. It doubles as the Id of the checked entry in the skin menu.
    ''' </summary>
    Private _RibbonStyle As clsRibbon.eStyles = clsRibbon.eStyles.Black

    ''' <summary>
    ''' Despite the name, no window API is called: any non-zero handle suspends layout, and
    ''' IntPtr.Zero resumes layout and invalidates the form and its children so the new skin
    ''' repaints in one pass. The result is always True.
    ''' </summary>
    Private Function LockWindowUpdate(ByVal hWndLock As IntPtr) As Boolean
        If hWndLock = IntPtr.Zero Then ResumeLayout(True) : Invalidate(True) Else SuspendLayout()
        Return True
    End Function

    ''' <summary>
    ''' Order matters here. The version must be copied into _App before CreateStatusBar reads it for
    ''' the caption, and the ribbon must exist before the Finally block calls RefreshButtons.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        KeyPreview = True
        ' Later status updates set TabStop back to False, so the status box only starts as a tab
        ' stop.
        txtDataBaseStatus.TabStop = True

        With RibbonControl.Manager
            ' Tracks which ribbon link the mouse is over, through Ribbon_MouseHover.
            AddHandler .HighlightedLinkChanged, AddressOf Ribbon_MouseHover
        End With

        ' Copies the product version into the application object so that _App.Version.Version,
        ' shown in the status bar, reflects it.
        _App.Version.Version_Major = clsProduktVersion.Aktuell.Major
        _App.Version.Version_Minor = clsProduktVersion.Aktuell.Minor
        _App.Version.Version_Build = clsProduktVersion.Aktuell.Build

        'Symbolleiste erstellen
        CreateStatusBar()

        'Ribbon erstellen
        CreateRibbon()

        ' Must follow CreateStatusBar, because statusVersion is only created there.
        SetAccessibilityProperties()

        Try

            ' If this constructor or the connection setup throws, _LizDataBase may stay Nothing or
            ' hold no connection. RefreshButtons then disables all connection-dependent buttons.
            _LizDataBase = New clsDataBaseLicense("MultiBaseCS", 400)

            ' A non-blank license connection string in the INI file takes precedence; the registry
            ' is only consulted when that entry is empty or whitespace.
            If _App.Version.INIFileData.Default_ConnectionString_License.Trim <> "" Then
                _LizDataBase.SetConnectionFromConnectionString(_App.Version.INIFileData.Default_ConnectionString_License, False)
                _LicenseConnectionSource = "INI-Datei: " & _App.Version.INIFile
            Else
                _LizDataBase.SetConnectionFromRegistry()
                _LicenseConnectionSource = "Windows-Registry"
            End If

            ' Produces the first status report, or a notice that no connection is configured.
            CheckDataBaseStatus()

        Catch ex As Exception
            ' Exceptions whose message contains one of the four listed error codes are silently
            ' ignored. Any other message is written to the status box and ends the constructor
            ' early.
            If Not ex.Message.Contains("Fehlercode -95") AndAlso Not ex.Message.Contains("Fehlercode -42") AndAlso Not ex.Message.Contains("Fehlercode -96") AndAlso Not ex.Message.Contains("Fehlercode -98") Then
                AddMessage(ex.Message)
                ' Exit Sub inside Try still runs the Finally block, so the buttons are refreshed
                ' even after a failed setup.
                Exit Sub
            End If
        Finally

            RefreshButtons()

        End Try



    End Sub

    ''' <summary>
    ''' Setzt die Accessibility-Eigenschaften für die Steuerelemente, damit Screenreader die Informationen vorlesen können.
    ''' </summary>
    Private Sub SetAccessibilityProperties()

        ' Ribbon accessibility
        RibbonControl.AccessibleRole = AccessibleRole.MenuBar
        ' Identical ribbon accessibility values are also set in PrepareRibbon, with a different
        ' description; this call runs later and so determines the final text.
        RibbonControl.AccessibleName = "Menüband"
        RibbonControl.AccessibleDescription = "Enthält Befehlsschaltflächen zur Bedienung des MultiBaseCS Lizenzmanagers"

        ' Status textbox accessibility
        txtDataBaseStatus.AccessibleRole = AccessibleRole.StaticText
        txtDataBaseStatus.AccessibleName = "Lizenzdatenbank-Status"
        txtDataBaseStatus.AccessibleDescription = "Zeigt den Status der konfigurierten Lizenzdatenbank an. Hier werden auch Fehlermeldungen ausgegeben."

        ' Statusbar accessibility
        RibbonStatusBar.AccessibleRole = AccessibleRole.StatusBar
        RibbonStatusBar.AccessibleName = "Statusleiste"
        RibbonStatusBar.AccessibleDescription = "Zeigt Statusinformationen der Anwendung an."

        ' Version Label accessibility
        statusVersion.AccessibleRole = AccessibleRole.StaticText
        statusVersion.AccessibleName = "Versionsnummer"
        statusVersion.AccessibleDescription = "Zeigt die aktuelle Versionsnummer der Anwendung an."

    End Sub

    ''' <summary>
    ''' Handler for the bar manager's HighlightedLinkChanged event, wired up in the constructor.
    ''' </summary>
    Private Sub Ribbon_MouseHover(sender As Object, e As DevExpress.XtraBars.HighlightedLinkChangedEventArgs)

        If TypeOf e.Link Is DevExpress.XtraBars.BarButtonItemLink Then
            Dim btnItemLink As DevExpress.XtraBars.BarButtonItemLink = e.Link
            ' The button Id is read as a menu constant, because CreateRibbon registers each button
            ' under its eMenuConstants value.
            _HoverMenuItem = CType(btnItemLink.Item.Id, clsEnums.eMenuConstants)
        Else
            _HoverMenuItem = 0
        End If

    End Sub

    ''' <summary>
    ''' Configures the ribbon's look, creates the clsRibbon helper on first use and applies the skin
    ''' saved for the current user.
    ''' </summary>
    Private Sub PrepareRibbon()

        With RibbonControl

            .AccessibleDefaultActionDescription = "Aktionen ausführen"
            .AccessibleDescription = "Stellt Befehle für die Konfiguration der MultiBaseCS Lizenz"
            .AccessibleName = "Menüband"
            .AccessibleRole = AccessibleRole.MenuBar

            .ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False
            .ApplicationButtonText = "MultiBaseCS"

            .ApplicationCaption = cAppTitle
            .ShowToolbarCustomizeItem = False
            .ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
            .AllowCustomization = False
            .ShowDisplayOptionsMenuButton = DevExpress.Utils.DefaultBoolean.False
            .AutoSize = True

        End With

        ' Hides the RibbonPage member, leaving only the tab that CreateRibbon adds.
        RibbonPage.Visible = False

        ' The helper is created only once, so repeated calls keep the same button registry.
        If _Ribbon Is Nothing Then _Ribbon = New clsRibbon(RibbonControl)
        ' Reads the saved skin from HKEY_CURRENT_USER and falls back to Blue when no value exists.
        ' A non-numeric value is also replaced by Blue on the next line, rather than being cast.
        Dim sValue As String = _App.NetObjects.Registry.GetSetting(clsRegistry.eRegistryType.HKEY_CURRENT_USER, "Software\melrevik GmbH\MultiBaseCS Lizenzmanager\Settings", "RibbonStyle", clsRibbon.eStyles.Blue)
        If AK.Standard.BaseClasses.clsGlobalFunctions.IsNumber(sValue) Then
            _RibbonStyle = CInt(sValue)
        Else
            _RibbonStyle = clsRibbon.eStyles.Blue
        End If
        ' Applies the skin application-wide through the default look-and-feel, so every DevExpress
        ' control follows it.
        UserLookAndFeel.Default.SetSkinStyle(_Ribbon.GetRibbonStyle(_RibbonStyle))

    End Sub


    ''' <summary>
    ''' Builds a single "Lizenz" tab with three groups. Each button's Id is its eMenuConstants value
    ''' and each is wired to Menu_Clicked, which is how clicks are later told apart.
    ''' </summary>
    Private Sub CreateRibbon()

        PrepareRibbon()

        'Mehrere Seiten erstellen
        Dim ribbonPage As DevExpress.XtraBars.Ribbon.RibbonPage = _Ribbon.AddTab("Lizenz", clsEnums.eMenuConstants.cRibbon_Group_Config, "TabMain", "L", "", "Register Lizenz", AccessibleRole.PageTab, True)

        'Gruppen auf Seiten erstellen
        Dim ribbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup = _Ribbon.AddGroup(ribbonPage, "Konfiguration", clsEnums.eMenuConstants.cRibbon_Group_Config, 0, eIcons32.None, "Enthält Befehle zur Konfiguration der MultiBaseCS Lizenzdatenbank", True)
        ' All buttons start enabled; RefreshButtons narrows that down right after the
        ' constructor's connection attempt.
        _Ribbon.AddBigButton(ribbonPageGroup, "Lizenzdatenbank" & vbCrLf & "festlegen (UDL)", clsEnums.eMenuConstants.cRibbonButtonSetConnection_UDL, _HelpContext, eIcons16.DatabaseConnect7581, eIcons32.DatabaseConnect3015, "Lizenzdatenbank über eine Datenverknüpfungsdatei festlegen", "Lizenzdatenbank auswählen", Keys.None, "U", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        _Ribbon.AddBigButton(ribbonPageGroup, "Lizenzdatenbank" & vbCrLf & "festlegen", clsEnums.eMenuConstants.cRibbonButtonSetConnection_Properties, _HelpContext, eIcons16.DatabaseConnect7579, eIcons32.DatabaseConnect3295, "Lizenzdatenbank über Verbindungsinformationen festlegen", "Lizenzdatenbank festlegen", Keys.None, "F", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        _Ribbon.AddBigButton(ribbonPageGroup, "Datenbankstruktur" & vbcrlf & "prüfen/ erstellen", clsEnums.eMenuConstants.cRibbonButtonCreateTables, _HelpContext, eIcons16.Key7202, eIcons32.ToolsSetupDatabaseOptionsFile3014, "Prüft die Struktur der Datenbanksumme und passt diese gegebenenfalls an.", "Datenbankstruktur prüfen/ erstellen", Keys.None, "D", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        _Ribbon.AddBigButton(ribbonPageGroup, "Proxy-" & vbCrLf & "Einstellungen", clsEnums.eMenuConstants.cRibbonButtonProxySettings, _HelpContext, eIcons16.Call7011, eIcons32.Server3323, "Öffnet den Dialog zur Konfiguration der Proxy-Einstellungen.", "Proxy-Einstellungen", Keys.None, "P", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)


        ribbonPageGroup = _Ribbon.AddGroup(ribbonPage, "Import/ Export", clsEnums.eMenuConstants.cRibbonGroup_ImportExport, 0, eIcons32.None, "Enthält Befehle zum Export und Import von MultiBaseCS Lizenzinformationen", True)
        _Ribbon.AddSmallButton(ribbonPageGroup, "Lizenzinformationen exportieren", clsEnums.eMenuConstants.cRibbonButtonExportLicenseData, _HelpContext, eIcons16.Export7278, eIcons32.ConfigEyedropper3316, "Exportiert die Informationen der Lizenzdatenbank.", "Lizenzinformationen exportieren", Keys.None, "E", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        _Ribbon.AddSmallButton(ribbonPageGroup, "Lizenzinformationen importieren", clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_License, _HelpContext, eIcons16.Import7277, eIcons32.Lock3314, "Importiert die Lizenzinformationen mit Hilfe eines Lizenzschlüssels.", "Lizenzinformationen importieren", Keys.None, "I", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        _Ribbon.AddSmallButton(ribbonPageGroup, "Lizenzdatei importieren", clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_LicenseFile, _HelpContext, eIcons16.Import7276, eIcons32.DocumentSignature3311, "Importiert die Lizenzinformationen mit Hilfe einer Lizenzdatei.", "Lizenzdatei importieren", Keys.None, "T", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)
        ' F5 is bound to the license update and, further down, F1 to help; the constructor's
        ' KeyPreview setting lets the form see keys before the focused control.
        _Ribbon.AddBigButton(ribbonPageGroup, "Lizenz" & VbCrLf & "aktualisieren", clsEnums.eMenuConstants.cRibbonButtonUpdateLicenseData, _HelpContext, eIcons16.MergeData7279, eIcons32.Synch3320, "Synchronisiert die Lizenzinformationen mit dem Lizenzserver.", "Lizenz aktualisieren", Keys.F5, "A", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)

        ribbonPageGroup = _Ribbon.AddGroup(ribbonPage, "Hilfe", clsEnums.eMenuConstants.cRibbon_Group_Help, 0, eIcons32.None, "Enthält Befehle zum Aufruf der MultiBaseCS Online-Hilfe", True)
        _Ribbon.AddBigButton(ribbonPageGroup, "Hilfe", clsEnums.eMenuConstants.cRibbonButtonHelp, _HelpContext, eIcons16.Help7006, eIcons32.Help3036, "Öffnet die Online-Hilfe für den MultiBaseCS Lizenzmanager.", "Hilfe öffnen", Keys.F1, "H", BarItemVisibility.Always, True, AddressOf Menu_Clicked, False)

        ' The skin menu shares Menu_Clicked with the command buttons. Menu_Clicked recognises a
        ' skin entry because GetRibbonStyle returns a skin for it and Nothing for every other
        ' button.
        _Ribbon.AddStyleMenu(ribbonPageGroup, AddressOf Menu_Clicked)

    End Sub


    ''' <summary>
    ''' Adds a right-aligned version label to the status bar. It has to be registered in the
    ''' ribbon's Items collection before its link can be added to the status bar.
    ''' </summary>
    Private Sub CreateStatusBar()

        Me.statusVersion = New DevExpress.XtraBars.BarStaticItem
        statusVersion.Caption = "Version: " & _App.Version.Version
        statusVersion.Id = 2

        statusVersion.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.statusVersion})
        Me.RibbonStatusBar.ItemLinks.Add(Me.statusVersion)

    End Sub

    ''' <summary>
    ''' Connection-dependent buttons use the null-conditional test, so a missing _LizDataBase yields
    ''' False instead of throwing. The structure button depends only on _CreateTables, not on the
    ''' connection.
    ''' </summary>
    Private Sub RefreshButtons()

        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonCreateTables) = _CreateTables
        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonExportLicenseData) = (_LizDataBase?.Connection IsNot Nothing)
        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_LicenseFile) = (_LizDataBase?.Connection IsNot Nothing)
        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_License) = (_LizDataBase?.Connection IsNot Nothing)
        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonProxySettings) = (_LizDataBase?.Connection IsNot Nothing)
        _Ribbon.ButtonIsEnabled(clsEnums.eMenuConstants.cRibbonButtonUpdateLicenseData) = (_LizDataBase?.Connection IsNot Nothing)

        ' Marks the active skin entry as checked, using the current style value as the button Id.
        _Ribbon.ButtonIsChecked(_RibbonStyle) = True

    End Sub

    ''' <summary>
    ''' Central handler for every ribbon click: it dispatches the command, handles a skin change and
    ''' refreshes the button states. Exceptions from any action are shown in the error dialog
    ''' instead of propagating.
    ''' </summary>
    Private Sub Menu_Clicked(sender As Object, e As EventArgs)

        ' Converts the clicked item into its menu constant. Skin entries match no Case below and
        ' fall through to the skin handling.
        Dim iMenuButtonClicked As Integer = _Ribbon.GetMenuConstants(sender, e)
        Dim oRibbonStyle As DevExpress.LookAndFeel.SkinStyle = Nothing

        Try

            Select Case iMenuButtonClicked

                Case clsEnums.eMenuConstants.cRibbonButtonSetConnection_UDL
                    ChangeConnection_UDL()

                Case clsEnums.eMenuConstants.cRibbonButtonSetConnection_Properties
                    ChangeConnection_Properties()

                Case clsEnums.eMenuConstants.cRibbonButtonCreateTables
                    CreateTables()

                Case clsEnums.eMenuConstants.cRibbonButtonProxySettings
                    ShowProxySettings()

                Case clsEnums.eMenuConstants.cRibbonButtonExportLicenseData
                    ExportDataBaseInformation()

                Case clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_License
                    ImportLizenzdatenWeb()

                Case clsEnums.eMenuConstants.cRibbonButtonImportLicenseData_LicenseFile
                    ImportLizenzdatenFile()

                Case clsEnums.eMenuConstants.cRibbonButtonUpdateLicenseData
                    UpdateLizenzData()

                Case clsEnums.eMenuConstants.cRibbonButtonHelp
                    ShowHelp()

            End Select

            'Button-Status wieder zurücksetzen
            CType(_Ribbon.GetButton(_RibbonStyle), DevExpress.XtraBars.BarBaseButtonItem).Down = False
            ' Returns a skin only when the clicked item is a skin-menu entry; command buttons give
            ' Nothing, which skips the block below.
            oRibbonStyle = _Ribbon.GetRibbonStyle(iMenuButtonClicked)

            'Design ändern
            If oRibbonStyle IsNot Nothing Then
                ' Layout is suspended while the skin changes and resumed afterwards, so the form
                ' is repainted once rather than control by control.
                LockWindowUpdate(Me.Handle)
                UserLookAndFeel.Default.SetSkinStyle(oRibbonStyle)
                LockWindowUpdate(IntPtr.Zero)
                _RibbonStyle = iMenuButtonClicked
                ' Saves the clicked entry's constant under the same registry key that
                ' PrepareRibbon reads at startup.
                _App.NetObjects.Registry.SaveSetting(clsRegistry.eRegistryType.HKEY_CURRENT_USER, "Software\melrevik GmbH\MultiBaseCS Lizenzmanager\Settings", "RibbonStyle", iMenuButtonClicked)
            End If

            RefreshButtons()

        Catch ex As Exception

            ShowErrorMessage(ex)

        Finally

            ' Running again in Finally keeps the button states correct even when an action threw.
            RefreshButtons()

        End Try

    End Sub

    ''' <summary>
    ''' Builds an error dialog from an exception chain. It collects the messages of all inner
    ''' exceptions as the "cause" text and condenses the combined stack traces into a list of method
    ''' names without consecutive repeats.
    ''' </summary>
    Private Sub ShowErrorMessage(ByRef exc As Exception)

        Dim sReason As String = ""
        Dim sStack As String = ""
        Dim sbReason As New Text.StringBuilder
        Dim sbStack As New Text.StringBuilder
        Dim bDone As Boolean = False
        Dim ex As Exception = exc
        Dim aSplit() As String, sMethod As String, sLastMethod As String = ""

        Try

            ' The outer stack trace goes in first; each inner trace is inserted in front of it, so
            ' the deepest exception's frames end up at the top of the combined text.
            sbStack.Append(exc.StackTrace.ToString)
            ' Walks InnerException links until an exception has none; the outer exception's own
            ' message is not added to the cause text, because it becomes the dialog's main text.
            While bDone = False

                If Not ex Is Nothing Then

                    If Not ex.InnerException Is Nothing Then

                        'Grund des Fehlers
                        If Not sbReason.ToString.Contains(ex.InnerException.Message) Then
                            If sbReason.Length > 0 Then sbReason.Append(vbCrLf)
                            ' Inner messages are passed through TranslateOracleError before being
                            ' added, and one is added only when the cause text does not already
                            ' contain that message.
                            sbReason.Append(_App.NetObjects.Access.TranslateOracleError(ex.InnerException.Message))
                        End If

                        'Stack
                        If sbStack.Length > 0 Then sbStack.Insert(0, vbCrLf)
                        sbStack.Insert(0, ex.InnerException.StackTrace)
                        ex = ex.InnerException

                    Else

                        Exit While

                    End If

                Else

                    Exit While

                End If

            End While

            If sbReason.Length > 0 Then
                sReason = "Ursache:" & vbCrLf & sbReason.ToString
            End If


            If sbStack.Length > 0 Then

                aSplit = Split(sbStack.ToString, vbCrLf)
                sbStack.Clear()

                Dim iUB As Integer = aSplit.GetUpperBound(0)
                Dim iLB As Integer = aSplit.GetLowerBound(0)

                ' Lines are visited from last to first, so the call list comes out in the reverse
                ' of the combined stack text; lines without "(" carry no method and are skipped.
                For j As Integer = iUB To iLB Step -1
                    If aSplit(j).IndexOf("(") > 0 Then
                        ' Drops the first character of the line, takes the text up to "(", then
                        ' trims and strips a German "bei " prefix. For example, "   bei
                        ' App.Form.Load(Object s)" becomes "App.Form.Load".
                        sMethod = aSplit(j).Substring(1, aSplit(j).IndexOf("(") - 1).Trim
                        If sMethod.StartsWith("bei ") Then sMethod = sMethod.Substring(4).Trim
                        ' A method that equals the one on the line just visited is not added
                        ' again, so recursive or repeated frames appear once.
                        If sLastMethod <> sMethod Then
                            If sbStack.Length > 0 Then sbStack.Append(vbCrLf)
                            sbStack.Append(sMethod)
                        End If

                        sLastMethod = sMethod
                    End If
                Next j

            End If

            If sbStack.Length > 0 Then sStack = "Aufrufliste: " & vbCrLf & sbStack.ToString

            ' The outer message, the collected causes and the condensed call list are handed to
            ' the task dialog, with a support hint as footer.
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, My.Application.Fehlertitel, exc.Message, Microsoft.Samples.TaskDialogIcon.Warning, sReason, Microsoft.Samples.TaskDialogCommonButtons.Ok, sStack, 270, "Falls Sie den Fehler nicht selber eingrenzen können, geben Sie bitte diese Informationen an den Anwender-Support weiter.", Microsoft.Samples.TaskDialogIcon.Information)

        Catch exce As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens the connection-properties dialog. A cancel or a blank connection string leaves the
    ''' current connection and source label unchanged.
    ''' </summary>
    Private Sub ChangeConnection_Properties()

        Dim connectionStringForm As frmConnectionString = Nothing
        Dim sConnectionString As String = ""

        Try

            connectionStringForm = New frmConnectionString
            If connectionStringForm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            sConnectionString = connectionStringForm.ConnectionString
            If sConnectionString.Trim = "" Then Exit Sub

            ' The source label below is only updated if this call succeeds; an exception skips to
            ' the status box and leaves the old label.
            _LizDataBase.SetConnectionFromConnectionString(sConnectionString, True)

            _LicenseConnectionSource = "Windows-Registry (manuell konfiguriert)"
            CheckDataBaseStatus()

        Catch ex As Exception

            AddMessage(ex.Message)

        Finally

            ' Disposed in Finally so the dialog is released even when the connection call throws;
            ' ?. covers a constructor that failed.
            connectionStringForm?.Dispose()

        End Try

    End Sub


    ''' <summary>
    ''' Lets the user pick a connection file and points the license database at it. Errors go to the
    ''' status box rather than to the error dialog.
    ''' </summary>
    Private Sub ChangeConnection_UDL()

        Dim dlg As New OpenFileDialog
        Dim sFilePath As String = ""

        Try

            With dlg
                ' One filter entry accepts all three connection-file extensions at once.
                .Filter = "Datenbank-Verbindungsdateien (*.UDL, *.PostgreSQL, *.ConnectionString)|*.udl;*.postgresql;*.connectionstring"
                .FilterIndex = 1
                .InitialDirectory = Application.StartupPath
                .Title = "Verbindungsdatei zur Lizenzdatenbank auswählen"
                .CheckPathExists = True
                .RestoreDirectory = False


                If .ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                sFilePath = .FileName

                If sFilePath = "" Then Exit Sub

            End With

            ' Runs only after a file was chosen; the chosen path then becomes part of the source
            ' label in the status report.
            _LizDataBase.SetConnectionFromFile(sFilePath, True)

            _LicenseConnectionSource = "Verbindungsdatei: " & sFilePath
            CheckDataBaseStatus()


        Catch ex As Exception

            AddMessage(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Uses a new clsApplication instance, not _App, to open help for the form's single help
    ''' context.
    ''' </summary>
    Private Sub ShowHelp()

        With New clsApplication
            .System.ShowHelp(_HelpContext, "")
        End With

    End Sub

    ''' <summary>
    ''' Rebuilds the status report for the current connection: source, connection string with the
    ''' password masked, reachability, structure check and license status. It also resets
    ''' _CreateTables, so the structure button reflects only the latest check.
    ''' </summary>
    Private Sub CheckDataBaseStatus()

        Dim sbMessage As New Text.StringBuilder
        Dim sConnectionString As String

        ' Without a license object there is nothing to report; the buttons stay as RefreshButtons
        ' last set them.
        If _LizDataBase Is Nothing Then Exit Sub

        Try

            Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' Cleared up front so every early exit except the failed structure check leaves the
            ' create-tables button disabled.
            _CreateTables = False

            'Prüfen ob bereits eine Datenbank-Verbindung konfiguriert wurde
            If _LizDataBase.ConnectionString.Trim = "" Then
                AddMessage("Es wurde keine Verbindung zu einer Lizenz-Datenbank konfiguriert.")
                ' Exit Sub inside Try still runs the Finally block, so the wait cursor is always
                ' reset.
                Exit Sub
            End If


            'Verbindungstext aufbereiten
            sConnectionString = _LizDataBase.ConnectionString.Trim
            ' The trailing semicolon guarantees that the search for the end of the password value
            ' finds a ";" even when the password is the last entry.
            If Not sConnectionString.EndsWith(";") Then sConnectionString &= ";"

            If sConnectionString.ToLower.Contains("password=") Then

                Dim i As Integer = sConnectionString.ToLower.IndexOf("password=")
                Dim j As Integer = sConnectionString.ToLower.IndexOf(";", i)
                ' Keeps everything up to and including "password=" and everything from the next
                ' ";". For example, "Server=s;Password=abc;" becomes "Server=s;Password=****;".
                ' The search is case-insensitive, but the kept text keeps its original casing.
                sConnectionString = sConnectionString.Substring(0, i + 9) & "****" & sConnectionString.Substring(j)

            End If

            sbMessage.Append("Quelle der Lizenzverbindung: " & _LicenseConnectionSource & vbCrLf)
            sbMessage.Append("-------------------------------------" & vbCrLf)
            sbMessage.Append("Datenbank-Verbindunginformationen: " & vbCrLf & sConnectionString & vbCrLf)

            sbMessage.Append("-------------------------------------" & vbCrLf)

            ' A failed connection is appended to the existing box content, not written over it.
            If _LizDataBase.Connection Is Nothing Then

                sbMessage.Append("Es konnte keine Verbindung zu der konfigurierten Lizenz-Datenbank hergestellt werden.")
                sbMessage.Append(vbCrLf & vbCrLf & "Bitte prüfen Sie die angegebene Datenbankverbindung!")
                AddMessage(sbMessage.ToString)

                Exit Sub

            Else

                ' The structure check only runs when the license object does not already report
                ' the connection as checked.
                If Not _LizDataBase.ConnectionChecked Then

                    If Not _LizDataBase.CheckDataBaseStructure(False) Then

                        sbMessage.Append("Die konfigurierte Lizenz-Datenbank weist nicht die erforderliche Datenbankstruktur auf.")
                        sbMessage.Append(vbCrLf & vbCrLf & "Bitte prüfen und erstellen Sie die benötigte Datenbankstruktur!")
                        ' The box is cleared first, so this report replaces the earlier log
                        ' instead of being appended below a separator.
                        txtDataBaseStatus.Text = ""
                        AddMessage(sbMessage.ToString)
                        ' Enables the create-tables button through RefreshButtons, which the
                        ' caller runs afterwards.
                        _CreateTables = True
                        Exit Sub

                    End If

                End If

                sbMessage.Append("Datenbank-Struktur: geprüft, benötigte Datenbank-Struktur vorhanden" & vbCrLf)

                ' The license object's own status text ends the report.
                sbMessage.Append(_LizDataBase.License_Status.Trim)
                txtDataBaseStatus.Text = ""
                AddMessage(sbMessage.ToString)

            End If

        Catch ex As Exception

            AddMessage(ex.Message)

        Finally
            Windows.Forms.Cursor.Current = Cursors.Default
            txtDataBaseStatus.TabStop = False

        End Try

    End Sub

    ''' <summary>
    ''' Checks the structure again and asks before creating it. When the structure already exists,
    ''' the flag is cleared and the method returns without asking.
    ''' </summary>
    Private Sub CreateTables()

        Dim sAnswer As AK.Standard.Components.clsGlobalFunctions.AKTaskDialogCommonButtons
        Dim sMessage As String = "Die Datenbankstruktur konnte nicht erstellt werden."

        If Not _LizDataBase.CheckDataBaseStructure(False) Then
            _CreateTables = True
        Else
            _CreateTables = False
            Exit Sub
        End If

        ' Only a Yes answer continues; any other answer leaves the database untouched.
        sAnswer = AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Datenbankstruktur erstellen?", Microsoft.Samples.TaskDialogIcon.Information, "Möchten Sie die benötigten Tabellen für die Lizenz-Datenbank in der angegebenen Datenbank erstellen?", Microsoft.Samples.TaskDialogCommonButtons.Yes Or Microsoft.Samples.TaskDialogCommonButtons.No, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)

        If sAnswer = AK.Standard.Components.clsGlobalFunctions.AKTaskDialogCommonButtons.Yes Then
            ' Refreshes the status report, and with it _CreateTables, before the tables are
            ' created.
            CheckDataBaseStatus()
        Else
            Exit Sub
        End If

        ' A failed creation shows a warning, but the status is still rebuilt below, so the box
        ' reflects the database's actual state.
        If Not _LizDataBase.CreateDataBaseStructure() Then
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Fehler beim Erstellen der Datenbankstruktur.", Microsoft.Samples.TaskDialogIcon.Warning, sMessage, Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
        End If

        CheckDataBaseStatus()

    End Sub

    ''' <summary>
    ''' Writes host, instance, database and checksum of the license connection to an XML file. It
    ''' requires a live connection that the license object reports as checked.
    ''' </summary>
    Private Sub ExportDataBaseInformation()

        Dim dlg As New SaveFileDialog
        Dim sFilePath As String = ""
        Dim oXMLobj As Xml.XmlTextWriter = Nothing

        ' The ?. guards against a missing license object; both conditions exit silently, without a
        ' message.
        If _LizDataBase?.Connection Is Nothing Then
            Exit Sub
        ElseIf _LizDataBase?.ConnectionChecked = False Then
            Exit Sub
        End If

        With dlg
            .Filter = "Extensible Markup Language-Datei (*.xml)|*.xml"
            .FilterIndex = 1
            .Title = "Lizenz-Datenbank-Informationen exportieren"
            .CheckPathExists = True
            .RestoreDirectory = True
            .DefaultExt = "*.xml"
            .FileName = "Lizenzinformationen"
            If .ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            sFilePath = .FileName

            If sFilePath = "" Then
                Exit Sub
            End If

        End With

        'Datei löschen falls diese bereits existiert
        If IO.File.Exists(sFilePath) Then
            ' An existing file is deleted first. The check right after reports the case where
            ' deletion left it in place, instead of overwriting it.
            IO.File.Delete(sFilePath)
        End If

        'Prüfen ob die Datei-Löschung erfolgreich war
        If IO.File.Exists(sFilePath) Then
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Fehler beim Ersetzen", Microsoft.Samples.TaskDialogIcon.Warning, "Die vorhandenen Lizenz-Datenbank-Informationen konnten nicht ersetzt werden.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
            Exit Sub
        End If

        ' The file is written in ISO-8859-1 and indented by four spaces; the result looks like
        ' <data><LicenseDataBase><Host>…</Host>…</LicenseDataBase></data>.
        oXMLobj = New Xml.XmlTextWriter(sFilePath, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        Try
            With oXMLobj
                .Formatting = Xml.Formatting.Indented
                .Indentation = 4
                .WriteStartDocument()
                .WriteDocType("data", Nothing, Nothing, Nothing)
                .WriteStartElement("data")
                .WriteStartElement("LicenseDataBase")

                WriteElement(oXMLobj, "Host", _LizDataBase.ConnectionHost)
                WriteElement(oXMLobj, "Instance", _LizDataBase.ConnectionInstance)
                WriteElement(oXMLobj, "DataBase", _LizDataBase.ConnectionDataBase)
                WriteElement(oXMLobj, "CheckSum", _LizDataBase.CheckSum)
                ' WriteElement skips blank values, so with this empty value no CheckSumCluster
                ' element is written.
                WriteElement(oXMLobj, "CheckSumCluster", "")


                .WriteEndElement()
                .WriteEndElement()
                .Close()

            End With
        Finally
            ' Closes the file also when writing an element fails; closing it twice does nothing.
            oXMLobj.Close()
        End Try

        ' Success is judged only by the file existing after writing.
        If IO.File.Exists(sFilePath) Then
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Export erfolgreich", Microsoft.Samples.TaskDialogIcon.Information, "Die Lizenz-Datenbank-Informationen wurden erfolgreich exportiert.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 150, "", Microsoft.Samples.TaskDialogIcon.Information)
        Else
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Fehler beim Export", Microsoft.Samples.TaskDialogIcon.Warning, "Die Lizenz-Datenbank-Informationen konnten nicht exportiert werden.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
        End If
        txtDataBaseStatus.TabStop = True

    End Sub


    ''' <summary>
    ''' Writes one element holding the given text. A name or a value that is empty or only
    ''' whitespace produces no element at all, so the file contains only values that are actually
    ''' set.
    ''' </summary>
    Private Sub WriteElement(ByRef oXMLobj As Xml.XmlTextWriter, TagName As String, Value As String)
        With oXMLobj

            If TagName.Trim = "" Then
                Exit Sub
            End If

            If Value.Trim = "" Then
                Exit Sub
            End If

            .WriteStartElement(TagName)
            .WriteString(Value)
            .WriteEndElement()

        End With
    End Sub

    ''' <summary>
    ''' Asks for a license key, checks that it is a GUID and imports the license through the server.
    ''' It relies on RefreshButtons having enabled this button only while a connection exists.
    ''' </summary>
    Private Sub ImportLizenzdatenWeb()

        Dim InputBox As frmInputExt
        Dim sText As String = ""

        InputBox = New frmInputExt(cAppTitle, "Bitte geben Sie den Lizenzschlüssel an.", "")
        With InputBox
            .Height = 150
            .Width = 400
            .HeaderText = "Bitte geben Sie den Lizenzschlüssel an."
            .IsMultiLine = False
            .IsShowCaption = False
            .IsShowHeader = True
            ' Restricts typing to braces, hyphens, capital letters and digits, which is the
            ' character set of a GUID in braces.
            .AllowedChars = "{-ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789}"

            If .ShowDialog(Me) = DialogResult.OK Then
                sText = .Value
            End If

        End With

        sText = sText.Trim
        ' A cancelled dialog leaves sText empty, so cancel and blank input both end here without a
        ' message.
        If sText = "" Then Exit Sub

        If Not AK.Standard.Components.clsGlobalFunctions.IsGUID(sText.Trim) Then

            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Falsches Format", Microsoft.Samples.TaskDialogIcon.Warning, "Der angegebene Lizenzschlüssel besitzt kein gültiges Format.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)

        Else

            If _LizDataBase.ImportLicenseDataToServer(sText) Then
                AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Import erfolgreich", Microsoft.Samples.TaskDialogIcon.Information, "Die Lizenz wurde erfolgreich importiert.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 150, "", Microsoft.Samples.TaskDialogIcon.Information)
            Else
                AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Fehler beim Import", Microsoft.Samples.TaskDialogIcon.Warning, "Die Lizenz konnte nicht importiert werden.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 150, "", Microsoft.Samples.TaskDialogIcon.Information)
            End If

            ' The status is rebuilt after both success and failure, so the box shows the resulting
            ' license state.
            CheckDataBaseStatus()

        End If

    End Sub

    ''' <summary>
    ''' Imports a license file chosen by the user, using the same connection preconditions as the
    ''' XML export. The status report is rebuilt whatever the outcome.
    ''' </summary>
    Private Sub ImportLizenzdatenFile()

        Dim openFileDialog As New OpenFileDialog
        Dim sFilePath As String = ""
        Dim sMessage As String = "Die Lizenzinformationen konnten nicht importiert werden."

        If _LizDataBase?.Connection Is Nothing Then
            Exit Sub
        ElseIf _LizDataBase?.ConnectionChecked = False Then
            Exit Sub
        End If

        With openFileDialog
            .Filter = "melrevik-Lizenz Datei (*.melrevikLicense)|*.melrevikLicense"
            .FilterIndex = 1
            .Title = "Lizenzdatei importieren"
            .CheckPathExists = True
            .RestoreDirectory = True
            .DefaultExt = "*.melrevikLicense"

            If .ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            sFilePath = .FileName

            If sFilePath = "" Then Exit Sub

        End With


        If _LizDataBase.Import_LicenseFile(sFilePath) Then
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Import erfolgreich", Microsoft.Samples.TaskDialogIcon.Information, "Die Lizenz wurde erfolgreich importiert.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
        Else
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Fehler beim Import", Microsoft.Samples.TaskDialogIcon.Warning, sMessage, Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)
        End If

        CheckDataBaseStatus()

    End Sub

    ''' <summary>
    ''' Sends the stored license key to the server first, when it is a valid GUID, and then pulls
    ''' the current license data. Only the second call's result decides which dialog is shown.
    ''' </summary>
    Private Sub UpdateLizenzData()

        If _LizDataBase Is Nothing Then
            Exit Sub
        End If

        Windows.Forms.Cursor.Current = Cursors.WaitCursor

        'Lizenz aktualisieren
        If AK.Standard.Components.clsGlobalFunctions.IsGUID(_LizDataBase.GUID_License) Then
            ' The result of this call is not checked; the update below runs either way.
            _LizDataBase.ImportLicenseDataToServer(_LizDataBase.GUID_License)
        End If

        If _LizDataBase.UpdateLicenseDataFromServer Then
            ' The status is refreshed before the dialog in both branches, so the box already shows
            ' the new state behind the message.
            CheckDataBaseStatus()
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Aktualisierung erfolgreich", Microsoft.Samples.TaskDialogIcon.Information, "Die Lizenzinformationen wurden erfolgreich aktualisiert.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 180, "", Microsoft.Samples.TaskDialogIcon.Information)
        Else
            CheckDataBaseStatus()
            AK.Standard.Components.clsGlobalFunctions.ShowTaskDialog(Me, cAppTitle, "Aktualisierung nicht erfolgreich", Microsoft.Samples.TaskDialogIcon.Warning, "Die Lizenzinformationen konnten nicht aktualisiert werden.", Microsoft.Samples.TaskDialogCommonButtons.Ok, "", 200, "", Microsoft.Samples.TaskDialogIcon.Information)

        End If

        Windows.Forms.Cursor.Current = Cursors.Default
        txtDataBaseStatus.TabStop = False

    End Sub

    ''' <summary>
    ''' Shows the current proxy settings in a dialog and applies them to the license object only
    ''' when the dialog closes with OK.
    ''' </summary>
    Private Sub ShowProxySettings()

        Dim frmProxyData As frmProxy
        If _LizDataBase Is Nothing Then
            Exit Sub
        End If

        frmProxyData = New frmProxy
        frmProxyData.Proxy = _LizDataBase.Proxy
        If frmProxyData.ShowDialog(Me) = DialogResult.OK Then
            _LizDataBase.SetProxyProperties(frmProxyData.Proxy)
        End If

        frmProxyData.Dispose()
        txtDataBaseStatus.TabStop = False

    End Sub

    ''' <summary>
    ''' Routes messages raised by the license object into the same status log.
    ''' </summary>
    Private Shadows Sub _LizDataBase_ShowMessage(Message As String) Handles _LizDataBase.ShowLicenseMessage
        AddMessage(Message)
    End Sub

    ''' <summary>
    ''' Appends a message to the status box; when the box already has text, a long separator line
    ''' and an empty line are inserted first. Callers that want a fresh report clear the box before
    ''' calling.
    ''' </summary>
    Private Sub AddMessage(sMessage As String)

        Dim sbMessage As New Text.StringBuilder

        sbMessage.Append(txtDataBaseStatus.Text)
        If sbMessage.ToString <> "" Then
            sbMessage.Append(vbCrLf)
            sbMessage.Append("_______________________________________________________________________________________________________________________________________________________")
            sbMessage.Append(vbCrLf)
            sbMessage.Append(vbCrLf)
        End If
        sbMessage.Append(sMessage)

        txtDataBaseStatus.Text = sbMessage.ToString
        txtDataBaseStatus.TabStop = False

    End Sub

End Class
