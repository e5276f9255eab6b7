/*
 * Manages per-scheme character-to-word tables in an SQLite database through one SQLLiteAdapter. It
 * can create or drop such a table with its index, choose which one is current, insert rows, and
 * read a whole table back. A caller first picks the target with setFullTableName or
 * setTableHeadName. Insert and Select then build their SQL against the adapter's CurrentTableName,
 * and they refuse to run while the adapter's isTableNotExist flag is set. Every statement reuses
 * the adapter's single Command object, and Dispose leaves the controller unusable.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using FenviVex.Database.Connection;
using FenviVex.Database.Model;

namespace FenviVex.Database.Controller
{
    public class Char2WordTableController : ControllerBase<char2wordBase>, IDisposable
    {
        /// <summary>
        /// Suffix added to a head name: setTableHeadName and MakeTableName both turn "cangjie" into
        /// "cangjie_char2word_table".
        /// </summary>
        private string TABLE_NAME = "_char2word_table";

        /// <summary>
        /// Shared by every member; every statement runs through its command, reader and connection.
        /// </summary>
        private SQLLiteAdapter<char2wordBase> m_DBAdapter;

        public Char2WordTableController()
        {
            initialize(TSIConnectString);
        }

        public Char2WordTableController(string connectionString)
        {
            initialize(connectionString);
        }

        /// <summary>
        /// Joins an existing connection and transaction, so statements commit or roll back together
        /// with other controllers built on the same pair. The connection must be an
        /// SQLiteConnection or the cast throws.
        /// </summary>
        public Char2WordTableController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<char2wordBase>((SQLiteConnection)dbConnection, dbTrans, "");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<char2wordBase>(connectionString, ""); //沒有傳字串，表示未選取。
        }

        /// <summary>
        /// Table and index names are spliced into SQL text, so this wraps the name in double quotes
        /// and doubles any quote inside it. For example, my"tab becomes "my""tab", and null becomes
        /// "".
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "\"" + (name ?? string.Empty).Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// The exact name is checked first. When the table is missing, only the flag is set:
        /// CurrentTableName keeps its earlier value, but Insert and Select stop working until a
        /// valid table is chosen.
        /// </summary>
        public bool setFullTableName(string fullName)
            {
                if (!CheckIMTableExist(fullName))
                {
                    m_DBAdapter.isTableNotExist = true;
                    return false;
                }

                m_DBAdapter.CurrentTableName = fullName;
                m_DBAdapter.isTableNotExist = false;
                return true;
            }

            /// <summary>
            /// Same as setFullTableName, but TABLE_NAME is appended to headName before the check,
            /// so "cangjie" looks for "cangjie_char2word_table".
            /// </summary>
            public bool setTableHeadName(string headName)
            {
                if (!CheckIMTableExist(headName + TABLE_NAME))
                {
                    m_DBAdapter.isTableNotExist = true;
                    return false;
                }

                m_DBAdapter.CurrentTableName = headName + TABLE_NAME;
                m_DBAdapter.isTableNotExist = false;
                return true;
            }

            /// <summary>
            /// Creates the table with typed columns, then adds an index on (characters, logProb)
            /// named after the table plus "_char2word_table". Any exception returns false, for
            /// example when the name is already taken. If only the index step fails, the new table
            /// stays.
            /// </summary>
            public bool CreateNewCharToWordTable(string tableName)
            {
                try
                {
                    m_DBAdapter.Command.CommandText = "create table " + QuoteIdentifier(tableName) + " (characters TEXT, wordId INTEGER, logProb REAL, backOff REAL);";
                    m_DBAdapter.Command.ExecuteNonQuery();
                    m_DBAdapter.SetTableStatusExistOrNot(tableName);

                // CREATE TABLE reports no changed rows, so success is judged by whether the table
                // can now be found.
                if (!m_DBAdapter.CheckTableExist(tableName))
                {
                    return false;
                }

                m_DBAdapter.Command.CommandText = "create index " + QuoteIdentifier(tableName + "_char2word_table") + " on " + QuoteIdentifier(tableName) + " (characters, logProb);";
                m_DBAdapter.Command.ExecuteNonQuery();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Success means the table is gone afterwards. A plain DROP TABLE on a missing table raises
        /// an SQLite error, which is caught here and returned as false.
        /// </summary>
        public bool DropNewCharToWordTable(string tableName)
        {
            try
            {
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
        /// Needs a chosen table. Returns true only when a row was written; SQL errors are logged
        /// instead of thrown.
        /// </summary>
        public override bool Insert(char2wordBase model)
        {
            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return false;
            }

            //SQL insert statement
            m_DBAdapter.Command.CommandText = "INSERT INTO " + QuoteIdentifier(m_DBAdapter.CurrentTableName) + "(characters, wordId, logProb, backOff) VALUES (@characters, @wordId, @logProb, @backOff)";
            // The Command object is reused, so parameters left over from an earlier call must be
            // removed before new ones are added.
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@characters", model.characters);
            m_DBAdapter.Command.Parameters.AddWithValue("@wordId", model.wordId);
            m_DBAdapter.Command.Parameters.AddWithValue("@logProb", model.logProb);
            m_DBAdapter.Command.Parameters.AddWithValue("@backOff", model.backOff);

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
        /// Inserts in list order and stops at the first failure, returning false with the earlier
        /// rows already written unless a surrounding transaction is rolled back. An empty list
        /// returns true; a null list throws.
        /// </summary>
        public override bool Insert(List<char2wordBase> model)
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

        //此函數在外面呼叫需先new controller
        public override List<char2wordBase> Select()
        {
            // Returned as is when no table is chosen or the query throws, so an empty result does
            // not by itself show whether the table is empty.
            var custom2WordResultList = new List<char2wordBase>();

            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return custom2WordResultList;
            }

            //SQL select statement
            m_DBAdapter.Command.CommandText = "SELECT * FROM " + QuoteIdentifier(m_DBAdapter.CurrentTableName);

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
                // Closing the reader here as well keeps the connection usable for the next command
                // after a failure.
                m_DBAdapter.CloseReader();
            }
            return custom2WordResultList;
        }

        /// <summary>
        /// Delegates to the adapter's schema check; both table-choosing methods depend on it.
        /// </summary>
        public bool CheckIMTableExist(string tableName)
        {
            return m_DBAdapter.CheckTableExist(tableName);
        }

        /// <summary>
        /// Builds the same name setTableHeadName looks for, without checking that the table exists.
        /// </summary>
        public string MakeTableName(string tableName)
        {
            return tableName + TABLE_NAME;
        }

        /// <summary>
        /// The transaction is opened on the adapter's connection, so it can be handed to the
        /// (DbConnection, DbTransaction) constructor of another controller.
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
        /// A second call finds the field already null and does nothing. After disposal, any member
        /// that touches the adapter throws NullReferenceException.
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
