' Stand-in for AK.MultiBaseCS.BaseClasses (the product's base library, not to be had): the help
' contexts and the licence database on PostgreSQL through Npgsql. The maker's licence server
' can't be had: AskLicenseServer stands in for it and always refuses, and a licence file is read
' and refused, so no licence is ever taken in here.
Imports System.Data.Common
Imports AK.Standard.BaseClasses
Imports Npgsql

Namespace AK.MultiBaseCS.BaseClasses

    Public Class clsEnums
        Public Enum eHelpContext
            HID_win_Main = 1000
        End Enum
    End Class

    Public Class clsDataBaseLicense

        ' The same registry root as the program's own settings.
        Private Const cRegistryKey As String = "Software\melrevik GmbH\MultiBaseCS Lizenzmanager\Settings"
        Private Shared ReadOnly cColumns As String() = {"guid", "product", "number", "license_count", "valid_until", "last_update"}
        Private ReadOnly _Registry As New clsRegistry
        Private ReadOnly _Product As String
        Private ReadOnly _Number As Integer

        Public Event ShowLicenseMessage(Message As String)

        ''' <summary>The configured connection string; "" when none.</summary>
        Public ReadOnly Property ConnectionString As String = ""
        ''' <summary>The open connection; Nothing when none is configured or it failed.</summary>
        Public ReadOnly Property Connection As DbConnection
        ''' <summary>True once CheckDataBaseStructure passed for this connection.</summary>
        Public ReadOnly Property ConnectionChecked As Boolean

        Public Sub New(product As String, number As Integer)
            _Product = product
            _Number = number
        End Sub

        ''' <summary>Opens the connection; an OLE DB "Provider=" part is dropped. A failure goes out through ShowLicenseMessage.</summary>
        Public Sub SetConnectionFromConnectionString(connectionString As String, save As Boolean)
            _ConnectionString = String.Join(";", connectionString.Split(";"c).Where(Function(p) Not p.Trim.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase))).Trim
            _ConnectionChecked = False
            _Connection?.Dispose()
            _Connection = Nothing
            If save Then SaveSetting("ConnectionString_License", _ConnectionString)
            If _ConnectionString = "" Then Return
            Try
                Dim newConnection As New NpgsqlConnection(_ConnectionString)
                newConnection.Open()
                _Connection = newConnection
            Catch ex As Exception
                RaiseEvent ShowLicenseMessage(ex.Message)
            End Try
        End Sub

        Public Sub SetConnectionFromRegistry()
            SetConnectionFromConnectionString(Setting("ConnectionString_License"), False)
        End Sub

        ''' <summary>A .udl file is UTF-16: the line after "[oledb]" and the ";" comments. Any other file is the string itself.</summary>
        Public Sub SetConnectionFromFile(path As String, save As Boolean)
            Dim sConnection As String
            If IO.Path.GetExtension(path).Equals(".udl", StringComparison.OrdinalIgnoreCase) Then
                sConnection = IO.File.ReadAllLines(path, Text.Encoding.Unicode).FirstOrDefault(Function(l) l.Trim <> "" AndAlso Not l.StartsWith("[") AndAlso Not l.StartsWith(";"))
            Else
                sConnection = IO.File.ReadAllText(path)
            End If
            SetConnectionFromConnectionString(If(sConnection, "").Trim, save)
        End Sub

        Public Function CheckDataBaseStructure(showMessage As Boolean) As Boolean
            If _Connection Is Nothing Then Return False
            Using command = CreateCommand("SELECT count(*) FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = 'license' AND column_name = ANY(@p0)", CObj(cColumns))
                _ConnectionChecked = CInt(command.ExecuteScalar()) = cColumns.Length
            End Using
            If showMessage AndAlso Not _ConnectionChecked Then RaiseEvent ShowLicenseMessage("Die Lizenz-Tabelle fehlt oder ist unvollständig.")
            Return _ConnectionChecked
        End Function

        Public Function CreateDataBaseStructure() As Boolean
            Try
                Using command = CreateCommand("CREATE TABLE IF NOT EXISTS license (guid varchar(38) PRIMARY KEY, product varchar(50) NOT NULL, number integer NOT NULL, " &
                                              "license_count integer NOT NULL, valid_until date, last_update timestamp)")
                    command.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                RaiseEvent ShowLicenseMessage(ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>The stored licences of this product, a line each, or a line that there are none.</summary>
        Public ReadOnly Property License_Status As String
            Get
                Dim sb As New Text.StringBuilder
                Using command = CreateCommand("SELECT guid, license_count, valid_until, last_update FROM license WHERE product = @p0 AND number = @p1 ORDER BY valid_until", _Product, _Number),
                      reader = command.ExecuteReader()
                    While reader.Read()
                        sb.AppendLine($"Lizenz {reader(0)}: {reader(1)} Lizenz(en), gültig bis {reader(2):d}, letzte Aktualisierung {reader(3)}")
                    End While
                End Using
                Return If(sb.Length = 0, $"Es sind keine Lizenzen für {_Product} gespeichert.", sb.ToString)
            End Get
        End Property

        ''' <summary>The GUID of the newest stored licence of this product; "" when none.</summary>
        Public ReadOnly Property GUID_License As String
            Get
                Using command = CreateCommand("SELECT guid FROM license WHERE product = @p0 AND number = @p1 ORDER BY last_update DESC LIMIT 1", _Product, _Number)
                    Return If(command.ExecuteScalar(), "").ToString
                End Using
            End Get
        End Property

        Private ReadOnly Property Builder As NpgsqlConnectionStringBuilder
            Get
                Return New NpgsqlConnectionStringBuilder(_ConnectionString)
            End Get
        End Property

        Public ReadOnly Property ConnectionHost As String
            Get
                Return If(Builder.Host, "")
            End Get
        End Property

        ''' <summary>The port.</summary>
        Public ReadOnly Property ConnectionInstance As String
            Get
                Return Builder.Port.ToString
            End Get
        End Property

        Public ReadOnly Property ConnectionDataBase As String
            Get
                Return If(Builder.Database, "")
            End Get
        End Property

        ''' <summary>A SHA-256 hash of host, instance and database.</summary>
        Public ReadOnly Property CheckSum As String
            Get
                Using sha = Security.Cryptography.SHA256.Create()
                    Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes($"{ConnectionHost}|{ConnectionInstance}|{ConnectionDataBase}"))).Replace("-", "")
                End Using
            End Get
        End Property

        ''' <summary>The stored proxy; Nothing for none.</summary>
        Public ReadOnly Property Proxy As Net.WebProxy
            Get
                Dim address = Setting("Proxy_Address"), user = Setting("Proxy_User")
                If address = "" Then Return Nothing
                Return New Net.WebProxy(address) With {.Credentials = If(user = "", Nothing, New Net.NetworkCredential(user, Setting("Proxy_Password")))}
            End Get
        End Property

        Public Sub SetProxyProperties(newProxy As Net.WebProxy)
            Dim credential = TryCast(newProxy?.Credentials, Net.NetworkCredential)
            SaveSetting("Proxy_Address", If(newProxy?.Address?.ToString, ""))
            SaveSetting("Proxy_User", If(credential?.UserName, ""))
            SaveSetting("Proxy_Password", If(credential?.Password, ""))
        End Sub

        Public Function ImportLicenseDataToServer(licenseKey As String) As Boolean
            Return AskLicenseServer("Import des Lizenzschlüssels " & licenseKey)
        End Function

        Public Function UpdateLicenseDataFromServer() As Boolean
            Return AskLicenseServer("Aktualisierung der Lizenzdaten")
        End Function

        ''' <summary>Reads the licence file and refuses it: without the licence server no licence is taken.</summary>
        Public Function Import_LicenseFile(path As String) As Boolean
            Dim data = IO.File.ReadAllBytes(path)
            RaiseEvent ShowLicenseMessage($"Die Lizenzdatei {path} ({data.Length} Bytes) wurde abgelehnt: ohne den Lizenzserver kann sie nicht geprüft werden.")
            Return False
        End Function

        ''' <summary>Stand-in for the licence server, which can't be had here: it refuses every request.</summary>
        Private Function AskLicenseServer(request As String) As Boolean
            RaiseEvent ShowLicenseMessage(request & ": vom Lizenzserver abgelehnt (der Lizenzserver ist nicht erreichbar).")
            Return False
        End Function

        Private Function CreateCommand(sql As String, ParamArray values() As Object) As DbCommand
            Dim command = _Connection.CreateCommand()
            command.CommandText = sql
            For i = 0 To values.Length - 1
                Dim parameter = command.CreateParameter()
                parameter.ParameterName = "p" & i
                parameter.Value = values(i)
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

        Private Function Setting(name As String) As String
            Return _Registry.GetSetting(clsRegistry.eRegistryType.HKEY_CURRENT_USER, cRegistryKey, name, "")
        End Function

        Private Sub SaveSetting(name As String, value As String)
            _Registry.SaveSetting(clsRegistry.eRegistryType.HKEY_CURRENT_USER, cRegistryKey, name, value)
        End Sub

    End Class

End Namespace
