/*
 * Reads, rewrites and deletes rows of the SubSeq table, whose columns the SubSeq model carries.
 * Both public reads go through one private Select and differ only in the ORDER BY text they pass.
 * Every operation returns early while the adapter's isTableNotExist flag is set. Errors during
 * execution are logged and turned into an empty list or false. All statements share the adapter's
 * one command, reader and connection.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using FenviVex.Database.Connection;
using FenviVex.Database.Model;

namespace FenviVex.Database.Controller
{
    public class SubSeqController : ControllerBase<SubSeq>, IDisposable
    {
        protected SQLLiteAdapter<SubSeq> m_DBAdapter;

         public SubSeqController()
        {
            initialize(SearchTypingDataENGConnectString);
        }

        public SubSeqController(string connectionString)
        {
            initialize(connectionString);
        }

        /// <summary>
        /// Joins an existing connection and transaction; any connection that is not an
        /// SQLiteConnection makes the cast throw.
        /// </summary>
        public SubSeqController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<SubSeq>((SQLiteConnection)dbConnection, dbTrans, "SubSeq");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<SubSeq>(connectionString, "SubSeq");
        }

        /// <summary>
        /// The orderby text is appended to the SQL verbatim; null or empty leaves the row order to
        /// SQLite. Only the seq and word columns are requested.
        /// </summary>
        private List<SubSeq> Select(string orderby)
        {
            var subSeqList = new List<SubSeq>();

            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return subSeqList;
            } 

            //SQL select statement
            if (!string.IsNullOrEmpty(orderby))
            {
                m_DBAdapter.Command.CommandText = "SELECT seq, word FROM SubSeq ORDER BY " + orderby;
            }
            else
            {
                m_DBAdapter.Command.CommandText = "SELECT seq, word FROM SubSeq";
            }

            try
            {
                //Executing Command and reading out the SQL query result
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                // If execution throws before this assignment, the result stays the empty list
                // created above.
                subSeqList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader(); //每次都要記關掉，一個connection只能有一個reader
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("SubSeqController Select", ex);
                m_DBAdapter.CloseReader();
            }
            return subSeqList;
        }

        /// <summary>
        /// Newest timestamp first; rows sharing a timestamp come in order of higher freq first.
        /// </summary>
        public List<SubSeq> Select_OrderByTimestampAndFreq()
        {
            return Select("timestamp DESC, freq DESC");
        }

        //此函數在外面呼叫需先new controller
        public override List<SubSeq> Select()
        {
            return Select("");
        }

        /// <summary>
        /// Matches rows by the old word and sets word, key and seq, with both word and key
        /// receiving the new word. Every row with that old word changes, and true means at least
        /// one did.
        /// </summary>
        public override bool Update(SubSeq newModel, SubSeq oldModel)
        {
            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return false;
            }

            m_DBAdapter.Command.CommandText = "UPDATE SubSeq Set word= @newword, key= @newword, seq=@seq WHERE word= @oldword";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newword", newModel.word);
            m_DBAdapter.Command.Parameters.AddWithValue("@seq", newModel.seq);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldword", oldModel.word);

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
                FileLogController.WriteToErrLog("SubSeqController UPDATE", ex);
            }
            return false;
        }

        /// <summary>
        /// Deletes every row whose word equals model.word; the model's other fields are ignored.
        /// Returns false when nothing matched or an error was logged.
        /// </summary>
        public override bool Delete(SubSeq model)
        {
            //checking table given, and see if it exist
            if (m_DBAdapter.isTableNotExist)
            {
                return false;
            }

            //SQL delete statement
            m_DBAdapter.Command.CommandText = "Delete From SubSeq Where word = @word";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@word", model.word);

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
                FileLogController.WriteToErrLog("SubSeqController Delete", ex);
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

        #region IDisposable Members

        /// <summary>
        /// After this the adapter field is null, so later calls throw NullReferenceException.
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
