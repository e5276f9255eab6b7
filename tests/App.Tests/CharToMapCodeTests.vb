''' <summary>
''' The tests build a temporary SQLite database that has an empty tablelist table. IMTableController
''' then fills a phonetic table with four rows for one character, two of them with the same code,
''' and a "cj" table with one code for another character. The first test expects GetMapCode to give
''' each distinct reading once, each followed by a space, in Zhuyin and in both pinyin forms; the
''' row with a negative third value does not appear. It also checks the ChangJie output for the
''' second character. The second test checks the message for a database path that does not exist. It
''' then moves HDT.tbl out of the install directory to get the initialization message, and puts the
''' file back in Finally even if the assertion fails.
''' </summary>
Public Class CharToMapCodeTests
    ''' <summary>
    ''' An IM database, made through IMTableController, where 重 has two readings (one listed
    ''' twice) and 明 has the ChangJie code "ab".
    ''' </summary>
    Private Shared Function NewImDb() As String
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Using conn As New SQLiteConnection("Data Source=" & dbPath)
            conn.Open()
            Using cmd As SQLiteCommand = conn.CreateCommand()
                cmd.CommandText = "CREATE TABLE tablelist (name TEXT)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using im As New IMTableController("Data Source=" & dbPath)
            im.CreateNewIMTable("bpmf_punctuation")
            im.Insert(New List(Of IMTableBase) From {New IMTableBase("5j/4", "重", 0), New IMTableBase("tj/6", "重", 1), New IMTableBase("5j/4", "重", 2), New IMTableBase("xj/6", "重", -1)})
            im.CreateNewIMTable("cj")
            im.TryToChangeTable("cj")
            im.Insert(New IMTableBase("ab", "明", 0))
        End Using
        Return dbPath
    End Function

    <Fact>
    Public Sub GetMapCodeGivesEachReadingOnceInEveryCode()
        Dim dbPath As String = NewImDb()
        Using mapCode As New CharToMapCode()
            Assert.Equal("ㄓㄨㄥˋ ㄔㄨㄥˊ ", mapCode.GetMapCode("重", CharMapCodeType.Zhuyin, dbPath))
            Assert.Equal("jhong4 chong2 ", mapCode.GetMapCode("重", CharMapCodeType.PinYin_Ton, dbPath))
            Assert.Equal("zhong4 chong2 ", mapCode.GetMapCode("重", CharMapCodeType.PinYin_Han, dbPath))
            Assert.Equal("日月 ", mapCode.GetMapCode("明", CharMapCodeType.ChangJie, dbPath))
        End Using
    End Sub

    <Fact>
    Public Sub GetMapCodeReportsAMissingDatabaseOrTable()
        Using mapCode As New CharToMapCode()
            Assert.Equal("對應碼資料來源異常. ", mapCode.GetMapCode("重", CharMapCodeType.Zhuyin, Path.Combine(Path.GetTempPath(), "missing.db")))
        End Using
        Dim tbl As String = Path.Combine(Go9.GetGoing9InstallDir(), "HDT.tbl")
        File.Move(tbl, tbl & ".away")
        Try
            Using mapCode As New CharToMapCode()
                Assert.Equal("對應碼初始化異常. ", mapCode.GetMapCode("重", CharMapCodeType.Zhuyin, NewImDb()))
            End Using
        Finally
            File.Move(tbl & ".away", tbl)
        End Try
    End Sub
End Class
