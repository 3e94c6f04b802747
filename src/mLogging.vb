' Appends a timestamped line to a log file in the user's roaming application data folder, creating
' the folder when needed; one lock serializes writers, and any failure is dropped without reaching
' the caller.
Imports System
Imports System.IO
Imports Microsoft.VisualBasic

Module mLogging

    Friend LoggingSyncObj As New Object
    Friend appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\UltraMailer\"

    Friend Sub AddLog(ByVal strLog As String)

        SyncLock LoggingSyncObj

            Try

                If Not Directory.Exists(appData) Then
                    Directory.CreateDirectory(appData)
                End If

                Using stream As StreamWriter = File.AppendText(appData & "UM_Desktop_log.txt")

                    ' hh is the 12-hour clock hour, and ffff adds four fractional-second digits.
                    stream.WriteLine(Now.ToString("dd/MM/yyyy hh:mm:ss.ffff") + " - " + strLog)
                    stream.Close()

                End Using


            Catch ex As Exception

            End Try

        End SyncLock

    End Sub

End Module
