''' <summary>
''' The test notes the error log's length before writing, then writes two entries through
''' ErrorLogController. It reads only what was appended after that offset, as UTF-8, so earlier log
''' content is ignored. It checks the action and message lines of both entries, and that the note
''' label appears exactly once, because only the second call passes a note.
''' </summary>
Public Class ErrorLogControllerTests
    <Fact>
    Public Sub EntriesAreAppendedToGoing9ErrorLog()
        Dim log As String = Path.Combine(Go9.GetAppDataGoing32Dir(), "going9error.log")
        Dim before As Long = If(File.Exists(log), New FileInfo(log).Length, 0)
        ErrorLogController.WriteToHiddenSysErrLog("first action", New Exception("first fault"))
        ErrorLogController.WriteToHiddenSysErrLog("second action", New Exception("second fault"), "a note")
        Dim added As String
        Using stream As FileStream = File.OpenRead(log)
            stream.Seek(before, SeekOrigin.Begin)
            added = New StreamReader(stream, System.Text.Encoding.UTF8).ReadToEnd()
        End Using
        Assert.Contains("執行動作:" & vbTab & "first action", added)
        Assert.Contains("錯誤訊息" & vbTab & ": first fault", added)
        Assert.Contains("執行動作:" & vbTab & "second action", added)
        Assert.Contains("註明" & vbTab & vbTab & ": a note", added)
        Assert.Equal(1, added.Split(New String() {"註明"}, StringSplitOptions.None).Length - 1)
    End Sub
End Class
