/*
 * Keeps pairs of uddkey and uddtext, each stamped with a time, in the uddTable table of a SQLite
 * database reached through a SQLLiteAdapter. Unlike the Acronym and profile controllers, this one
 * can create its table. isCreateTableFirst reports whether the table is missing and
 * CreateNewUddTable creates it. Until then the reads return empty or zero and the writes return
 * false. Rows are matched by the key and text pair for selection, update and deletion, while
 * CountSameKey looks at the key alone. Errors from the queries are logged through
 * FileLogController and turned into the same empty, zero or false results.
 */
using System.Collections.Generic;
using System;
using FenviVex.Database.Connection;
using FenviVex.Database.Model;
using System.Data.Common;
using Csc = FenviVex;
using System.Data.SQLite;

namespace FenviVex.Database.Controller
{
    public class UddTableController : ControllerBase<UddTable>, IDisposable
    {
        /// <summary>
        /// Protected, so derived controllers reach the same adapter. Dispose releases it and sets
        /// it to null.
        /// </summary>
        protected SQLLiteAdapter<UddTable> m_DBAdapter;

        public UddTableController()
        {
            initialize(PhraseConnectString);
        }

        public UddTableController(string connectionString)
        {
            initialize(connectionString);
        }

        public UddTableController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            // Joins a connection and transaction opened elsewhere, such as through another
            // controller's GetConnection and BeginTransaction. The cast throws unless the
            // connection is a SQLiteConnection.
            m_DBAdapter = new SQLLiteAdapter<UddTable>((SQLiteConnection)dbConnection, dbTrans, "uddTable");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<UddTable>(connectionString, "uddTable");
        }

        /// <summary>
        /// Returns true when the table already exists, or when it was just created and then found
        /// by CheckTableExist. Any thrown error gives false and is not logged.
        /// </summary>
        public bool CreateNewUddTable()
        {
            bool isOK = false;

            try
            {
                if (m_DBAdapter.isTableNotExist)
                {
                    // The three columns match what Insert writes: a key, a text and a timestamp
                    // number.
                    m_DBAdapter.Command.CommandText = "create table uddTable (uddkey TEXT, uddtext TEXT, timestamp INTEGER);";
                    m_DBAdapter.Command.ExecuteNonQuery();
                    // Every other method here returns early while isTableNotExist is set, so the
                    // adapter's status for uddTable is set again once the CREATE has run.
                    m_DBAdapter.SetTableStatusExistOrNot("uddTable");
                    if (!m_DBAdapter.CheckTableExist("uddTable"))
                        return false;
                    isOK = true;
                }
                else
                {
                    isOK = true;
                }
            }
            catch (Exception ex)
            {
                isOK = false;
            }

            return isOK;
        }

        /// <summary>
        /// True means the table is missing and CreateNewUddTable has to run before any other method
        /// can store data.
        /// </summary>
        public bool isCreateTableFirst()
        {
            if (m_DBAdapter.isTableNotExist)
                return true;
            else
                return false;
        }

