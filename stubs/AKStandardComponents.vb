' Stand-in for AK.Standard.Components (the maker's shared UI library, not to be had): the task
' dialog as a modal Windows Forms dialog, the GUID check, and the input, proxy and connection
' dialogs, each with OK and Cancel.
Imports Microsoft.Samples

Namespace AK.Standard.Components

    Public Class clsGlobalFunctions

        ''' <summary>The answers of the task dialog, with the values of DialogResult.</summary>
        Public Enum AKTaskDialogCommonButtons
            Ok = 1
            Cancel = 2
            Yes = 6
            No = 7
        End Enum

        Public Shared Function ShowTaskDialog(owner As Object, title As String, instruction As String, icon As TaskDialogIcon, content As String, buttons As TaskDialogCommonButtons, expanded As String, width As Integer, footer As String, footerIcon As TaskDialogIcon) As AKTaskDialogCommonButtons
            Using dialog As New Form With {.Text = title, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                    .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .Size = New Size(Math.Max(width * 2, 300), 300)}
                Dim header As New Label With {.Text = instruction, .Dock = DockStyle.Top, .Height = 50, .Font = New Font(dialog.Font, FontStyle.Bold),
                    .Image = If(icon = TaskDialogIcon.Warning, SystemIcons.Warning, SystemIcons.Information).ToBitmap, .ImageAlign = ContentAlignment.MiddleRight, .TextAlign = ContentAlignment.MiddleLeft}
                Dim text As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical,
                    .Text = String.Join(vbCrLf & vbCrLf, {content, expanded, footer}.Where(Function(s) Not String.IsNullOrEmpty(s)))}
                Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
                For Each answer In {(TaskDialogCommonButtons.No, "Nein", DialogResult.No), (TaskDialogCommonButtons.Yes, "Ja", DialogResult.Yes), (TaskDialogCommonButtons.Ok, "OK", DialogResult.OK)}
                    If buttons.HasFlag(answer.Item1) Then bar.Controls.Add(New Button With {.Text = answer.Item2, .DialogResult = answer.Item3})
                Next
                dialog.Controls.AddRange({text, bar, header})
                Return dialog.ShowDialog(TryCast(owner, IWin32Window))
            End Using
        End Function

        Public Shared Function IsGUID(value As String) As Boolean
            Dim guid As Guid
            Return Guid.TryParse(value, guid)
        End Function

    End Class

End Namespace

Namespace AK.Standard.Components.Forms.DevEx

    ''' <summary>A dialog with labelled text fields and OK and Cancel.</summary>
    Public Class frmDialogBase
        Inherits Form

        Protected ReadOnly Fields As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(6)}

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            Size = New Size(400, 250)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
            bar.Controls.AddRange({cancel, ok})
            Controls.AddRange({Fields, bar})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        ''' <summary>Adds a field named after its caption.</summary>
        Protected Function AddField(caption As String, Optional password As Boolean = False) As TextBox
            Dim field As New TextBox With {.Name = caption, .UseSystemPasswordChar = password, .Width = 250}
            Fields.Controls.Add(New Label With {.Text = caption, .AutoSize = True})
            Fields.Controls.Add(field)
            Return field
        End Function
    End Class

    Public Class frmInputExt
        Inherits frmDialogBase

        Private ReadOnly _Header As New Label With {.Dock = DockStyle.Top, .Height = 30, .Padding = New Padding(6)}
        Private ReadOnly _Input As TextBox

        ''' <summary>Characters outside this set are not taken from the keyboard; empty takes all.</summary>
        Public Property AllowedChars As String = ""

        Public Sub New(caption As String, prompt As String, defaultValue As String)
            Text = caption
            _Input = AddField(prompt)
            _Input.Text = defaultValue
            Controls.Add(_Header)
            AddHandler _Input.KeyPress, Sub(sender, e) e.Handled = Not Char.IsControl(e.KeyChar) AndAlso AllowedChars <> "" AndAlso Not AllowedChars.Contains(e.KeyChar)
        End Sub

        Public WriteOnly Property HeaderText As String
            Set(value As String)
                _Header.Text = value
            End Set
        End Property

        Public WriteOnly Property IsMultiLine As Boolean
            Set(value As Boolean)
                _Input.Multiline = value
            End Set
        End Property

        Public WriteOnly Property IsShowCaption As Boolean
            Set(value As Boolean)
                Fields.Controls(0).Visible = value
            End Set
        End Property

        Public WriteOnly Property IsShowHeader As Boolean
            Set(value As Boolean)
                _Header.Visible = value
            End Set
        End Property

        Public ReadOnly Property Value As String
            Get
                Return _Input.Text
            End Get
        End Property
    End Class

    Public Class frmProxy
        Inherits frmDialogBase

        Private ReadOnly _Address As TextBox = AddField("Adresse")
        Private ReadOnly _User As TextBox = AddField("Benutzer")
        Private ReadOnly _Password As TextBox = AddField("Passwort", True)

        Public Sub New()
            Text = "Proxy-Einstellungen"
        End Sub

        ''' <summary>The proxy with its address, user and password; Nothing for none.</summary>
        Public Property Proxy As Net.WebProxy
            Get
                If _Address.Text.Trim = "" Then Return Nothing
                Return New Net.WebProxy(_Address.Text.Trim) With {.Credentials = If(_User.Text = "", Nothing, New Net.NetworkCredential(_User.Text, _Password.Text))}
            End Get
            Set(value As Net.WebProxy)
                Dim credential = TryCast(value?.Credentials, Net.NetworkCredential)
                _Address.Text = value?.Address?.ToString
                _User.Text = credential?.UserName
                _Password.Text = credential?.Password
            End Set
        End Property
    End Class

    Public Class frmConnectionString
        Inherits frmDialogBase

        Public Sub New()
            Text = "Lizenzdatenbank festlegen"
            AddField("Host")
            AddField("Port").Text = "5432"
            AddField("Database")
            AddField("Username")
            AddField("Password", True)
        End Sub

        ''' <summary>The filled fields as a PostgreSQL connection string; "" without a host.</summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Dim builder As New Data.Common.DbConnectionStringBuilder
                For Each field In Fields.Controls.OfType(Of TextBox)().Where(Function(f) f.Text.Trim <> "")
                    builder(field.Name) = field.Text.Trim
                Next
                Return If(builder.ContainsKey("Host"), builder.ConnectionString, "")
            End Get
        End Property
    End Class

End Namespace
