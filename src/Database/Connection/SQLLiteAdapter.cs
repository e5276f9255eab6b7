/*
 * Specializes the generic adapter for SQLite. A constructor either opens a new connection from a
 * connection string or reuses an existing one, creates the single Command that every caller
 * shares, and records whether the named table exists. Controllers read isTableNotExist before each
 * query, so that flag is a snapshot taken at construction and refreshed only by
 * SetTableStatusExistOrNot. The remaining helpers inspect the schema and add columns.
 */
using FenviVex.Database.Model;
using System.Data.SQLite;


namespace FenviVex.Database.Connection
{
    /// <summary>
    /// Transaction adapter for SQLite. Assists with saving/updating/deleting.
    /// </summary>
    /// <typeparam name="T">The type of objects which we're dealing with in the transaction model.</typeparam>
    public class SQLLiteAdapter<T> : AdapterBase<T, SQLiteConnection, SQLiteCommand, SQLiteDataReader> 
        where T : ModelBase, new()
    {
        public string CurrentTableName { get { return m_currentTableName; } set { m_currentTableName = value; } }

        private string m_currentTableName = "";
        private bool m_isTableNotExist = false;
        /// <summary>
        /// True when the table named at construction was missing; callers then skip their SQL and
        /// return an empty list or false.
        /// </summary>
        public bool isTableNotExist { get { return m_isTableNotExist; } set { m_isTableNotExist = value; } }

        private System.Data.Common.DbTransaction m_trans = null;        
        public System.Data.Common.DbTransaction Transaction
        {            
            get { return m_trans; }
            // A null value leaves the command's current transaction in place and only clears the
            // stored reference; a non-null value must be a SQLiteTransaction, or the cast throws.
            set
            {
                if (value != null)
                    Command.Transaction =  (SQLiteTransaction)value;
                m_trans = value; 
            }
        }

        /// <summary>
        /// Creates a new connection.
        /// </summary>
        /// <param name="connectionString">This is the connection string that has the database path and options.</param>
        public SQLLiteAdapter(string connectionString, string tableName)
        {
            Connection = new SQLiteConnection(connectionString);
            // The connection is opened here so the schema query in SetTableStatusExistOrNot can
            // run.
            Connection.Open(); 
            Command = Connection.CreateCommand();
            SetTableStatusExistOrNot(tableName);
        }

        /// <summary>
        /// Uses an existing connection.
        /// </summary>
        /// <param name="connection">This is the connection</param>
        public SQLLiteAdapter(SQLiteConnection connection, System.Data.Common.DbTransaction dbTrans, string tableName)
        {
            // The passed connection is not opened here, and because the base Dispose closes and
            // disposes Connection, disposing this adapter also closes the caller's connection.
            Connection = connection;
            Command = Connection.CreateCommand();
            if (dbTrans != null)
                Command.Transaction = (SQLiteTransaction)dbTrans;
            SetTableStatusExistOrNot(tableName);
        }

        private static string EscapeFilterValue(string value)
        {
            return (value ?? "").Replace("'", "''");
        }

        private static string QuoteIdentifier(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        public bool CheckTableExist(string tableName)
        {
            // An empty name returns false without querying; otherwise the schema's Tables list is
            // filtered with a DataTable expression in which a quote is doubled, so a name a'b
            // becomes 'a''b'.
            if (tableName == "" || Connection.GetSchema("Tables").Select("Table_Name = '" + EscapeFilterValue(tableName) + "'").Length == 0)
                return false;
            return true;
        }

        public bool CheckColumnsExist(string tableName, string columns )
        {
            try
            {
                if (!CheckTableExist(tableName))
                    return false;
                // The three restrictions are catalog, schema and table, so only columns of
                // tableName come back; names compare case-insensitively, so Freq matches freq.
                var columnsTable = Connection.GetSchema("Columns", new string[] { null, null, tableName });
                foreach (System.Data.DataRow row in columnsTable.Rows)
                {
                    if (row["column_name"].ToString().ToLower() == columns.ToLower())
                        return true;
                }
            }
            catch(System.Exception)
            {
            }
            return false;
        }

        public bool AddColumn(string tableName, string columns, string dataType)
        {
            try
            {
                if (!CheckTableExist(tableName))
                    return false;
                
                Command.CommandText = "ALTER TABLE "+ QuoteIdentifier(tableName) +" ADD " + QuoteIdentifier(columns) + " " + dataType;
                // Any exception, such as a duplicate column, makes this return false rather than
                // throw. ALTER TABLE reports no changed rows, so the schema tells whether it worked.
                Command.ExecuteNonQuery();
                return CheckColumnsExist(tableName, columns);
            }
            catch (System.Exception)
            {
            }
            return false;
        }

        public void SetTableStatusExistOrNot(string tableName)
        {
            if (!CheckTableExist(tableName))
            {
                m_isTableNotExist = true;
                m_currentTableName = "";
            }
            else
            {
                m_isTableNotExist = false;
                m_currentTableName = tableName;
            }
        }

    }

}
