' Shared helpers that add one timestamped line to a daily log file in a Log folder, with a
' separate file for each category: error, event, transaction and action. The file name carries the
' current date as yyyyMMdd, so writing moves to a new file when the local date changes. None of
' the helpers throws; a failure's message goes back to the caller through the optional ByRef
' ErrInfo. The action log also echoes the line to the console.
Imports System.IO
Public Class Utility

    Public Shared Sub SaveErrorLogFile(strData As String, Optional ByRef ErrInfo As String = "")

        Dim cmdText As String = ""
        Dim objStreamWriter As StreamWriter
        Try
            Dim FileName As String

            ' The folder is created on demand here, as in the event and transaction logs below.
            Dim folderPath As String = Application.StartupPath + "\Log"
            If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)
            FileName = folderPath & "\Error_" & Date.Now.ToString("yyyyMMdd") & ".Log"

            ' True appends to the day's existing file and False creates a new one.
            If (System.IO.File.Exists(FileName)) Then
                objStreamWriter = New StreamWriter(FileName, True)
            Else
                objStreamWriter = New StreamWriter(FileName, False)
            End If
            ' An entry looks like "dd/MM/yyyy  hh:mm:ss tt : message", with a 12-hour clock and an
            ' AM/PM marker. The blank line that follows separates entries.
            objStreamWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objStreamWriter.WriteLine()
            objStreamWriter.Close()

        Catch ex As Exception
            ' The exception, such as a locked file or denied access, is swallowed, so a caller
            ' that omits ErrInfo gets no sign of the failure.
            ErrInfo = ex.Message
        End Try

    End Sub

    Public Shared Sub SaveEventLogFile(strData As String, Optional ByRef ErrInfo As String = "")

        Dim objStreamWriter As StreamWriter
        Try
            ' CreateDirectory does nothing when the folder already exists, so no existence check
            ' is needed first.
            Directory.CreateDirectory(Application.StartupPath + "\Log")
            ' folderPath holds the full file path with a .txt extension, not just the folder.
            Dim folderPath As String = Application.StartupPath + "\Log\Event_Log_" & Date.Now.ToString("yyyyMMdd") & ".txt"
            If (System.IO.File.Exists(folderPath)) Then
                objStreamWriter = New StreamWriter(folderPath, True)
            Else
                objStreamWriter = New StreamWriter(folderPath, False)
            End If
            ' No blank line follows, so event entries sit one per line, unlike error entries.
            objStreamWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objStreamWriter.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try

    End Sub

    Public Shared Sub SaveTransLogFile(strData As String, Optional ByRef ErrInfo As String = "")

        Dim cmdText As String = ""
        Dim objStreamWriter As StreamWriter
        Try
            Directory.CreateDirectory(Application.StartupPath + "\Log")
            ' Transaction entries use the Trans_ prefix in the same folder and format as the event
            ' log.
            Dim folderPath As String = Application.StartupPath + "\Log\Trans_" & Date.Now.ToString("yyyyMMdd") & ".txt"
            If (System.IO.File.Exists(folderPath)) Then
                objStreamWriter = New StreamWriter(folderPath, True)
            Else
                objStreamWriter = New StreamWriter(folderPath, False)
            End If
            objStreamWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objStreamWriter.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try

    End Sub

    Public Shared Sub SaveActionLogFile(strData As String, Optional ByRef ErrInfo As String = "")

        Try
            Dim objStreamWriter As StreamWriter
            Dim FileName As String
            ' BaseDirectory already ends with a path separator, so "Log" is appended without a
            ' backslash. Unlike Application.StartupPath, it does not depend on Windows Forms.
            Dim folderPath As String = AppDomain.CurrentDomain.BaseDirectory() & "Log"
            If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)

            FileName = folderPath & "\Action_" & Date.Now.ToString("yyyyMMdd") & ".Log"

            If (System.IO.File.Exists(FileName)) Then
                objStreamWriter = New StreamWriter(FileName, True)
            Else
                objStreamWriter = New StreamWriter(FileName, False)
            End If
            ' DateTime.Now is read separately for the console line and the file line, so the two
            ' timestamps can differ slightly.
            System.Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy") & "  " & DateTime.Now.ToString("hh:mm:ss tt") & " : " & strData)
            objStreamWriter.WriteLine(DateTime.Now.ToString("dd/MM/yyyy") & "  " & DateTime.Now.ToString("hh:mm:ss tt") & " : " & strData)
            objStreamWriter.WriteLine()
            objStreamWriter.Close()
        Catch ex As Exception
            ' The failure is reported the same way as in the other log helpers, and the console
            ' echo may already have been written.
            ErrInfo = ex.Message
        End Try

    End Sub

End Class
