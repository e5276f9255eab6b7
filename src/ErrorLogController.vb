' Appends error reports to a log file in the per-user app-data folder. Each entry is a block of
' labelled lines: the action, the local time, the user, and the exception's message, stack trace
' and source. The second overload adds a note line, and two blank lines separate entries. Every
' failure, including creating the folder or opening the file, is swallowed, so logging never
' throws to its caller.
Imports System.IO
Imports System.Text

Namespace FenviVex
Public Class ErrorLogController
    ''' <summary>
    ''' A failed CreateDirectory is ignored and the path is still returned. The later open then
    ''' fails inside the writer's own Try.
    ''' </summary>
    Private Shared Function GetGoing9ErrorLogPath() As String
        Dim DefaultCCFilePath As String = Go9.GetAppDataGoing32Dir()
        Try
            If Not Directory.Exists(DefaultCCFilePath) Then
                Directory.CreateDirectory(DefaultCCFilePath)
            End If
        Catch
        End Try
        Return Path.Combine(DefaultCCFilePath, "going9error.log")
    End Function

    Public Shared Sub WriteToHiddenSysErrLog(ByVal actionName As String, ByVal errException As Exception)
        Try
            ' True opens the file in append mode, so entries build up across runs. Using closes
            ' the file after each entry.
            Using sw As New StreamWriter(GetGoing9ErrorLogPath(), True, Encoding.UTF8)
                sw.WriteLine("執行動作:" & vbTab & actionName)
                sw.WriteLine("日期" & vbTab & vbTab & ": " & DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToShortTimeString())
                sw.WriteLine("使用者" & vbTab & vbTab & ": " & Environment.UserName)
                sw.WriteLine("錯誤訊息" & vbTab & ": " & errException.Message)
                sw.WriteLine("堆疊追蹤" & vbTab & ": " & errException.StackTrace)
                sw.WriteLine("來源" & vbTab & vbTab & ": " & errException.Source)
                sw.WriteLine(" ")
                sw.WriteLine(" ")
            End Using
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Writes the same lines as the two-argument overload, with the note added before the blank
    ''' separator lines.
    ''' </summary>
    Public Shared Sub WriteToHiddenSysErrLog(ByVal actionName As String, ByVal errException As Exception, ByVal note As String)
        Try
            Using sw As New StreamWriter(GetGoing9ErrorLogPath(), True, Encoding.UTF8)
                sw.WriteLine("執行動作:" & vbTab & actionName)
                sw.WriteLine("日期" & vbTab & vbTab & ": " & DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToShortTimeString())
                sw.WriteLine("使用者" & vbTab & vbTab & ": " & Environment.UserName)
                sw.WriteLine("錯誤訊息" & vbTab & ": " & errException.Message)
                sw.WriteLine("堆疊追蹤" & vbTab & ": " & errException.StackTrace)
                sw.WriteLine("來源" & vbTab & vbTab & ": " & errException.Source)
                sw.WriteLine("註明" & vbTab & vbTab & ": " & note)
                sw.WriteLine(" ")
                sw.WriteLine(" ")
            End Using
        Catch
        End Try

    End Sub
End Class
End Namespace