        /// <summary>
        /// orderby is joined into the SQL text as given, and an empty or null value drops the ORDER
        /// BY clause.
        /// </summary>
        private List<UddTable> Select(string orderby)
        {
            List <UddTable> models = new List<UddTable>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            if (!string.IsNullOrEmpty(orderby))
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM uddTable ORDER BY " + orderby;
            }
            else
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM uddTable";
            }

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                // Closing the reader on both success and failure keeps no reader open on the
                // shared adapter for the next command.
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Select", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }

        public int Count()
        {
            if (m_DBAdapter.isTableNotExist)
                return 0;

            // COUNT(uddKey) skips rows whose key is NULL, so this can be lower than the number of
            // rows Select returns.
            m_DBAdapter.Command.CommandText = "SELECT COUNT(uddKey) FROM uddTable";

            int DataCount = 0;

            try
            {
                // Failures are logged and reported as 0, the same as an empty table.
                DataCount = Convert.ToInt32(m_DBAdapter.Command.ExecuteScalar().ToString());
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Count", ex);
                DataCount = 0;
            }

            return DataCount;
        }

        public List<UddTable> Select_OrderByTimestamp()
        {
            // Newest comes first, so a row stamped 300 comes before one stamped 200.
            return Select("timestamp DESC");
        }
        public List<UddTable> Select_OrderByKeyAsc()
        {
            // Keys come in ascending text order, so "a" comes before "b".
            return Select("uddkey asc");
        }
        public override List<UddTable> Select()
        {
            return Select("");
        }

        /// <summary>
        /// Counts rows sharing the key whatever their text, so a key stored with two different
        /// texts gives 2.
        /// </summary>
        public int CountSameKey(UddTable model)
        {
            if (m_DBAdapter.isTableNotExist)
                return 0;

            m_DBAdapter.Command.CommandText = "SELECT COUNT(*) FROM uddTable WHERE uddkey = @uddkey";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@uddkey", model.uddkey);

            int DataCount = 0;

            try
            {
                DataCount = Convert.ToInt32(m_DBAdapter.Command.ExecuteScalar().ToString());
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Count", ex);
                DataCount = 0;
            }

            return DataCount;
        }


        public override List<UddTable> Select(UddTable model)
        {
            List<UddTable> models = new List<UddTable>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            // Both key and text must match, so the same key stored with another text is not
            // returned.
            m_DBAdapter.Command.CommandText = "SELECT * FROM uddTable WHERE uddkey = @uddkey And uddtext = @uddtext";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@uddkey", model.uddkey);
            m_DBAdapter.Command.Parameters.AddWithValue("@uddtext", model.uddtext);

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Select", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }

        public override bool Update(UddTable newModel, UddTable oldModel)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // The row is found by the old key and text, and the new pair and a fresh timestamp
            // replace them. An updated row therefore sorts as newest in Select_OrderByTimestamp.
            m_DBAdapter.Command.CommandText = "UPDATE uddTable Set uddkey = @newuddkey ,uddtext = @newuddtext, timestamp = @timestamp WHERE uddkey = @olduddkey And uddtext = @olduddtext";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newuddkey", newModel.uddkey);
            m_DBAdapter.Command.Parameters.AddWithValue("@newuddtext", newModel.uddtext);
            m_DBAdapter.Command.Parameters.AddWithValue("@olduddkey", oldModel.uddkey);
            m_DBAdapter.Command.Parameters.AddWithValue("@olduddtext", oldModel.uddtext);
            // The timestamp is the current UTC time passed through
            // Go9.ConvertDateTimeToUnixTimestamp.
            m_DBAdapter.Command.Parameters.AddWithValue("@timestamp", Csc.Go9.ConvertDateTimeToUnixTimestamp(DateTime.Now.ToUniversalTime()));

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController UPDATE", ex);
            }

            return false;
        }

        public override bool Insert(UddTable model)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // Insert does not check for an existing pair. CountSameKey or Select(model) can be
            // called first to detect one.
            m_DBAdapter.Command.CommandText = "INSERT INTO uddTable(uddkey, uddtext, timestamp) " +
                "VALUES (@uddkey, @uddtext, @timestamp)";

            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@uddkey", model.uddkey);
            m_DBAdapter.Command.Parameters.AddWithValue("@uddtext", model.uddtext);
            // The model's own timestamp is ignored, and the row gets the current UTC time.
            m_DBAdapter.Command.Parameters.AddWithValue("@timestamp", Csc.Go9.ConvertDateTimeToUnixTimestamp(DateTime.Now.ToUniversalTime()));
            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Insert", ex);
            }

            return false;
        }

        public override bool Insert(List<UddTable> model)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public override bool DeleteAll()
        {

            if (m_DBAdapter.isTableNotExist)
                return false;

            // An already empty table gives false, since no row is affected.
            m_DBAdapter.Command.CommandText = "Delete From uddTable";
            m_DBAdapter.Command.Parameters.Clear();

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Delete", ex);
            }

            return false;
        }

        public override bool Delete(UddTable model)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // Every row holding the key and text pair is removed, and true is returned if at least
            // one was.
            m_DBAdapter.Command.CommandText = "Delete From uddTable Where uddkey = @uddkey And uddtext = @uddtext";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@uddkey", model.uddkey);
            m_DBAdapter.Command.Parameters.AddWithValue("@uddtext", model.uddtext);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("uddTableController Delete", ex);
            }

            return false;
        }

        public override DbTransaction BeginTransaction()
        {
            // The transaction is returned to the caller, who commits or rolls it back. Passing it
            // with GetConnection to another controller's two-argument constructor shares it.
            return m_DBAdapter.Connection.BeginTransaction();
        }

        public override DbConnection GetConnection()
        {
            return m_DBAdapter.Connection;
        }

        public void Dispose()
        {
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            // Setting the field to null makes a second Dispose do nothing.
            m_DBAdapter = null;
        }
    }
}
