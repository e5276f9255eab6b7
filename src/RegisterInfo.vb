' Reads licensing and product information for the application. The expiry and date-change checks
' come from native functions in a registration DLL, fed with the product number and the config
' path read from an INI file in the install directory; disk serial numbers also come from that
' DLL. The other getters each read one INI or registry value. Most methods catch failures, log
' them through ErrorLogController and return an empty string or a fallback value.
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Namespace FenviVex
Public Class RegisterInfo
    <DllImport("DLLJRegister.dll")> _
    Shared Function VolumeSerialNumber1() As Integer

    End Function

    <DllImport("DLLJRegister.dll")> _
    Shared Function VolumeSerialNumber2() As Integer

    End Function

    <DllImport("DLLJRegister.dll")> _
    Shared Function HaveProductNo(ByVal PDNO As String, ByVal PATH As String, ByVal C As String, ByVal B As String, ByVal A As String) As Integer
    End Function

    <DllImport("DLLJRegister.dll")> _
    Shared Function GetExpireDate(ByVal C As String, ByVal B As String, ByVal A As String, ByVal TYPE As String, ByVal NET As String, ByVal COM As String, ByVal FILEPATH As String, ByVal PDNO As String) As Integer
    End Function

    Public Shared Function IsExpire() As Boolean
        ' For the one disk serial equal to this literal, the result is False and the expiry date
        ' is never read.
        If GetDiskSerialNumber() = "D81B9612" Then
            Return False
        End If
        Dim expireDate As DateTime = GetExpireDate()
        ' The span is the expiry minus now. Days truncates toward zero, so it turns negative only
        ' a full day after expiry: 23 hours past expiry gives Days 0, which is not expired. If
        ' GetExpireDate fell back to Date.Now, the span is a fraction of a second negative and the
        ' result is False.
        Dim span As TimeSpan = New TimeSpan(expireDate.Ticks - DateTime.Now.Ticks)
        If span.Days < 0 Then
            Return True
        End If

        Return False
    End Function

    Public Shared Function IsModifyDate() As Boolean
        Dim value As Integer = HaveProductNo(GetProductNO(), GetConfigPath(), "", "", "")
        ' Only the native result -3 counts; any other value, including other negatives, gives
        ' False.
        If value = -3 Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetExpireDate() As DateTime
        Try
            ' Eight string arguments make overload resolution pick the native declaration, not
            ' this method.
            Dim val As Integer = GetExpireDate(GetProductNO(), GetConfigPath(), "swfinstaller.dat", "winregswfinfo.dat", "COM", "a", "b", "c")
            ' The custom format pads to eight digits and inserts slashes, so digits ABCDEFGH
            ' become "ABCD/EF/GH". Convert.ToDateTime parses that with the current culture, and a
            ' parse failure is logged and Date.Now is returned.
            Dim dateText As String = val.ToString("0000/00/00")
            Dim exDate As DateTime = Convert.ToDateTime(dateText)
            Return exDate
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GetExpireDate", ex)
            Return Date.Now
        End Try
    End Function

    Public Shared Function GetDiskSerialNumber() As String
        Try
            Dim result As New System.Text.StringBuilder()

            ' Each volume number is formatted as at least eight decimal digits and then passed to
            ' GetHexCode. A failure in either step is logged and the method returns "".
            Dim hexDiskNO1 As String = VolumeSerialNumber1().ToString("00000000")
            GetHexCode(hexDiskNO1, result)
            Dim hexDiskNO2 As String = VolumeSerialNumber2().ToString("00000000")
            GetHexCode(hexDiskNO2, result)

            Return result.ToString()
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GetDiskSerialNumber", ex)
        End Try
        Return ""
    End Function

    Private Shared Sub GetHexCode(ByVal source As String, ByRef result As System.Text.StringBuilder)
        Try
            If result Is Nothing Then
                result = New System.Text.StringBuilder()
            End If

            Dim hexCode As String

            ' Each pair of decimal digits, 00 to 99, becomes unpadded uppercase hex, so "00000123"
            ' gives the pairs 00, 00, 01, 23 and the text "00117". An odd length throws at the
            ' last pair; the catch logs the source and keeps what was already appended.
            For i As Integer = 0 To source.Length - 1 Step 2
                Dim char1 As Char = source(i)
                hexCode = String.Concat(char1.ToString(), source(i + 1).ToString())
                result.Append(Convert.ToString(Convert.ToInt32(hexCode), 16).ToUpper())
            Next i
        Catch
            ErrorLogController.WriteToHiddenSysErrLog("GetHexCode Data : ", New System.Exception(source))
        End Try
    End Sub

    Public Shared Function GetRegDatPath() As String
        Dim configPath As String = ""

        Try
            ' The INI value comes first, and the registry is read only when it is empty. If the
            ' key is missing, regKey is Nothing, the exception is caught, configPath stays "", and
            ' the result is just the file name, because Path.Combine with an empty first part
            ' returns the second.
            Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
            configPath = iniFile.IniReadValue("Config", "Path")

            If (configPath = "") Then
                Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SelreLix\Going9\", False)
                    configPath = regKey.GetValue("ConfigPath", "").ToString()
                End Using
            End If
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("StatusForm.GetRegDatPath", ex)
        End Try

        Return Path.Combine(configPath, "winregswfinfo.dat")
    End Function

    Public Shared Function GetConfigPath() As String
        Dim configPath As String = ""
        ' The INI controller is built outside the Try, so a failure there reaches the caller; only
        ' the read is caught. The getters below follow the same pattern.
        Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
        Try
            configPath = iniFile.IniReadValue("Config", "Path")
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GOForm.UtilFuncs.GetUsername", ex)
        End Try
        Return configPath
    End Function

    Public Shared Function GetUsername() As String
        Dim name As String = ""
        Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
        Try
            name = iniFile.IniReadValue("RegInfo", "UserName")
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GOForm.UtilFuncs.GetUsername", ex)
        End Try
        Return name
    End Function

    Public Shared Function GetUserEmail() As String
        Dim userEmail As String = ""
        Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
        Try
            userEmail = iniFile.IniReadValue("RegInfo", "UserEmail")
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GOForm.UtilFuncs.GetUserEmail", ex)
        End Try
        Return userEmail
    End Function

    Public Shared Function GetBuildDate() As String
        Dim buildDate As String = ""
        Try
            Dim rootkey As RegistryKey = Registry.LocalMachine
            Dim regkey As RegistryKey = rootkey.OpenSubKey("SOFTWARE\SelreLix\Going9")
            ' A missing key is created and then reopened read-only. Creating it needs write access
            ' to LocalMachine, and a failure there is caught and logged, leaving "". An absent
            ' value gives the literal default.
            If regkey Is Nothing Then
                rootkey.CreateSubKey("SOFTWARE\SelreLix\Going9").Close()
                regkey = rootkey.OpenSubKey("SOFTWARE\SelreLix\Going9")
            End If

            buildDate = regkey.GetValue("BuildDate", "20188102.2018").ToString()
            regkey.Close()

        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("Go9.GetBuildDate", ex)
        End Try
        Return buildDate
    End Function

    Public Shared Function GetProductSN() As String
        Dim productSN As String = ""
        Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
        Try
            productSN = iniFile.IniReadValue("RegInfo", "ProductKey")
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("GOForm.UtilFuncs.GetProductSN", ex)
        End Try
        ' Upper-cased with the invariant culture, so the result does not depend on the user's
        ' locale.
        Return productSN.ToUpperInvariant()
    End Function

    Public Shared Function GetProductNO() As String
        Dim productNO As String = ""
        Dim iniFile As New IniFileController(Path.Combine(Go9.GetGoing9InstallDir(), "Reg\IQ_RegsterAP_Data.ini"))
        Try
            productNO = iniFile.IniReadValue("Product", "ProductNO")
            String.IsNullOrEmpty(productNO)
        Catch ex As Exception
            ErrorLogController.WriteToHiddenSysErrLog("Go9.GetProductNO", ex)
        End Try

        ' Returns "" when the read fails.
        Return productNO
    End Function

End Class
End Namespace
