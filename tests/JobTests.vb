Imports AK.MultiBaseCS.BaseClasses
Imports AK.Standard.BaseClasses
Imports AK.Standard.DevEx
Imports DevExpress.LookAndFeel
Imports Npgsql
Imports System.Reflection
Imports Menu = MultiBaseCS_Lizenzmanager.clsEnums.eMenuConstants

''' <summary>Each job of the ribbon, run from the started main window as a user would.</summary>
Public Class JobTests

    ''' <summary>
    ''' Parses the test connection string so the tests can compare the host, port, database and
    ''' password with what the program shows, masks or exports.
    ''' </summary>
    Private Shared ReadOnly Builder As New NpgsqlConnectionStringBuilder(Ui.Connection)
    ''' <summary>
    ''' Ribbon buttons whose jobs need a working licence connection; the start tests expect all of
    ''' them enabled or all disabled together. The create-tables button is kept apart because it is
    ''' also disabled once the structure exists.
    ''' </summary>
    Private Shared ReadOnly ConnectionButtons As Integer() = {Menu.cRibbonButtonExportLicenseData, Menu.cRibbonButtonImportLicenseData_License,
        Menu.cRibbonButtonImportLicenseData_LicenseFile, Menu.cRibbonButtonProxySettings, Menu.cRibbonButtonUpdateLicenseData}

    ''' <summary>
    ''' Deleting first (File.Delete does nothing when the file is absent) means the test only ever
    ''' sees what the program writes in this run.
    ''' </summary>
    Private Shared Function TempFile(name As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name)
        IO.File.Delete(path)
        Return path
    End Function

    ''' <summary>Runs a job by its button, then by its shortcut key; each time its dialog shows the text.</summary>
    Private Shared Sub RunByButtonAndKey(id As Integer, key As Keys, shown As String)
        ' Both tries share one Run, so the two answers are used up in order, one for the button's
        ' dialog and one for the key's; if the key opens no dialog, Run fails on the answer left
        ' in the queue.
        Ui.Run(Sub(form)
                   Ui.Click(form, id)
                   Ui.PressKey(form, key)
               End Sub, Ui.Answer("OK", shown), Ui.Answer("OK", shown))
    End Sub

    <Fact>
    Public Sub Start_WithoutConnection_ShowsRibbonAndVersionAndDisablesWhatNeedsAConnection()
        ' After this Reset the window must report that no licence connection is configured.
        Ui.Reset(connected:=False)
        Ui.Run(Sub(form)
                   Assert.Equal("Es wurde keine Verbindung zu einer Lizenz-Datenbank konfiguriert.", Ui.Status(form))
                   For Each shown In {"Konfiguration", "Import/ Export", "Hilfe", "Design", "Version: "}
                       Assert.Contains(shown, Ui.Text(form))
                   Next
                   ' Append yields a new sequence, so the shared array stays as it is for the
                   ' other tests.
                   For Each id In ConnectionButtons.Append(Menu.cRibbonButtonCreateTables)
                       Assert.False(Ui.Item(form, id).Enabled)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub Start_WithIniConnection_ShowsSourceMaskedPasswordStructureAndStoredLicences()
        Ui.Reset(connected:=False, table:=True)
        ' Braced upper-case GUID, the same form the import test below treats as well formed.
        Dim key = Guid.NewGuid().ToString("B").ToUpper
        ' The values bind in order to $1 and $2; the status line asserted below expects this row's
        ' count of 5 and its validity date.
        Ui.Execute("INSERT INTO license VALUES ($1, 'MultiBaseCS', 400, 5, $2, now())", key, New Date(2030, 12, 31))
        ' Writes the connection under a Default section so the program takes it from the INI file,
        ' which the status must then name as the source.
        IO.File.WriteAllText(Ui.IniFile, "[Default]" & vbLf & "ConnectionString_License=" & Ui.Connection & vbLf)
        Try
            Ui.Run(Sub(form)
                       Dim status = Ui.Status(form)
                       Assert.Contains("Quelle der Lizenzverbindung: INI-Datei: " & Ui.IniFile, status)
                       ' The status shows the connection string with the password masked, and the
                       ' real password must not appear anywhere in it.
                       Assert.Contains("Password=****;", status)
                       Assert.DoesNotContain("Password=" & Builder.Password, status)
                       Assert.Contains("Datenbank-Struktur: geprüft, benötigte Datenbank-Struktur vorhanden", status)
                       Assert.Contains($"Lizenz {key}: 5 Lizenz(en), gültig bis {New Date(2030, 12, 31):d}", status)
                       Assert.All(ConnectionButtons, Sub(id) Assert.True(Ui.Item(form, id).Enabled))
                   End Sub)
        Finally
            ' Removes the INI file even when an assertion fails, so a later start does not pick up
            ' this connection.
            IO.File.Delete(Ui.IniFile)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionFromUdlFile_IsShownAndUsedAtNextStart()
        Ui.Reset(connected:=False)
        Dim udl = TempFile("Lizenz.udl")
        ' The UDL is written in UTF-16 with its usual header and comment line; the provider part
        ' comes before the test connection string.
        IO.File.WriteAllText(udl, "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf &
                             "Provider=PostgreSQL;" & Ui.Connection & vbCrLf, Text.Encoding.Unicode)
        Ui.Run(Sub(form)
                   Ui.Click(form, Menu.cRibbonButtonSetConnection_UDL)
                   Assert.Contains("Verbindungsdatei: " & udl, Ui.Status(form))
                   Assert.Contains("Bitte prüfen und erstellen Sie die benötigte Datenbankstruktur!", Ui.Status(form))
                   Assert.True(Ui.Item(form, Menu.cRibbonButtonCreateTables).Enabled)
               End Sub, Ui.ChooseFile(udl))
        ' A new window reports the registry as the source, so choosing the UDL file stored its
        ' connection there instead of leaving it to be read again from the file.
        Ui.Run(Sub(form) Assert.Contains("Quelle der Lizenzverbindung: Windows-Registry" & vbCrLf, Ui.Status(form)))
    End Sub

    <Fact>
    Public Sub ConnectionDialog_OkSetsTheConnection_CancelChangesNothing()
        Ui.Reset(connected:=False)
        Ui.Run(Sub(form)
                   ' The first click is answered with OK and the builder's parts, the second with
                   ' Abbrechen after changing the host, which must leave the status exactly as it
                   ' was.
                   Ui.Click(form, Menu.cRibbonButtonSetConnection_Properties)
                   Dim status = Ui.Status(form)
                   Assert.Contains("Windows-Registry (manuell konfiguriert)", status)
                   Assert.Contains("Bitte prüfen und erstellen Sie die benötigte Datenbankstruktur!", status)
                   Ui.Click(form, Menu.cRibbonButtonSetConnection_Properties)
                   Assert.Equal(status, Ui.Status(form))
               End Sub,
               Ui.Fill("OK", ("Host", Builder.Host), ("Port", Builder.Port.ToString), ("Database", Builder.Database), ("Username", Builder.Username), ("Password", Builder.Password)),
               Ui.Fill("Abbrechen", ("Host", "anderer-host")))
    End Sub

    <Fact>
    Public Sub CreateTables_NoLeavesTheDatabase_YesCreatesTheStructure()
        ' Default Reset gives a connection but no licence table, so the create-tables job is
        ' offered.
        Ui.Reset()
        Ui.Run(Sub(form)
                   ' The first question is answered "Nein", so the table must still be missing;
                   ' the second click is answered "Ja".
                   Ui.Click(form, Menu.cRibbonButtonCreateTables)
                   Assert.False(Ui.TableExists())
                   Ui.Click(form, Menu.cRibbonButtonCreateTables)
                   Assert.True(Ui.TableExists())
                   Assert.Contains("Datenbank-Struktur: geprüft, benötigte Datenbank-Struktur vorhanden" & vbCrLf &
                                   "Es sind keine Lizenzen für MultiBaseCS gespeichert.", Ui.Status(form))
                   ' Once the structure exists, the create-tables button is disabled.
                   Assert.False(Ui.Item(form, Menu.cRibbonButtonCreateTables).Enabled)
               End Sub, Ui.Answer("Nein", "Datenbankstruktur erstellen?"), Ui.Answer("Ja"))
    End Sub

    <Fact>
    Public Sub ProxySettings_OkStoresTheProxy_CancelKeepsIt()
        Ui.Reset()
        ' The second dialog first checks that the address stored by the first is prefilled, then
        ' changes it and cancels.
        Ui.Run(Sub(form)
                   Ui.Click(form, Menu.cRibbonButtonProxySettings)
                   Ui.Click(form, Menu.cRibbonButtonProxySettings)
               End Sub,
               Ui.Fill("OK", ("Adresse", "http://proxy.local:8080/"), ("Benutzer", "anna"), ("Passwort", "geheim")),
               Sub(dialog)
                   Assert.Equal("http://proxy.local:8080/", Ui.Field(dialog, "Adresse").Text)
                   Ui.Fill("Abbrechen", ("Adresse", "http://anderer-proxy:1/"))(dialog)
               End Sub)
        ' A fresh object reads the proxy from storage: it must hold the address and password given
        ' with OK, not the cancelled address.
        Dim proxy = New clsDataBaseLicense("MultiBaseCS", 400).Proxy
        Assert.Equal("http://proxy.local:8080/", proxy.Address.ToString)
        Assert.Equal("geheim", DirectCast(proxy.Credentials, Net.NetworkCredential).Password)
    End Sub

    <Fact>
    Public Sub Export_WritesTheConnectionInformationToXml()
        Ui.Reset(table:=True)
        Dim file = TempFile("Lizenzinformationen.xml")
        ' Answers the save dialog with the temp path, then the success message.
        Ui.Run(Sub(form) Ui.Click(form, Menu.cRibbonButtonExportLicenseData), Ui.ChooseFile(file), Ui.Answer("OK", "Export erfolgreich"))
        Dim data = XDocument.Load(file).Root.Element("LicenseDataBase")
        Assert.Equal(Builder.Host, data.Element("Host").Value)
        Assert.Equal(Builder.Port.ToString, data.Element("Instance").Value)
        Assert.Equal(Builder.Database, data.Element("DataBase").Value)
        ' Only the form of the checksum is checked: 64 upper-case hex digits.
        Assert.Matches("^[0-9A-F]{64}$", data.Element("CheckSum").Value)
    End Sub

    <Fact>
    Public Sub ImportByKey_MalformedKeyIsRefusedByFormat_WellFormedKeyByTheLicenceServer()
        Ui.Reset(table:=True)
        ' The prompt is also the Name of the input field that Fill looks up.
        Const cPrompt As String = "Bitte geben Sie den Lizenzschlüssel an."
        Ui.Run(Sub(form)
                   Ui.Click(form, Menu.cRibbonButtonImportLicenseData_License)
                   Ui.Click(form, Menu.cRibbonButtonImportLicenseData_License)
               End Sub,
               Ui.Fill("OK", (cPrompt, "ABC-123")),
               Sub(dialog)
                   ' With a malformed key the status, read while the error dialog is open, must
                   ' not mention the licence server, so the key was refused before any server
                   ' contact.
                   Assert.DoesNotContain("Lizenzserver", Ui.MainStatus())
                   Ui.Answer("OK", "Falsches Format")(dialog)
               End Sub,
               Ui.Fill("OK", (cPrompt, Guid.NewGuid().ToString("B").ToUpper)),
               Sub(dialog)
                   ' A well-formed random key gets past the format check and is refused by the
                   ' server.
                   Assert.Contains("vom Lizenzserver abgelehnt", Ui.MainStatus())
                   Ui.Answer("OK", "Fehler beim Import")(dialog)
               End Sub)
    End Sub

    <Fact>
    Public Sub ImportLicenseFile_IsReadAndRefused()
        Ui.Reset(table:=True)
        Dim file = TempFile("Kunde.melrevikLicense")
        ' WriteAllText uses UTF-8 without a BOM, so the six ASCII letters make the 6 bytes the
        ' status must report.
        IO.File.WriteAllText(file, "LIZENZ")
        Ui.Run(Sub(form) Ui.Click(form, Menu.cRibbonButtonImportLicenseData_LicenseFile), Ui.ChooseFile(file),
               Sub(dialog)
                   Assert.Contains("Kunde.melrevikLicense (6 Bytes) wurde abgelehnt", Ui.MainStatus())
                   Ui.Answer("OK", "Fehler beim Import")(dialog)
               End Sub)
    End Sub

    <Fact>
    Public Sub UpdateLicense_ByButtonAndF5_IsRefused()
        Ui.Reset(table:=True)
        ' F5 must open the same refusal dialog as the button.
        RunByButtonAndKey(Menu.cRibbonButtonUpdateLicenseData, Keys.F5, "Aktualisierung nicht erfolgreich")
    End Sub

    <Fact>
    Public Sub Help_ByButtonAndF1_NamesTheHelpContext()
        Ui.Reset(connected:=False)
        ' F1 must open the same help dialog as the button, naming the same help context.
        RunByButtonAndKey(Menu.cRibbonButtonHelp, Keys.F1, "HID_win_Main")
    End Sub

    <Fact>
    Public Sub Style_PickedEntryRecoloursIsCheckedAndIsRestoredAtNextStart()
        Ui.Reset(connected:=False)
        Ui.Run(Sub(form)
                   ' After Reset no style is stored, and Blue is shown pressed.
                   Assert.True(Ui.IsDown(form, clsRibbon.eStyles.Blue))
                   Ui.Click(form, clsRibbon.eStyles.Black)
                   Assert.Equal(SkinStyle.Black.BackColor, form.Ribbon.BackColor)
                   Assert.True(Ui.IsDown(form, clsRibbon.eStyles.Black))
                   Assert.False(Ui.IsDown(form, clsRibbon.eStyles.Blue))
               End Sub)
        ' The pick is stored per user as the enum's integer, in text form, under
        ' Settings\RibbonStyle.
        Assert.Equal(CInt(clsRibbon.eStyles.Black).ToString, New clsRegistry().GetSetting(clsRegistry.eRegistryType.HKEY_CURRENT_USER, Ui.RegistryRoot & "\Settings", "RibbonStyle", ""))
        ' A new window must read that setting back, pressing Black and colouring the ribbon with
        ' it.
        Ui.Run(Sub(form)
                   Assert.True(Ui.IsDown(form, clsRibbon.eStyles.Black))
                   Assert.Equal(SkinStyle.Black.BackColor, form.Ribbon.BackColor)
               End Sub)
    End Sub

    <Fact>
    Public Sub WrongPassword_ShowsNoConnectionWithTheDriversMessage()
        Ui.Reset(connected:=False)
        ' A copy of the test connection that differs only in the password.
        Dim wrong As New NpgsqlConnectionStringBuilder(Ui.Connection) With {.Password = "falsch"}
        ' Call is needed to invoke a member straight on a New expression. Passing True here gives
        ' a configured connection, so the window must try it and fail, instead of reporting that
        ' none is configured.
        Call New clsDataBaseLicense("MultiBaseCS", 400).SetConnectionFromConnectionString(wrong.ConnectionString, True)
        Ui.Run(Sub(form)
                   ' The status carries the database server's own error text.
                   Assert.Contains("password authentication failed", Ui.Status(form))
                   Assert.Contains("Es konnte keine Verbindung zu der konfigurierten Lizenz-Datenbank hergestellt werden.", Ui.Status(form))
                   Assert.All(ConnectionButtons, Sub(id) Assert.False(Ui.Item(form, id).Enabled))
               End Sub)
    End Sub

    <Fact>
    Public Sub FailingAction_EndsInTheErrorDialogAndTheWindowGoesOn()
        Ui.Reset()
        Ui.Run(Sub(form)
                   ' The malformed address ends in the program's error dialog with the call stack;
                   ' afterwards the window must still run with the button enabled.
                   Ui.Click(form, Menu.cRibbonButtonProxySettings)
                   Assert.True(Ui.Item(form, Menu.cRibbonButtonProxySettings).Enabled)
               End Sub,
               Ui.Fill("OK", ("Adresse", "http://[falsch")),
               Ui.Answer("OK", "Aufrufliste:", "Falls Sie den Fehler nicht selber eingrenzen können"))
    End Sub

    <Fact>
    Public Sub UnhandledException_ShowsTheErrorDialog_YesGoesOnNoEndsTheProgram()
        Ui.Reset()
        ' My.Application is reached by reflection because the property is not public.
        Dim application = GetType(frmMainExt).Assembly.GetType("MultiBaseCS_Lizenzmanager.My.MyProject").
            GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim failure As Exception = Nothing
        ' Throwing and catching gives the exception a stack trace, which the dialog must show
        ' under "Aufrufliste:".
        Try
            Throw New InvalidOperationException("Aktion fehlgeschlagen", New IO.IOException("Datei gesperrt"))
        Catch ex As Exception
            failure = ex
        End Try
        ' "Ja" must let the program go on (ExitApplication False), "Nein" must end it (True).
        For Each answer In {("Ja", False), ("Nein", True)}
            ' A fresh argument object per round, so each round's result comes from that round's
            ' answer alone.
            Dim e As New ApplicationServices.UnhandledExceptionEventArgs(True, failure)
            ' The handler runs on the UI thread inside Run, so its modal dialog is answered by the
            ' queue.
            Ui.Run(Sub(form) application.GetType().GetMethod("OnUnhandledException", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(application, {e}),
                   Ui.Answer(answer.Item1, "Aktion fehlgeschlagen", "Ursache:" & vbCrLf & "Datei gesperrt", "Aufrufliste:"))
            Assert.Equal(answer.Item2, e.ExitApplication)
        Next
    End Sub

End Class
