using System;
using System.IO;
using FenviVex;
using FenviVex.Database.Controller;
using FenviVex.Database.Model;
using Xunit;

public class DatabaseTests
{
    static string NewDbPath()
    {
        string folder = Path.Combine(Path.GetTempPath(), "fenvivex-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return Path.Combine(folder, "test.db");
    }

    [Fact]
    public void UddPhraseReadsBackWithKeyTextAndTimestamp()
    {
        using (var udd = new UddTableController("Data Source=" + NewDbPath()))
        {
            Assert.True(udd.CreateNewUddTable());
            Assert.True(udd.Insert(new UddTable { uddkey = "ab", uddtext = "你好" }));
            var rows = udd.Select();
            Assert.Single(rows);
            Assert.Equal("ab", rows[0].uddkey);
            Assert.Equal("你好", rows[0].uddtext);
            long now = Go9.ConvertDateTimeToUnixTimestamp(DateTime.UtcNow);
            Assert.InRange(rows[0].timestamp, now - 60, now);
        }
    }
}
