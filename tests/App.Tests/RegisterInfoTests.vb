
Public Class RegisterInfoTests
    Private Shared Sub WriteIni(ByVal text As String)
        Dim regFolder As String = Path.Combine(Go9.GetGoing9InstallDir(), "Reg")
        Directory.CreateDirectory(regFolder)
        File.WriteAllText(Path.Combine(regFolder, "IQ_RegsterAP_Data.ini"), text)
    End Sub

    <Fact>
    Public Sub GetUsernameReadsTheRegistrationIni()
        WriteIni("[RegInfo]" & vbLf & "UserName=王小明" & vbLf)
        Assert.Equal("王小明", RegisterInfo.GetUsername())
    End Sub
End Class
