' Turns a character into its input codes by reading the key strings stored for it in a SQLite
' table. Each key is mapped to a Cangjie radical or a Zhuyin symbol, and for the phonetic kinds
' the Zhuyin is then converted by the native IQHDT_API into Zhuyin or one of two pinyin forms. The
' constructor loads the conversion table and builds both key maps, and GetMapCode opens and closes
' its own connection on every call. A missing converter, a missing database file or a failed read
' returns an error text instead of throwing.
Imports System.Data.SQLite
Imports System.Text
Imports System.IO

Namespace FenviVex
Public Enum CharMapCodeType
    PinYin_Han
    PinYin_Ton
    Zhuyin
    ChangJie
End Enum

Enum PinyinType
    PinYin_Han
    PinYin_Ton

End Enum

Public Class CharToMapCode
	Implements IDisposable
	Private conn As SQLiteConnection
	Private cmd As SQLiteCommand
	Private reader As SQLiteDataReader
	Private m_dbFilePath As String

	Private m_hdtAPI As New IQHDT_API
	Private m_iqTblFName As String = ""

	Private m_keyMapBPMF As New Dictionary(Of String, String)(42)
	Private m_strPh As String = "ㄅㄆㄇㄈㄉㄊㄋㄌˇㄍㄎㄏˋㄐㄑㄒㄓㄔㄕㄖˊㄗㄘㄙ˙ㄧㄨㄩㄚㄛㄜㄝㄞㄟㄠㄡㄢㄣㄤㄥㄦ"
	Private m_strKey As String = "1qaz2wsx3edc4rfv5tgb6yhn7ujm8ik,9ol.0p;/-"

	Private m_keyMapCJ As New Dictionary(Of String, String)(42)
	Private m_strCJ As String = "手田水口廿卜山戈人心日尸木火土竹十大中重難金女月弓一"
	Private m_strCJkey As String = "qwertyuiopasdfghjklzxcvbnm"

	Public Sub New()
		Try
            m_iqTblFName = String.Concat(Go9.GetGoing9InstallDir(), "\HDT.tbl")
			' A failed or throwing load leaves m_hdtAPI as Nothing, which GetMapCode checks first.
			' On success the converter is set to take Zhuyin, the form KeyStrokesMapCode produces
			' from the phonetic keys.
			If Not m_hdtAPI.LoadTBL(m_iqTblFName) Then
				m_hdtAPI = Nothing
			Else
				m_hdtAPI.SetCmpIDToZYin()
			End If
		Catch
			m_hdtAPI = Nothing
		End Try

		Dim arrayBPMF() As Char = m_strPh.ToCharArray()
		Dim arrayKey() As Char = m_strKey.ToCharArray()
		Dim i As Integer
		' Key and symbol strings are parallel, 41 characters each: position i of the key string
		' maps to position i of the symbol string, so '1' gives ㄅ and 'q' gives ㄆ. Keys must stay
		' distinct, because Add throws on a duplicate.
		For i = 0 To arrayKey.Length - 1
			m_keyMapBPMF.Add(arrayKey(i).ToString(), arrayBPMF(i).ToString())
		Next i

		Dim arrayCJ() As Char = m_strCJ.ToCharArray()
		Dim arrayCJkey() As Char = m_strCJkey.ToCharArray()

		' The same scheme for Cangjie: 26 letters in keyboard order, so 'q' gives 手 and 'w' gives
		' 田.
		For j As Integer = 0 To arrayCJkey.Length - 1
			m_keyMapCJ.Add(arrayCJkey(j).ToString(), arrayCJ(j).ToString())
		Next j
	End Sub

	Public Function GetMapCode(ByVal word As String, ByVal cmcType As CharMapCodeType, ByVal dbFilePath As String) As String
		If m_hdtAPI Is Nothing Then
			Return "對應碼初始化異常. "
		End If
		Dim listKeyStrokes As New List(Of String)()
		Dim listPhonic As New List(Of String)()
		Dim sb As New StringBuilder()
		Dim sbCJ As String = ""

		If Not File.Exists(dbFilePath) Then
			Return "對應碼資料來源異常. "
		End If

		m_dbFilePath = dbFilePath
		Dim dbConnPath As String = "Data Source=" & dbFilePath
		conn = New SQLiteConnection(dbConnPath)
		conn.Open()
		cmd = conn.CreateCommand()
		' All three phonetic kinds read the same table; only Cangjie reads its own.
		Select Case cmcType
			Case CharMapCodeType.PinYin_Han,CharMapCodeType.PinYin_Ton,CharMapCodeType.Zhuyin
				cmd.CommandText = "SELECT key FROM bpmf_punctuation WHERE ord != -1 AND value = @value"
			Case CharMapCodeType.ChangJie
				cmd.CommandText = "SELECT key FROM cj WHERE ord != -1 AND value = @value"
		End Select
		cmd.Parameters.AddWithValue("@value", word)

		' A database without the table, or any other failed read, gives the data source error.
		Try
			reader = cmd.ExecuteReader()
			If reader.HasRows Then
				Do While reader.Read()
					If cmcType = CharMapCodeType.ChangJie Then
						sbCJ &= reader.GetString(0) & " "
					Else
						'注音, 拼音
						listKeyStrokes.Add(reader.GetString(0))
					End If
				Loop
			End If
		Catch
			Return "對應碼資料來源異常. "
		Finally
			' Finally also runs when the Catch returns, so the connection is closed on every path
			' after Open.
			conn.Close()
		End Try

		If cmcType <> CharMapCodeType.ChangJie Then
			For Each keyStroke As String In listKeyStrokes
				listPhonic.Add(KeyStrokesMapCode(keyStroke, m_keyMapBPMF))
			Next keyStroke
		Else
			' All Cangjie rows arrive as one space-joined string, so the codes of several rows
			' come back as one merged result.
			Return KeyStrokesMapCode(sbCJ, m_keyMapCJ)
		End If

		Dim strPhonic As String = ""

		For Each phonic As String In listPhonic
			Select Case cmcType
				Case CharMapCodeType.Zhuyin
					strPhonic = m_hdtAPI.ToZYin(phonic, True)
				Case CharMapCodeType.PinYin_Ton
					strPhonic = m_hdtAPI.ToTPin(phonic, True)
				Case CharMapCodeType.PinYin_Han
					strPhonic = m_hdtAPI.ToHPin(phonic, True)
			End Select
			' A converted reading that is already a substring of the result is skipped, so rows
			' that give the same reading appear once.
			If sb.ToString().IndexOf(strPhonic) < 0 Then
				sb.Append(strPhonic)
			End If
		Next phonic

		Return sb.ToString()
	End Function

	''' <summary>
	''' Trims the input and drops spaces. A '_' starts a skipped run that ends at the next space.
	''' Mapped keys are appended with no separator, an unmapped character is appended with a space
	''' after it, and the result ends in one space. With the Cangjie map, "ab_x c" gives "日月金 " and
	''' "a=" gives "日= ".
	''' </summary>
	Private Function KeyStrokesMapCode(ByVal KeyStrokes As String, ByVal keyMapDict As Dictionary(Of String, String)) As String
		Dim sb As New StringBuilder()
		Dim inComment As Boolean = False

		Dim c As Char
		For Each c In KeyStrokes.Trim()
			If inComment Then
				If c = " "c Then
					inComment = False
				End If
				Continue For
			ElseIf c = "_"c Then
				inComment = True
			ElseIf c <> " "c Then
				Dim strCode As String = ""
				If keyMapDict.TryGetValue(c.ToString(), strCode) Then
					sb.Append(strCode)
				Else
					sb.Append(c)
					sb.Append(" ")
				End If
			End If
		Next c
		If sb.Length > 0 Then
			If sb.Chars(sb.Length - 1).ToString() <> " " Then
				sb.Append(" ")
			End If
		End If
		Return sb.ToString()
	End Function

	#Region "IDisposable Members"

	''' <summary>
	''' Only the converter is dropped, and later GetMapCode calls then return the initialisation
	''' error.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		m_hdtAPI = Nothing
	End Sub

	#End Region
End Class
End Namespace
