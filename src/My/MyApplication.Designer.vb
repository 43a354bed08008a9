Option Strict On
Option Explicit On

Imports AK.Standard.Components

Namespace My
    
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = True
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.frmMainExt
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            Me.MinimumSplashScreenDisplayTime = 0
            Return MyBase.OnInitialize(commandLineArgs)
        End Function
        
        ''' <summary>
        ''' Liefert den Fehlertitel zurück
        ''' </summary>
        ''' <returns></returns>
        Friend Function Fehlertitel() As String
            Dim myTitle As String = "MultiBaseCS"

            Try
                If Not String.IsNullOrWhiteSpace(Me.Info.Title) Then
                    myTitle = Me.Info.Title
                End If
                myTitle &= " (" & AK.Standard.BaseClasses.clsProduktVersion.Aktuell.ToString(3) & ")"
            Catch ex As Exception
            End Try

            Return myTitle
        End Function

        ''' <summary>
        ''' Verarbeitet die unbehandelten ausnahmen
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Try
                e.ExitApplication = ShowErrorMessage(e.Exception)
            Catch ex As Exception
                e.ExitApplication = (MessageBox.Show("Bei der Programmausführung ist ein unbehandelter Fehler aufgetreten." & vbNewLine & vbNewLine &
                                             "Fehlermeldung:" & vbNewLine &
                                             e.Exception.Message & vbNewLine & vbNewLine &
                                             "Möchten Sie die Programmausführung fortsetzen?", "Unbehandelte Ausnahme",
                                             MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No)
            End Try
        End Sub

        ''' <summary>
        ''' Zeigt die Fehlmeldung 
        ''' </summary>
        ''' <param name="exc">Exception</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Private Function ShowErrorMessage(ByRef exc As Exception) As Boolean
            Try
                Dim info As String = ""
                Dim stackInfo As String = ""

                Dim ursache As New Text.StringBuilder
                Dim stackTraceText As New Text.StringBuilder

                Dim done = False
                Dim inxExc As Exception = exc
                Dim cLine() As String
                Dim lastLine As String = ""

                Try
                    stackTraceText.Append(exc.StackTrace.ToString)
                    While Not done
                        If inxExc IsNot Nothing Then
                            If inxExc.InnerException IsNot Nothing Then
                                If Not ursache.ToString.Contains(inxExc.InnerException.Message) Then
                                    If ursache.Length > 0 Then ursache.Append(vbNewLine)
                                    ursache.Append(inxExc.InnerException.Message)
                                End If
                                If stackTraceText.Length > 0 Then stackTraceText.Insert(0, vbNewLine)
                                stackTraceText.Insert(0, inxExc.InnerException.StackTrace)
                                inxExc = inxExc.InnerException
                            Else
                                Exit While
                            End If
                        Else
                            Exit While
                        End If
                    End While

                    If ursache.Length > 0 Then info = "Ursache:" & vbNewLine & ursache.ToString

                    If stackTraceText.Length > 0 Then
                        cLine = Split(stackTraceText.ToString, vbNewLine)
                        stackTraceText.Clear()
                        For inx As Integer = cLine.GetUpperBound(0) To cLine.GetLowerBound(0) Step -1
                            ' Lines without "(", such as empty lines or separator lines, name no method.
                            If cLine(inx).IndexOf("(") > 0 Then
                                Dim tLine As String = cLine(inx).Substring(1, cLine(inx).IndexOf("(") - 1).Trim
                                If tLine.StartsWith("bei ") Then tLine = tLine.Substring(4).Trim
                                If lastLine <> tLine Then
                                    If stackTraceText.Length > 0 Then stackTraceText.Append(vbNewLine)
                                    stackTraceText.Append(tLine)
                                End If
                                lastLine = tLine
                            End If
                        Next
                    End If

                    If stackTraceText.Length > 0 Then stackInfo = "Aufrufliste: " & vbNewLine & stackTraceText.ToString

                    Cursor.Current = Cursors.Default

                    Dim cVal = clsGlobalFunctions.ShowTaskDialog(Me.MainForm, Fehlertitel, exc.Message & vbNewLine & vbNewLine &
                                                   "Möchten Sie die Programmausführung fortsetzen?",
                                                   Microsoft.Samples.TaskDialogIcon.Warning, info,
                                                   Microsoft.Samples.TaskDialogCommonButtons.Yes Or Microsoft.Samples.TaskDialogCommonButtons.No, stackInfo, 270,
                                                   "Falls Sie den Fehler nicht selber eingrenzen können, geben Sie bitte diese Informationen an den Anwender-Support weiter.",
                                                   Microsoft.Samples.TaskDialogIcon.Information)

                    If cVal = Windows.Forms.DialogResult.Yes Then
                        'Continue
                        ShowErrorMessage = False
                    Else
                        'Application exit command
                        ShowErrorMessage = True
                    End If
                Catch ex As Exception
                    ' The caller then shows its own message and asks whether to go on.
                    Throw
                End Try

            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class

End Namespace
