Imports System.Threading
Imports AK.MultiBaseCS.BaseClasses
Imports AK.Standard.BaseClasses
Imports DevExpress.XtraBars
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds frmMainExt as the program does on a UI thread of its own, runs a job on it and answers
''' each dialog that opens (task dialogs, the program's forms, Mono's file dialogs) with the next answer.
''' </summary>
Public Class Ui

    ''' <summary>
    ''' Per-user registry key where the program keeps its settings; Reset deletes the whole tree.
    ''' </summary>
    Public Const RegistryRoot As String = "Software\melrevik GmbH\MultiBaseCS Lizenzmanager"
    ''' <summary>
    ''' The environment variable, when set, replaces the local default database.
    ''' </summary>
    Public Shared ReadOnly Connection As String = If(Environment.GetEnvironmentVariable("LIZENZ_TEST_CONNECTION"), "Host=localhost;Database=lizenztest;Username=lizenztest;Password=lizenztest")
    ''' <summary>
    ''' The INI path as the program itself works it out, so the tests write and delete the file it
    ''' reads.
    ''' </summary>
    Public Shared ReadOnly IniFile As String = New clsApplication().Version.INIFile

    ''' <summary>Forgets the settings and the INI file, drops the licence table and creates it again if asked.</summary>
    Public Shared Sub Reset(Optional connected As Boolean = True, Optional table As Boolean = False)
        ' With False, a missing key is no error.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegistryRoot, False)
        IO.File.Delete(IniFile)
        Execute("DROP TABLE IF EXISTS license")
        Dim db As New clsDataBaseLicense("MultiBaseCS", 400)
        ' Reset passes its flag straight on, so each test starts from a known connection state.
        db.SetConnectionFromConnectionString(Connection, connected)
        If table Then db.CreateDataBaseStructure()
        ' Disposes the connection so no session stays open on the database between tests.
        db.Connection.Dispose()
    End Sub

    ''' <summary>
    ''' The parameters have no names, so they bind by position to $1, $2 and so on.
    ''' </summary>
    Public Shared Sub Execute(sql As String, ParamArray values() As Object)
        Using db As New NpgsqlConnection(Connection), command As New NpgsqlCommand(sql, db)
            db.Open()
            For Each value In values
                command.Parameters.Add(New NpgsqlParameter With {.Value = value})
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Uses the program's own structure check; the Finally disposes the connection even if the
    ''' check throws.
    ''' </summary>
    Public Shared Function TableExists() As Boolean
        Dim db As New clsDataBaseLicense("MultiBaseCS", 400)
        db.SetConnectionFromConnectionString(Connection, False)
        Try
            Return db.CheckDataBaseStructure(False)
        Finally
            db.Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Dialogs are answered in the order they open; each answer is used once and every one must be
    ''' used.
    ''' </summary>
    Public Shared Sub Run(job As Action(Of frmMainExt), ParamArray answers() As Action(Of Form))
        Dim failure As Exception = Nothing
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim thread As New Thread(
            Sub()
                ' A dialog is answered only once, even if it stays open for some ticks while it
                ' closes.
                Dim answered As New HashSet(Of Form)
                ' With no Application.Run here, ticks arrive only while something pumps messages,
                ' chiefly a dialog's modal loop. The job's code is blocked inside ShowDialog
                ' there, so only the timer can answer the dialog.
                Using timer As New Windows.Forms.Timer With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not answered.Contains(f))
                            If dialog Is Nothing Then Return
                            answered.Add(dialog)
                            Try
                                ' An extra dialog is recorded as a failure and closed so the job
                                ' can go on and the thread can end.
                                If pending.Count = 0 Then Throw New InvalidOperationException("unexpected dialog: " & Text(dialog))
                                pending.Dequeue()(dialog)
                            Catch ex As Exception
                                ' Keeps the first failure; later ones are often caused by it.
                                failure = If(failure, ex)
                                dialog.Close()
                            End Try
                        End Sub
                    timer.Start()
                    Try
                        Using form As New frmMainExt
                            form.Show()
                            job(form)
                        End Using
                    Catch ex As Exception
                        failure = If(failure, ex)
                    End Try
                End Using
            End Sub) With {.IsBackground = True}
        ' Windows Forms and the dialogs need an STA thread. IsBackground keeps a hung UI thread
        ' from holding the test process open.
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ' If the job hangs, any failure seen so far goes into the message.
        Assert.True(thread.Join(60000), "the job did not end: " & failure?.ToString)
        ' Rethrows with the original stack trace, and only after the thread ended.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.Empty(pending)
    End Sub

    Public Shared Function Item(form As frmMainExt, id As Integer) As BarItem
        ' First throws when the ribbon has no item with this id.
        Return form.Ribbon.Items.First(Function(i) i.Id = id)
    End Function

    Public Shared Function IsDown(form As frmMainExt, id As Integer) As Boolean
        ' Only check-style items have Down; the cast fails for plain buttons.
        Return DirectCast(Item(form, id), BarBaseButtonItem).Down
    End Function

    Public Shared Sub Click(form As frmMainExt, id As Integer)
        Item(form, id).PerformClick()
    End Sub

    ''' <summary>Sends a key down to the form as Windows Forms hands on a keystroke.</summary>
    Public Shared Sub PressKey(form As Form, key As Keys)
        ' &H100 is WM_KEYDOWN; PreProcessMessage lets the form's shortcut handling see it as a
        ' real keystroke.
        form.PreProcessMessage(Message.Create(form.Handle, &H100, New IntPtr(key), IntPtr.Zero))
    End Sub

    Public Shared Function Status(form As Form) As String
        ' Controls looks up a direct child by name only.
        Return form.Controls("txtDataBaseStatus").Text
    End Function

    ''' <summary>The status box of the open main window, read while a dialog is open.</summary>
    Public Shared Function MainStatus() As String
        ' Used while a dialog blocks the job, so the window is taken from the open forms.
        Return Status(Application.OpenForms.OfType(Of frmMainExt).First())
    End Function

    Public Shared Function Text(control As Control) As String
        ' Gathers the text of the control and all its children, one entry per line, so assertions
        ' can find text at any depth.
        Return control.Text & vbLf & String.Join(vbLf, control.Controls.Cast(Of Control).Select(Function(c) Text(c)))
    End Function

    Public Shared Function Field(form As Form, name As String) As Control
        Return All(form).First(Function(c) c.Name = name)
    End Function

    Private Shared Sub Press(control As Control, captions As String())
        ' Presses the first button whose caption is in the list, so one answer serves both open
        ' and save dialogs.
        All(control).OfType(Of Button).First(Function(b) captions.Contains(b.Text)).PerformClick()
    End Sub

    Private Shared Function All(control As Control) As IEnumerable(Of Control)
        ' Each descendant comes just before its own children.
        Return control.Controls.Cast(Of Control).SelectMany(Function(c) All(c).Prepend(c))
    End Function

    ''' <summary>Checks that the dialog shows each text, then presses the button.</summary>
    Public Shared Function Answer(button As String, ParamArray shown() As String) As Action(Of Form)
        Return Sub(dialog)
                   For Each s In shown
                       Assert.Contains(s, Text(dialog))
                   Next
                   Press(dialog, {button})
               End Sub
    End Function

    Public Shared Function Fill(button As String, ParamArray fields() As (Name As String, Value As String)) As Action(Of Form)
        Return Sub(dialog)
                   For Each f In fields
                       Field(dialog, f.Name).Text = f.Value
                   Next
                   Press(dialog, {button})
               End Sub
    End Function

    ''' <summary>Types the path into Mono's file dialog and opens or saves it.</summary>
    Public Shared Function ChooseFile(path As String) As Action(Of Form)
        Return Sub(dialog)
                   ' The editable combo box among the dialog's direct children holds the file
                   ' name.
                   dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   Press(dialog, {"Open", "Save"})
               End Sub
    End Function

End Class
