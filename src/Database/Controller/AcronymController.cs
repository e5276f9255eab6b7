/*
 * Reads, updates and deletes rows of the Acronym table in a SQLite database through one
 * SQLLiteAdapter, which holds the connection, a reused command and the data reader. Each query
 * method first checks the adapter's isTableNotExist flag and returns an empty list or false when
 * it is set, so a missing table is not an error. Failures are written with
 * FileLogController.WriteToErrLog and surface only as an empty list or false. The constructor that
 * takes a connection and a transaction lets this controller run inside a transaction opened
 * through another controller's BeginTransaction.
 */
using Csc = FenviVex;
using FenviVex.Database.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;
using FenviVex.Database.Connection;
using System.Data.SQLite;

namespace FenviVex.Database.Controller
{
    public class AcronymController : ControllerBase<Acronym>,IDisposable
    {
        /// <summary>
        /// Owned by this controller and released in Dispose, which sets it to null, so any later
        /// query call dereferences null.
        /// </summary>
        private SQLLiteAdapter<Acronym> m_DBAdapter;

        public AcronymController()
        {
            initialize(SearchTypingDataENGConnectString);
        }

        public AcronymController(string connectionString)
        {
            initialize(connectionString);
        }

        public AcronymController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<Acronym>((SQLiteConnection)dbConnection, dbTrans, "Acronym");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<Acronym>(connectionString, "Acronym");
        }


        /// <summary>
        /// Shared by the two public reads. orderby is joined into the SQL text as given, and an
        /// empty or null value drops the ORDER BY clause.
        /// </summary>
        private List<Acronym> Select(string orderby)
        {
            List<Acronym> models = new List<Acronym>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            if (!string.IsNullOrEmpty(orderby))
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM Acronym ORDER BY " + orderby;
            }
            else
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM Acronym";
            }

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                // The reader is closed on success and in the catch block alike, so no reader stays
                // open on the shared adapter for the next command.
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("AcronymController Select", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }

        public List<Acronym> Select_OrderByTimestampAndFreq()
        {
            // Newest timestamp comes first, and equal timestamps are ordered by higher freq, so
            // (200, 5) comes before (200, 3), which comes before (100, 9).
            return Select("timestamp DESC, freq DESC");
        }

        public override List<Acronym> Select()
        {
            return Select("");
        }

        public override bool Update(Acronym newModel, Acronym oldModel)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // The row is found by the old word, and the new word is written to both word and key.
            // Updating "abc" to "abd" with seq 3 leaves word = key = "abd" and seq = 3.
            m_DBAdapter.Command.CommandText = "UPDATE Acronym Set word= @newword, key= @newword, seq= @seq WHERE word= @oldword";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newword", newModel.word);
            m_DBAdapter.Command.Parameters.AddWithValue("@seq", newModel.seq);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldword", oldModel.word);

            try
            {
                // Returns true only when at least one row matched. An unmatched old word or a
                // thrown error gives false.
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("AcronymController UPDATE", ex);
            }

            return false;
        }

        public override bool Delete(Acronym model)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            m_DBAdapter.Command.CommandText = "Delete From Acronym Where word = @word";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@word", model.word);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("AcronymController Delete", ex);
            }

            return false;
        }

        /// <summary>
        /// The transaction is opened on the adapter's connection and handed back for the caller to
        /// commit or roll back. Passing it with GetConnection to the two-argument constructor
        /// shares it with another controller.
        /// </summary>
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
            // Setting the field to null makes a second Dispose do nothing.
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            m_DBAdapter = null;
        }
    }
}
