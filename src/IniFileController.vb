Namespace FenviVex
''' <summary>
''' Reads "key=value" lines of an ini file's sections. A missing file, section or key gives "".
''' </summary>
Public Class IniFileController
    Private m_path As String

    Public Sub New(ByVal iniPath As String)
        m_path = iniPath
    End Sub

    ''' <summary>
    ''' Each call rereads the whole file and trims every line. A bracketed line turns matching on or
    ''' off, so a section that appears again later in the file is searched again. Section and key
    ''' names match ignoring case, and the first matching key wins.
    ''' </summary>
    Public Function IniReadValue(ByVal section As String, ByVal key As String) As String
        If Not System.IO.File.Exists(m_path) Then
            Return ""
        End If
        Dim inSection As Boolean = False
        For Each line As String In System.IO.File.ReadAllLines(m_path)
            Dim text As String = line.Trim()
            If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                inSection = String.Equals(text.Substring(1, text.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso text.Contains("=") Then
                ' The split is at the first "=", so a line "a=b=c" read with key "a" gives "b=c".
                ' A line with an empty key matches only an empty key.
                Dim pos As Integer = text.IndexOf("="c)
                If String.Equals(text.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return text.Substring(pos + 1).Trim()
                End If
            End If
        Next line
        Return ""
    End Function
End Class
End Namespace
