''' <summary>
''' WriteIni overwrites the registration ini in the Reg folder under the install directory, which
''' RegisterInfo's getters read. The first test reads values from the RegInfo, Product and Config
''' sections: the product key comes back upper-cased, and the data-file path appends
''' winregswfinfo.dat to the config path. The second test deletes the product key under
''' LocalMachine, expects a fixed default build value, then writes ConfigPath and BuildDate there.
''' With no Config section in the ini, the config path is empty, while the data-file path and build
''' value follow the registry, and Finally deletes the key again. The third test expects a serial
''' starting with "0", the fixed expiry it names, expired status and no modification.
''' </summary>
Public Class RegisterInfoTests
    Private Const ProductKey As String = "SOFTWARE\SelreLix\Going9"

    Private Shared Sub WriteIni(ByVal text As String)
        Dim regFolder As String = Path.Combine(Go9.GetGoing9InstallDir(), "Reg")
        Directory.CreateDirectory(regFolder)
        File.WriteAllText(Path.Combine(regFolder, "IQ_RegsterAP_Data.ini"), text)
    End Sub

    <Fact>
    Public Sub GettersReadTheRegistrationIni()
        WriteIni("[RegInfo]" & vbLf & "UserName=王小明" & vbLf & "UserEmail=ming@example.com" & vbLf & "ProductKey=ab12-cd34" & vbLf &
                 "[Product]" & vbLf & "ProductNO=G9-001" & vbLf & "[Config]" & vbLf & "Path=/var/going9" & vbLf)
        Assert.Equal("王小明", RegisterInfo.GetUsername())
        Assert.Equal("ming@example.com", RegisterInfo.GetUserEmail())
        Assert.Equal("AB12-CD34", RegisterInfo.GetProductSN())
        Assert.Equal("G9-001", RegisterInfo.GetProductNO())
        Assert.Equal("/var/going9", RegisterInfo.GetConfigPath())
        Assert.Equal("/var/going9/winregswfinfo.dat", RegisterInfo.GetRegDatPath())
    End Sub

    <Fact>
    Public Sub RegistryGivesTheConfigPathAndBuildDate()
        WriteIni("[RegInfo]" & vbLf & "UserName=王小明" & vbLf)
        Registry.LocalMachine.DeleteSubKeyTree(ProductKey, False)
        Try
            Assert.Equal("20188102.2018", RegisterInfo.GetBuildDate())
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ProductKey)
                key.SetValue("ConfigPath", "/etc/going9")
                key.SetValue("BuildDate", "20261215.1")
            End Using
            Assert.Equal("", RegisterInfo.GetConfigPath())
            Assert.Equal("/etc/going9/winregswfinfo.dat", RegisterInfo.GetRegDatPath())
            Assert.Equal("20261215.1", RegisterInfo.GetBuildDate())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(ProductKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub TheLicenceIsRefusedAndExpired()
        Dim serial As String = RegisterInfo.GetDiskSerialNumber()
        Assert.StartsWith("0", serial)
        Assert.NotEqual("D81B9612", serial)
        Assert.Equal(New DateTime(1970, 1, 1), RegisterInfo.GetExpireDate())
        Assert.True(RegisterInfo.IsExpire())
        Assert.False(RegisterInfo.IsModifyDate())
    End Sub
End Class
