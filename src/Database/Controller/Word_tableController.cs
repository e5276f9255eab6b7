/*
 * Reads words together with their scores by joining word_table to cangjie_char2word_table on the
 * word id, through one SQLLiteAdapter opened on word_table. Select returns an empty list when the
 * adapter flags its table as missing or when the query throws; in the second case the error is
 * logged. The remaining members expose the adapter's schema check, connection and transactions,
 * and Dispose releases the adapter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using System.Data.SQLite;
using FenviVex.Database.Model;
using FenviVex.Database.Connection;

namespace FenviVex.Database.Controller
{
    public class Word_tableController : ControllerBase<Word_table>, IDisposable
    {
        protected SQLLiteAdapter<Word_table> m_DBAdapter;

        public Word_tableController()
        {
            initialize(TSIConnectString);
        }

        public Word_tableController(string connectionString)
        {
            initialize(connectionString);
        }

        /// <summary>
        /// Joins an existing connection and transaction; the connection must be an SQLiteConnection
        /// or the cast throws.
        /// </summary>
        public Word_tableController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<Word_table>((SQLiteConnection)dbConnection, dbTrans, "word_table");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<Word_table>(connectionString, "word_table");
        }

        public override List<Word_table> Select()
        {
            var Word_tableResultList = new List<Word_table>();
            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return Word_tableResultList;
            }

            //SQL select statement
            m_DBAdapter.Command.CommandText = "select word_table.wordid ,word_table.word, cangjie_char2word_table.logprob, cangjie_char2word_table.backoff from word_table join cangjie_char2word_table on word_table.wordId=cangjie_char2word_table.wordid";

            try
            {
                //Executing Command and reading out the SQL query result
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                Word_tableResultList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader(); //每次都要記關掉，一個connection只能有一個reader
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("Word_tableController Select", ex);
                m_DBAdapter.CloseReader();
            }
            return Word_tableResultList;
        }

        public bool CheckIMTableExist(string tableName)
        {
            return m_DBAdapter.CheckTableExist(tableName);
        }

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
        /// Sets the adapter to null afterwards, so any later call throws NullReferenceException.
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
