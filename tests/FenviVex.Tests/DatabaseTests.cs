/*
 * Tests of the database controllers, each run against its own SQLite file in a new temp folder so
 * that no test sees another's rows. NewDb and MakeDb make that file and, unless told not to, run
 * schema.sql from the install folder's Database folder; a file made without the schema is how the
 * missing-table cases are tested. Exec runs SQL with values bound as @p0, @p1 and so on, and some
 * tests use it to insert history rows directly, since those controllers are only read, updated and
 * deleted here. The last test shares one connection and transaction between two controllers to
 * check commit and rollback together.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading;
using FenviVex;
using FenviVex.Database.Controller;
using FenviVex.Database.Model;
using Xunit;

public class DatabaseTests
{
    /// <summary>
    /// Each call makes a new folder named from a GUID in "N" form (32 hex digits, no hyphens), so
    /// two calls don't share one; the folders are left in place afterwards.
    /// </summary>
    internal static string NewFolder()
    {
        string folder = Path.Combine(Path.GetTempPath(), "fenvivex-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    /// <summary>
    /// A new database file in a new temp folder, holding the tables of src/Database/schema.sql
    /// unless withSchema is false; returns its connection string.
    /// </summary>
    internal static string NewDb(bool withSchema = true)
    {
        return MakeDb(Path.Combine(NewFolder(), "test.db"), withSchema);
    }

    /// <summary>
    /// Opening the connection is what creates the database file at path; the connection is closed
    /// again before returning, so callers get only the connection string, e.g. "Data
    /// Source=/tmp/fenvivex-…/test.db".
    /// </summary>
    internal static string MakeDb(string path, bool withSchema = true)
    {
        using (var conn = new SQLiteConnection("Data Source=" + path))
        {
            conn.Open();
            // With withSchema false the file is left empty of tables, which
            // MissingTablesGiveEmptyListsAndFalse and the profile test rely on.
            if (withSchema)
                Exec(conn, File.ReadAllText(Path.Combine(Go9.GetGoing9InstallDir(), "Database", "schema.sql")));
        }
        return "Data Source=" + path;
    }

    internal static void Exec(SQLiteConnection conn, string sql, params object[] values)
    {
        using (var cmd = conn.CreateCommand())
        {
            cmd.CommandText = sql;
            for (int i = 0; i < values.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, values[i]);
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Opens and closes its own connection for each call, so the rows are written before a
    /// controller opened later reads them.
    /// </summary>
    static void Exec(string connectionString, string sql, params object[] values)
    {
        using (var conn = new SQLiteConnection(connectionString))
        {
            conn.Open();
            Exec(conn, sql, values);
        }
    }

    [Fact]
    public void IMTableIsListedFilledExtendedAndDropped()
    {
        string db = NewDb();
        SQLiteConnection connection;
        // A name with a space, too.
        using (var im = new IMTableController(db))
        {
            // The connection is kept outside the using block so that, after disposal, the test can
            // check that it was released.
            connection = (SQLiteConnection)im.GetConnection();
            Assert.True(im.CreateNewIMTable("my cj"));
            Assert.True(im.CheckIMTableExist("my cj"));
            Assert.True(im.TryToChangeTable("my cj"));
            // A list insert and a single insert both succeed, and Select returns the rows in
            // insertion order; each is compared as key, value and ord joined, e.g. "a" + "日" + 0
            // gives "a日0".
            Assert.True(im.Insert(new List<IMTableBase> { new IMTableBase("a", "日", 0), new IMTableBase("b", "月", 1) }));
            Assert.True(im.Insert(new IMTableBase("c", "金", 2)));
            Assert.Equal(new[] { "a日0", "b月1", "c金2" }, im.Select().Select(r => r.key + r.value + r.ord));

            // Property and key column names are the given name prefixed with "_property_" or
            // "_key_".
            string column = im.MakePropertyColData("name");
            Assert.Equal("_property_name", column);
            Assert.Equal("_key_name", im.MakeKeyColData("name"));
            Assert.False(im.CheckIMTableColumnsExist("my cj", column));
            // On a connection that has changed no rows yet, too.
            using (var fresh = new IMTableController(db))
                Assert.True(fresh.AddColumn("my cj", column, "TEXT"));
            Assert.True(im.CheckIMTableColumnsExist("my cj", column));
            // Adding a column that already exists returns false rather than throwing.
            Assert.False(im.AddColumn("my cj", column, "TEXT"));

            // After the drop, the table can neither be found nor switched to.
            Assert.True(im.DropNewIMTable("my cj"));
            Assert.False(im.CheckIMTableExist("my cj"));
            Assert.False(im.TryToChangeTable("my cj"));
            // Its tablelist row went with it.
            Assert.False(im.DropNewIMTable("my cj"));
        }
        // Disposing the controller released its connection.
        Assert.Throws<ObjectDisposedException>(() => connection.State);
    }

    [Fact]
    public void CustomIMNamesAreWrittenFromTheFirstOnListedAndDeleted()
    {
        string db = NewDb();
        using (var im = new IMTableController(db))
        {
            im.CreateNewIMTable("mine");
        }
        // "yours" has no table yet.
        using (var custom = new CustomIMController(db))
        {
            // A custom IM name is accepted whether or not an IM table of that name exists, and
            // Select lists the names in the order they were written.
            Assert.True(custom.WriterCustomTable("mine"));
            Assert.True(custom.WriterCustomTable("yours"));
            Assert.Equal(new[] { "mine", "yours" }, custom.Select().Select(r => r.imTableName));
            Assert.True(custom.Delete(new CustomIMTable { imTableName = "mine" }));
            // Deleting a name a second time returns false, as no row matches it any more.
            Assert.False(custom.Delete(new CustomIMTable { imTableName = "mine" }));
            Assert.Equal(new[] { "yours" }, custom.Select().Select(r => r.imTableName));
        }
    }

    [Fact]
    public void CharToWordTableIsSelectedByHeadNameFilledAndDropped()
    {
        using (var c2w = new Char2WordTableController(NewDb()))
        {
            // The full table name is the head name followed by "_char2word_table".
            string table = c2w.MakeTableName("cangjie");
            Assert.Equal("cangjie_char2word_table", table);
            // setTableHeadName returns false while the table does not exist and true once it has
            // been created.
            Assert.False(c2w.setTableHeadName("cangjie"));
            Assert.True(c2w.CreateNewCharToWordTable(table));
            Assert.True(c2w.setTableHeadName("cangjie"));
            Assert.True(c2w.Insert(new char2wordBase { characters = "日", wordId = 7, logProb = -1.5, backOff = -0.5 }));
            Assert.True(c2w.Insert(new List<char2wordBase> { new char2wordBase { characters = "月", wordId = 8, logProb = -2.5 } }));
            var rows = c2w.Select();
            // backOff left unset reads back as 0, so the second row joins to "月" + 8 + "-2.5" +
            // "0" = "月8-2.50".
            Assert.Equal(new[] { "日7-1.5-0.5", "月8-2.50" }, rows.Select(r => r.characters + r.wordId + r.logProb + r.backOff));

            Assert.True(c2w.setFullTableName(table));
            Assert.True(c2w.DropNewCharToWordTable(table));
            // Once the table is dropped, setFullTableName returns false and Select gives an empty
            // list rather than throwing.
            Assert.False(c2w.setFullTableName(table));
            Assert.Empty(c2w.Select());
        }
    }

    [Fact]
    public void ChasewMappingRowsAreInsertedUpdatedAndDeleted()
    {
        using (var map = new ChasewC2WMappingTableController(NewDb()))
        {
            // No mapping table exists until CreateNewIMTable makes it.
            Assert.False(map.CheckIMTableExist());
            Assert.True(map.CreateNewIMTable());
            var first = new ChasewC2WMappingTable { chasewKeystrokes = "a", char2WordCharacters = "日", bpmfKeystrokes = "b" };
            var second = new ChasewC2WMappingTable { chasewKeystrokes = "c", char2WordCharacters = "月", bpmfKeystrokes = "d" };
            Assert.True(map.Insert(first));
            Assert.True(map.Insert(second));
            var changed = new ChasewC2WMappingTable { chasewKeystrokes = "e", char2WordCharacters = "金", bpmfKeystrokes = "f" };
            // Update replaces the row that matches its second argument; a second call finds no row
            // still matching first and returns false.
            Assert.True(map.Update(changed, first));
            Assert.False(map.Update(changed, first));
            // The updated row keeps its place ahead of the row inserted after it.
            Assert.Equal(new[] { "e金f", "c月d" }, map.Select().Select(r => r.chasewKeystrokes + r.char2WordCharacters + r.bpmfKeystrokes));
            Assert.True(map.Delete(second));
            Assert.Single(map.Select());
            // DeleteAll returns true when it removed rows and false on an already empty table.
            Assert.True(map.DeleteAll());
            Assert.False(map.DeleteAll());
            Assert.Empty(map.Select());
        }
    }

    [Fact]
    public void WordListJoinsWordTableWithCangjieCharToWordTable()
    {
        string db = NewDb();
        using (var c2w = new Char2WordTableController(db))
        {
            // Only wordId 1 gets a row in cangjie_char2word_table; wordId 2 exists only in
            // word_table.
            c2w.CreateNewCharToWordTable("cangjie_char2word_table");
            c2w.setTableHeadName("cangjie");
            c2w.Insert(new char2wordBase { characters = "日", wordId = 1, logProb = -1.25, backOff = -0.75 });
        }
        Exec(db, "INSERT INTO word_table (wordId, word) VALUES (@p0, @p1), (@p2, @p3)", 1, "日子", 2, "月亮");
        using (var words = new Word_tableController(db))
        {
            // Select yields just the word with a cangjie row, and its logProb and backOff come
            // from that row, not from word_table.
            var row = Assert.Single(words.Select());
            Assert.Equal(1, row.wordId);
            Assert.Equal("日子", row.word);
            Assert.Equal(-1.25, row.logProb);
            Assert.Equal(-0.75, row.backOff);
        }
    }

    [Fact]
    public void ProfileKeepsCustomAndTemporaryVocabularyApart()
    {
        string folder = NewFolder();
        // The schema goes into profile.db in the folder given to SetFolderPath, while the
        // controller's own connection string names a database without tables.
        MakeDb(Path.Combine(folder, "profile.db"));
        using (var profile = new ProfileController(NewDb(false)))
        {
            profile.SetFolderPath(folder);
            Assert.Equal(Path.Combine(folder, "profile.db"), profile.GetPorfileDBPath());
            Assert.True(profile.CreateProfileIndex());
            Assert.True(profile.Insert(new Profile { keystrokes = "ab", pattern = "p1", hits = 1, isCustom = Profile.ProfileType_Custom, ChasewKey = "c1", bpmfKey = "b1" }));
            Assert.True(profile.Insert(new Profile { keystrokes = "cd", pattern = "p2", hits = 5, isCustom = Profile.ProfileType_Custom, ChasewKey = "c2", bpmfKey = "b2" }));
            // Same keystrokes and pattern as the first row, but synthetic rather than custom, with
            // more hits.
            Assert.True(profile.Insert(new Profile { keystrokes = "ab", pattern = "p1", hits = 9, isCustom = Profile.ProfileType_Synthetic, ChasewKey = "c1", bpmfKey = "b1" }));

            // Three rows were inserted but Count gives 2, the two custom rows; the synthetic row
            // is listed only by SelectTemporaryVoc.
            Assert.Equal(2, profile.Count());
            // "cd" (5 hits) comes before "ab" (1 hit).
            Assert.Equal(new[] { "cd", "ab" }, profile.Select_OrderByTimestampAndHits().Select(r => r.keystrokes));
            var temporary = Assert.Single(profile.SelectTemporaryVoc());
            Assert.Equal(9, temporary.hits);
            // The count by keystrokes "ab" and ChasewKey "c1" is 2, counting the custom and the
            // synthetic row together.
            Assert.Equal(2, profile.GetCountByByBPMFNChasewNPattern(new Profile { keystrokes = "ab", ChasewKey = "c1" }));
            // Select by keystrokes and pattern gives a single row even though a custom and a
            // synthetic row both have "ab" and "p1".
            Assert.Equal("b1", Assert.Single(profile.Select(new Profile { keystrokes = "ab", pattern = "p1" })).bpmfKey);

            Assert.True(profile.Update(new Profile { keystrokes = "ef", pattern = "p3", ChasewKey = "c3", bpmfKey = "b3" }, new Profile { keystrokes = "cd", pattern = "p2" }));
            // Update replaced keystrokes, pattern and keys of the "cd"/"p2" row but kept its hits
            // of 5.
            Assert.Equal(5, Assert.Single(profile.Select(new Profile { keystrokes = "ef", pattern = "p3" })).hits);

            // Delete without the flag leaves the synthetic "ab" row in place; passing true removes
            // it.
            Assert.True(profile.Delete(new Profile { keystrokes = "ab", pattern = "p1" }));
            Assert.Single(profile.SelectTemporaryVoc());
            Assert.True(profile.Delete(new Profile { keystrokes = "ab", pattern = "p1" }, true));
            Assert.Empty(profile.SelectTemporaryVoc());
            Assert.True(profile.DeleteAll());
            Assert.Equal(0, profile.Count());
        }
    }

    [Fact]
    public void UddPhrasesAreCountedOrderedFoundUpdatedAndDeleted()
    {
        using (var udd = new UddTableController(NewDb()))
        {
            // isCreateTableFirst is true only while the table is missing.
            Assert.True(udd.isCreateTableFirst());
            Assert.True(udd.CreateNewUddTable());
            Assert.False(udd.isCreateTableFirst());
            Assert.True(udd.Insert(new UddTable { uddkey = "b", uddtext = "你好" }));
            long now = Go9.ConvertDateTimeToUnixTimestamp(DateTime.UtcNow);
            // The insert stamps the row with the current time as Unix seconds, checked to lie
            // within the last minute.
            Assert.InRange(udd.Select()[0].timestamp, now - 60, now);
            // Waiting over a second gives the later rows a larger timestamp, so
            // Select_OrderByTimestamp, newest first, lists "你好" last.
            Thread.Sleep(1100);
            Assert.True(udd.Insert(new UddTable { uddkey = "a", uddtext = "再見" }));
            Assert.True(udd.Insert(new UddTable { uddkey = "a", uddtext = "早安" }));

            Assert.Equal(3, udd.Count());
            Assert.Equal(2, udd.CountSameKey(new UddTable { uddkey = "a" }));
            Assert.Equal("你好", udd.Select_OrderByTimestamp().Last().uddtext);
            // Select_OrderByKeyAsc orders by key, giving both "a" rows before "b".
            Assert.Equal(new[] { "a", "a", "b" }, udd.Select_OrderByKeyAsc().Select(r => r.uddkey));
            Assert.Single(udd.Select(new UddTable { uddkey = "a", uddtext = "早安" }));

            // The row matching the old key and text is replaced, so searching for the old pair
            // then finds nothing.
            Assert.True(udd.Update(new UddTable { uddkey = "c", uddtext = "晚安" }, new UddTable { uddkey = "a", uddtext = "早安" }));
            Assert.Empty(udd.Select(new UddTable { uddkey = "a", uddtext = "早安" }));
            Assert.True(udd.Delete(new UddTable { uddkey = "c", uddtext = "晚安" }));
            Assert.Equal(2, udd.Count());
            Assert.True(udd.DeleteAll());
            Assert.False(udd.DeleteAll());
        }
    }

    [Fact]
    public void ChineseTypingHistoryIsListedNewestFirstAndDeleted()
    {
        string db = NewDb();
        // Two rows share timestamp 200 and one has 100, so the order depends on both timestamp and
        // freq.
        Exec(db, "INSERT INTO ChineseSeq (keystroke, text, ime, timestamp, freq) VALUES ('a', '舊', 'cj', 100, 9), ('b', '新', 'cj', 200, 1), ('c', '常', 'cj', 200, 5)");
        using (var seq = new ChineseSeqController(db))
        {
            // Newest first, then higher freq first: 常 (200, 5), 新 (200, 1), 舊 (100, 9); freq 9
            // does not lift the older row.
            Assert.Equal(new[] { "常", "新", "舊" }, seq.Select_OrderByTimestampAndFreq().Select(r => r.text));
            Assert.Equal(200, seq.Select().Max(r => r.timestamp));
            // Rows are deleted by text; a second delete of the same text returns false.
            Assert.True(seq.Delete(new ChineseSeq { text = "新" }));
            Assert.False(seq.Delete(new ChineseSeq { text = "新" }));
            Assert.Equal(2, seq.Select().Count);
        }
    }

    [Fact]
    public void AcronymHistoryTrimsWordsIsUpdatedAndDeleted()
    {
        string db = NewDb();
        // The first word is stored with a quote, parentheses and a trailing comma around NASA.
        Exec(db, "INSERT INTO Acronym (seq, word, key, timestamp, freq) VALUES ('n', '\"(NASA),', 'NASA', 100, 1), ('u', 'UN', 'UN', 200, 1)");
        using (var acronym = new AcronymController(db))
        {
            // UN (timestamp 200) comes before NASA (100), and the stored punctuation around NASA
            // is gone from the word read back.
            Assert.Equal(new[] { "UN", "NASA" }, acronym.Select_OrderByTimestampAndFreq().Select(r => r.word));
            // The new word "EU." is stored as "EU", and the key is set from it too, so both read
            // back as "EU".
            Assert.True(acronym.Update(new Acronym { word = "EU.", seq = "e" }, new Acronym { word = "UN" }));
            var updated = acronym.Select().Single(r => r.seq == "e");
            Assert.Equal("EU", updated.word);
            Assert.Equal("EU", updated.key);
            Assert.True(acronym.Delete(new Acronym { word = "EU" }));
            Assert.Single(acronym.Select());
        }
    }

    [Fact]
    public void SubSequenceHistoryIsListedUpdatedAndDeleted()
    {
        string db = NewDb();
        Exec(db, "INSERT INTO SubSeq (seq, word, key, timestamp, freq) VALUES ('he', 'hello', 'hello', 100, 1), ('wo', 'world', 'world', 100, 3)");
        using (var sub = new SubSeqController(db))
        {
            // Both rows have timestamp 100, so freq decides: world (3) before hello (1).
            Assert.Equal(new[] { "world", "hello" }, sub.Select_OrderByTimestampAndFreq().Select(r => r.word));
            // Update replaces both word and seq of the row whose word is "hello".
            Assert.True(sub.Update(new SubSeq { word = "help", seq = "hp" }, new SubSeq { word = "hello" }));
            Assert.Contains(sub.Select(), r => r.word == "help" && r.seq == "hp");
            Assert.True(sub.Delete(new SubSeq { word = "help" }));
            Assert.False(sub.Delete(new SubSeq { word = "help" }));
            Assert.Single(sub.Select());
        }
    }

    [Fact]
    public void MissingTablesGiveEmptyListsAndFalse()
    {
        // The file exists but holds no tables; each controller then gives empty lists, 0 or false
        // instead of throwing.
        string db = NewDb(false);
        using (var udd = new UddTableController(db))
        using (var profile = new ProfileController(db))
        using (var words = new Word_tableController(db))
        using (var custom = new CustomIMController(db))
        using (var im = new IMTableController(db))
        {
            Assert.Empty(udd.Select());
            Assert.Equal(0, udd.Count());
            Assert.False(udd.Insert(new UddTable { uddkey = "a", uddtext = "b" }));
            Assert.Empty(profile.Select());
            Assert.False(profile.Delete(new Profile()));
            Assert.Empty(words.Select());
            Assert.Empty(custom.Select());
            Assert.False(im.TryToChangeTable("cj"));
            Assert.False(im.Insert(new IMTableBase("a", "b", 0)));
            // With no tablelist, no IM table is made.
            Assert.False(im.CreateNewIMTable("cj"));
        }
    }

    [Fact]
    public void DefaultConstructorsOpenTheInstallFoldersDatabase()
    {
        // The parameterless constructor opens Modules/OVIMTobacco/imtables.db under the install
        // folder, so the test makes that file with the schema, whose tablelist table it then
        // finds.
        string folder = Path.Combine(Go9.GetGoing9InstallDir(), "Modules", "OVIMTobacco");
        Directory.CreateDirectory(folder);
        MakeDb(Path.Combine(folder, "imtables.db"));
        using (var im = new IMTableController())
            Assert.True(im.CheckIMTableExist("tablelist"));
    }

    [Fact]
    public void ListInsertStopsAtTheFirstFailure()
    {
        string db = NewDb();
        using (var im = new IMTableController(db))
        {
            im.CreateNewIMTable("cj");
            // The trigger aborts any insert whose key is 'bad', so the second row of the list
            // fails.
            Exec(db, "CREATE TRIGGER refuse BEFORE INSERT ON cj WHEN NEW.key = 'bad' BEGIN SELECT RAISE(ABORT, 'refused'); END");
            im.TryToChangeTable("cj");
            // The list insert returns false at the failing row: "a" stays written and "c" is not
            // added.
            Assert.False(im.Insert(new List<IMTableBase> { new IMTableBase("a", "日", 0), new IMTableBase("bad", "月", 1), new IMTableBase("c", "金", 2) }));
            Assert.Equal(new[] { "a" }, im.Select().Select(r => r.key));
        }
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void SharedTransactionCommitsOrRollsBackBothControllers(bool commit)
    {
        string db = NewDb();
        // The udd table is made and committed before the transaction starts, so a rollback only
        // undoes the inserts.
        using (var udd = new UddTableController(db))
            udd.CreateNewUddTable();
        using (var profile = new ProfileController(db))
        {
            var transaction = profile.BeginTransaction();
            // This controller uses the profile controller's open connection and transaction
            // instead of opening its own.
            var udd = new UddTableController(profile.GetConnection(), transaction);
            Assert.True(profile.Insert(new Profile { keystrokes = "ab", pattern = "p", isCustom = 1 }));
            Assert.True(udd.Insert(new UddTable { uddkey = "ab", uddtext = "你好" }));
            if (commit)
                transaction.Commit();
            else
                transaction.Rollback();
        }
        using (var profile = new ProfileController(db))
        using (var udd = new UddTableController(db))
        {
            // New controllers read what was committed: one row in each table after Commit, none
            // after Rollback.
            Assert.Equal(commit ? 1 : 0, profile.Count());
            Assert.Equal(commit ? 1 : 0, udd.Count());
        }
    }
}
