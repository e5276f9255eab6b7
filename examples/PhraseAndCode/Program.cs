// Example of the libraries in use. Given a per-user data folder, it makes the phrase database
// there, adds two phrases and prints them newest first; then it makes an IM database there and
// prints the Zhuyin code of 重 computed by CharToMapCode with the stand-in engine of stubs/.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Threading;
using FenviVex;
using FenviVex.Database.Controller;
using FenviVex.Database.Model;

class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("usage: mono PhraseAndCode.exe <data folder>");
            return 1;
        }
        Directory.CreateDirectory(args[0]);

        using (var udd = new UddTableController("Data Source=" + Path.Combine(args[0], "phrase.db")))
        {
            udd.CreateNewUddTable();
            udd.Insert(new UddTable { uddkey = "ni", uddtext = "你好" });
            Thread.Sleep(1100);
            udd.Insert(new UddTable { uddkey = "zj", uddtext = "再見" });
            foreach (UddTable phrase in udd.Select_OrderByTimestamp())
                Console.WriteLine("phrase {0} = {1} at {2}", phrase.uddkey, phrase.uddtext, phrase.timestamp);
        }

        string imDb = Path.Combine(args[0], "imtables.db");
        using (var conn = new SQLiteConnection("Data Source=" + imDb))
        {
            conn.Open();
            var cmd = conn.CreateCommand();
            cmd.CommandText = File.ReadAllText(Path.Combine(Go9.GetGoing9InstallDir(), "Database", "schema.sql"));
            cmd.ExecuteNonQuery();
        }
        using (var im = new IMTableController("Data Source=" + imDb))
        {
            im.CreateNewIMTable("bpmf_punctuation");
            im.Insert(new List<IMTableBase> { new IMTableBase("5j/4", "重", 0), new IMTableBase("tj/6", "重", 1) });
        }
        using (var mapCode = new CharToMapCode())
            Console.WriteLine("Zhuyin of 重 = {0}", mapCode.GetMapCode("重", CharMapCodeType.Zhuyin, imDb));
        return 0;
    }
}
