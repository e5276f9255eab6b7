/*
 * Manages input-method tables made of key, value and ord rows, plus the registry table tablelist
 * that lists them, all through one SQLLiteAdapter. CreateNewIMTable and DropNewIMTable keep the
 * registry and the real tables in step by changing the registry first and the schema second.
 * TryToChangeTable, Insert and Select then work with the adapter's current table, guarded by its
 * isTableNotExist flag. Prefix helpers build extra column names, which CheckIMTableColumnsExist
 * and AddColumn pass to the adapter. One Command object serves every statement, so each
 * parameterized one clears old parameters first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using System.Data.SQLite;
using FenviVex.Database.Connection;
using FenviVex.Database.Model;

namespace FenviVex.Database.Controller
{
    public class IMTableController : ControllerBase<IMTableBase>, IDisposable
    {
        /// <summary>
        /// Prefixes for extra column names: MakePropertyColData("size") gives "_property_size" and
        /// MakeKeyColData("size") gives "_key_size".
        /// </summary>
        public const string COLUMN_PROPERTY = "_property_";
        public const string COLUMN_KEY = "_key_";

        protected SQLLiteAdapter<IMTableBase> m_DBAdapter;

        public IMTableController()
        {
            initialize(IMTableConnectString);
        }

        public IMTableController(string connectionString)
        {
            initialize(connectionString);
        }

        /// <summary>
        /// Shares a caller's connection and transaction so that table creation and inserts can
        /// commit together. A connection of another type makes the cast throw.
        /// </summary>
        public IMTableController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<IMTableBase>((SQLiteConnection)dbConnection, dbTrans, "IMTableBase");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<IMTableBase>(connectionString, "IMTableBase");
        }

        /// <summary>
        /// Wraps a table or index name in double quotes and doubles any quote inside it, because
        /// these names are spliced into SQL text; null becomes "".
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "\"" + (name ?? string.Empty).Replace("\"", "\"\"") + "\"";
        }

        public bool CheckIMTableExist(string tableName)
        {
            return m_DBAdapter.CheckTableExist(tableName);
        }

        /// <summary>
        /// Passes the table and column arguments to the adapter unchanged; the prefix helpers below
        /// can build the column names.
        /// </summary>
        public bool CheckIMTableColumnsExist(string tableName, string columns)
        {
            return m_DBAdapter.CheckColumnsExist(tableName, columns);
        }

        public bool AddColumn(string tableName, string columns, string dataType)
        {
            return m_DBAdapter.AddColumn(tableName, columns, dataType);
        }

        /// <summary>
        /// Registers the name in tablelist, creates the table with untyped columns, then indexes
        /// key, (key, ord) and value. Any exception returns false. Because the registry row is
        /// written first, a later failure leaves that row in tablelist unless a surrounding
        /// transaction is rolled back.
        /// </summary>
        public bool CreateNewIMTable(string tableName)
        {
            try
            {
                m_DBAdapter.Command.CommandText = "insert into tablelist values (@tablename)";
                m_DBAdapter.Command.Parameters.Clear();                        //Clear the prior parameters
                m_DBAdapter.Command.Parameters.AddWithValue("@tablename", tableName);
                // Zero rows means nothing was registered, and the method stops before creating any
                // table.
                if (m_DBAdapter.Command.ExecuteNonQuery() == 0)
                {
                    return false;
                }

                m_DBAdapter.Command.CommandText = "create table " + QuoteIdentifier(tableName) + " (key, value, ord);";
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.SetTableStatusExistOrNot(tableName);

                // CREATE TABLE reports no changed rows, so the schema is read to confirm the table
                // exists.
                if (!m_DBAdapter.CheckTableExist(tableName))
                {
                    return false;
                }

                // Index names derive from the table name: "cj" gives "cj_index_key",
                // "cj_index_key_ord" and "cj_index_value".
                m_DBAdapter.Command.CommandText = "create index " + QuoteIdentifier(tableName + "_index_key") + " on " + QuoteIdentifier(tableName) + " (key);";
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.Command.CommandText = "create index " + QuoteIdentifier(tableName + "_index_key_ord") + " on " + QuoteIdentifier(tableName) + " (key, ord);";
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.Command.CommandText = "create index " + QuoteIdentifier(tableName + "_index_value") + " on " + QuoteIdentifier(tableName) + " (value);";
                m_DBAdapter.Command.ExecuteNonQuery();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The reverse of CreateNewIMTable: the tablelist row is removed first, and when no row
        /// matched, the method returns false without touching the table. Success means the table no
        /// longer exists afterwards. A failed drop returns false after the registry row is already
        /// deleted.
        /// </summary>
        public bool DropNewIMTable(string tableName)
        {
            try
            {
                m_DBAdapter.Command.CommandText = "delete from tablelist where name = @tableName";
                m_DBAdapter.Command.Parameters.Clear();                        //Clear the prior parameters
                m_DBAdapter.Command.Parameters.AddWithValue("@tableName", tableName);
                if (m_DBAdapter.Command.ExecuteNonQuery() == 0)
                {
                    return false;
                }

                m_DBAdapter.Command.CommandText = "drop table " + QuoteIdentifier(tableName);
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.SetTableStatusExistOrNot(tableName);

                if (m_DBAdapter.CheckTableExist(tableName))
                {
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the opposite of isTableNotExist as it stands once SetTableStatusExistOrNot has
        /// run for tableName.
        /// </summary>
        public bool TryToChangeTable(string tableName)
        {
            m_DBAdapter.SetTableStatusExistOrNot(tableName);
            if (m_DBAdapter.isTableNotExist)
            {
                return false;
            }
            return true;
        }

        public string MakePropertyColData(string key)
        {
            return COLUMN_PROPERTY + key;
        }

        public string MakeKeyColData(string key)
        {
            return COLUMN_KEY + key;
        }

        //此函數在外面呼叫需先new controller
        public override List<IMTableBase> Select()
        {
            // Left empty when no current table exists or the query throws; the error is logged,
            // not rethrown.
            var custom2WordResultList = new List<IMTableBase>();

            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return custom2WordResultList;
            }

            //SQL select statement
            m_DBAdapter.Command.CommandText = "Select * from " + QuoteIdentifier(m_DBAdapter.CurrentTableName);

            try
            {
                //Executing Command and reading out the SQL query result
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                custom2WordResultList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader(); //每次都要記關掉，一個connection只能有一個reader
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("IMTableController Select", ex);
                m_DBAdapter.CloseReader();
            }
            return custom2WordResultList;
        }

        /// <summary>
        /// Writes one row into the adapter's CurrentTableName, with ord bound as the model's long.
        /// Returns true only when a row was written; SQL errors are logged instead of thrown.
        /// </summary>
        public override bool Insert(IMTableBase model)
        {
            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return false;
            }

            //SQL insert statement
            m_DBAdapter.Command.CommandText = "INSERT INTO " + QuoteIdentifier(m_DBAdapter.CurrentTableName) + "(key, value, ord) VALUES (@key, @value, @ord)";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@key", model.key);
            m_DBAdapter.Command.Parameters.AddWithValue("@value", model.value);
            m_DBAdapter.Command.Parameters.AddWithValue("@ord", model.ord);

            try
            {
                //Executing Command
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("IMTableController Insert", ex);
            }

            return false;
        }

        /// <summary>
        /// Stops at the first failed row and returns false, leaving earlier rows written unless a
        /// shared transaction is rolled back. An empty list returns true.
        /// </summary>
        public override bool Insert(List<IMTableBase> model)
        {
            foreach (var item in model)
            {
                if (Insert(item) == false)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The returned transaction lives on the adapter's connection, so it can be passed to
        /// another controller's (DbConnection, DbTransaction) constructor.
        /// </summary>
        public override DbTransaction BeginTransaction()
        {
            return m_DBAdapter.Connection.BeginTransaction();
        }

        public override DbConnection GetConnection()
        {
            return m_DBAdapter.Connection;
        }

        #region IDisposable Members

        /// <summary>
        /// Afterwards the adapter field is null, and every member that uses it throws
        /// NullReferenceException.
        /// </summary>
        public void Dispose()
        {
            if (m_DBAdapter != null)
            {
                m_DBAdapter.Dispose();//reason:It is used to release the connection after the its use is complete.
            }
            m_DBAdapter = null;
        }

        #endregion
    }
}
