' Handles the application's startup, unhandled-exception and shutdown events: startup sets process
' environment variables and the theme, a crash is logged and the user is asked whether to exit,
' and shutdown closes the log. Each handler swallows its own failures so it cannot raise a second
' exception.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Class MyApplication

        Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

            ' These process-level variables are set first, so they are in place before later code
            ' reads them.
            Environment.SetEnvironmentVariable("No_SQLiteXmlConfigFile", "1")
            Environment.SetEnvironmentVariable("PreLoadSQLite_NoSearchForDirectory", "1")
            Environment.SetEnvironmentVariable("PreLoadSQLite_BaseDirectory", System.Windows.Forms.Application.StartupPath)

            ' A theme failure is ignored so startup still completes.
            Try
                DarkMode.SetAppTheme(DarkMode.Theme.SYSTEM)
            Catch ex As Exception

            End Try

        End Sub

        Private Sub Application_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs) Handles Me.UnhandledException

            Try
                ' Logging may be Nothing if the failure happens before it is created.
                If Logging IsNot Nothing Then
                    Logging.DumpStringTofile(e.Exception, "UNHANDLED", "")
                    Logging.WriteLine("UNHANDLED: " & e.Exception.ToString)
                End If
            Catch ex As Exception

            End Try

            Try

                Dim MsgBoxRes As Integer = LangBox.Show("Something went wrong that " & My.Application.Info.Title & " could not handle:" & Environment.NewLine & Environment.NewLine _
                                    & e.Exception.Message & Environment.NewLine & Environment.NewLine & "Close the program?" & Environment.NewLine & "Choose No to try to keep going, things may be unstable.", _
                                     "Unexpected error", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)

                ' Yes exits; No or any other result keeps the program running.
                e.ExitApplication = MsgBoxRes = System.Windows.Forms.DialogResult.Yes

            Catch ex As Exception
                ' If the dialog cannot be shown, exiting is the fallback.
                e.ExitApplication = True
            End Try

        End Sub

        Private Sub Application_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            Try
                ' Closes the log once at shutdown.
                If Logging IsNot Nothing Then Logging.Close()
            Catch ex As Exception

            End Try

        End Sub
    End Class
End Namespace
