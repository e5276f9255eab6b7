/*
 * Reads and deletes rows of the ChineseSeq table through one SQLLiteAdapter, opened on
 * SearchTypingDataZHConnectString by default or on a caller's connection and transaction. Only
 * Select, Delete, BeginTransaction and GetConnection are overridden, so Insert, Update and
 * DeleteAll fall through to ControllerBase and throw.
 */
using System;
using System.Collections.Generic;
using FenviVex.Database.Connection;
using System.Data.SQLite;
using FenviVex.Database.Model;
using System.Data.Common;

namespace FenviVex.Database.Controller
{
    public class ChineseSeqController : ControllerBase<ChineseSeq>, IDisposable
    {
        
        private SQLLiteAdapter<ChineseSeq> m_DBAdapter;

        public ChineseSeqController()
        {
            initialize(SearchTypingDataZHConnectString);
        }
        public ChineseSeqController(string connectionString)
        {
            initialize(connectionString);
        }

        public ChineseSeqController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            // The table name is fixed, and the cast throws if dbConnection is not a
            // SQLiteConnection.
            m_DBAdapter = new SQLLiteAdapter<ChineseSeq>((SQLiteConnection)dbConnection, dbTrans, "ChineseSeq");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<ChineseSeq>(connectionString, "ChineseSeq");
        }

        /// <summary>
        /// orderby is appended to the SQL as written, and null or empty gives an unordered query.
        /// While the table is missing, or after a logged error, the result is an empty list.
        /// </summary>
        private List<ChineseSeq> Select(string orderby)
        {
            List<ChineseSeq> tempList = new List<ChineseSeq>();
            if (m_DBAdapter.isTableNotExist)
                return tempList;
            if (!string.IsNullOrEmpty(orderby))
                m_DBAdapter.Command.CommandText = "SELECT * FROM ChineseSeq ORDER BY " + orderby;
            else
                m_DBAdapter.Command.CommandText = "SELECT * FROM ChineseSeq";
            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                tempList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);                
                m_DBAdapter.CloseReader();
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChineseSeqController Select", ex);
                m_DBAdapter.CloseReader();
            }
            return tempList;
        }

        public List<ChineseSeq> Select_OrderByTimestampAndFreq()
        {
            // Newest timestamp first, and among equal timestamps the higher freq first.
            return Select("timestamp DESC, freq DESC");
        }

        public override List<ChineseSeq> Select()
        {
            return Select("");
        }

        public override bool Delete(ChineseSeq model)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;
            // Deletes every row with this text, not just one; true means at least one row was
            // removed.
            m_DBAdapter.Command.CommandText = "Delete From ChineseSeq Where text = @text";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@text", model.text);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChineseSeqController Delete", ex);
            }
            return false;
        }

        public override DbTransaction BeginTransaction()
        {
            return m_DBAdapter.Connection.BeginTransaction();
        }

        public override DbConnection GetConnection()
        {
            return m_DBAdapter.Connection;
        }

        public void Dispose()
        {
            // Also closes the adapter's connection, including one passed to the shared-connection
            // constructor.
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            m_DBAdapter = null;
        }

        
    }
}
