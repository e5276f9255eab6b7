/*
 * Manages the profile table of a SQLite database through a SQLLiteAdapter and splits its rows by
 * the isCustom column. Several methods read, count, match, update or delete only rows with
 * isCustom = 1, while SelectTemporaryVoc returns the rows where isCustom != 1. The data methods
 * check the adapter's isTableNotExist flag first and return an empty list, zero or false when the
 * table is missing. The query methods log any thrown error with FileLogController and return the
 * same fallback. All queries share the adapter's one command object, so each call sets CommandText
 * before it runs.
 */
using System;
using System.Collections.Generic;
using Csc = FenviVex;
using FenviVex.Database.Model;
using FenviVex.Database.Connection;
using System.Data.Common;
using System.Data.SQLite;

namespace FenviVex.Database.Controller
{
    public class ProfileController : ControllerBase<Profile>, IDisposable
    {
        /// <summary>
        /// Protected, so derived controllers share this adapter. SetFolderPath replaces it and
        /// Dispose releases it.
        /// </summary>
        protected SQLLiteAdapter<Profile> m_DBAdapter;

        public ProfileController()
        {
            // ProfileConnectString comes from the base class and is read again by SetFolderPath
            // after the folder changes.
            initialize(ProfileConnectString);
        }

        public ProfileController(string connectionString)
        {
            initialize(connectionString);
        }

        public ProfileController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            // Wraps a connection and transaction opened elsewhere, such as through another
            // controller's GetConnection and BeginTransaction, so writes from both share one
            // transaction. The cast throws unless the connection is a SQLiteConnection.
            m_DBAdapter = new SQLLiteAdapter<Profile>((SQLiteConnection)dbConnection, dbTrans, "profile");
        }

        /// <summary>
        /// Rebuilds the adapter after the base changes the folder, because the connection string
        /// depends on that path; the old adapter and its connection are disposed first.
        /// </summary>
        public override void SetFolderPath(string appGoing32Folder)
        {
            base.SetFolderPath(appGoing32Folder);
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            initialize(ProfileConnectString);
        }

        public string GetPorfileDBPath()
        {
            return ProfilePath;
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<Profile>(connectionString, "profile");
        }

        /// <summary>
        /// Reads only custom rows. orderby is joined into the SQL text as written, and an empty or
        /// null value drops the ORDER BY clause.
        /// </summary>
        private List<Profile> Select(string orderby)
        {
            List<Profile> models = new List<Profile>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            if (!string.IsNullOrEmpty(orderby))
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM profile WHERE isCustom = 1 ORDER BY " + orderby;
            }
            else
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM profile WHERE isCustom = 1";
            }

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                // Closing the reader in both the success and the catch path keeps no reader open
                // on the shared adapter for the next command.
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Select", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }

        /// <summary>
        /// Mirrors the private Select for rows whose isCustom is anything other than 1. Rows with a
        /// NULL isCustom match neither this query nor the custom one, because NULL != 1 is not true
        /// in SQL.
        /// </summary>
        public List<Profile> SelectTemporaryVoc(string orderby)
        {
            List<Profile> models = new List<Profile>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            if (!string.IsNullOrEmpty(orderby))
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM profile WHERE isCustom != 1 ORDER BY " + orderby;
            }
            else
            {
                m_DBAdapter.Command.CommandText = "SELECT * FROM profile WHERE isCustom != 1";
            }

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController SelectTemporaryVoc", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }

        public int Count()
        {
            if (m_DBAdapter.isTableNotExist)
                return 0;

            // COUNT(keystrokes) skips rows whose keystrokes is NULL, so the result can be lower
            // than the number of custom rows Select returns.
            m_DBAdapter.Command.CommandText = "SELECT COUNT(keystrokes) FROM profile WHERE isCustom = 1";

            int DataCount = 0;

            try
            {
                // A failed query or an unparsable result is logged and reported as 0, the same as
                // an empty table.
                DataCount = Convert.ToInt32(m_DBAdapter.Command.ExecuteScalar().ToString());
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Count", ex);
                DataCount = 0;
            }

            return DataCount;
        }

        public List<Profile> Select_OrderByTimestampAndHits()
        {
            // Newest timestamp comes first, and ties are broken by more hits. (200, 5) comes
            // before (200, 3), which comes before (100, 9).
            return Select("timestamp DESC, hits DESC");
        }
        public override List<Profile> Select(Profile model)
        {
            List<Profile> models = new List<Profile>();

            if (m_DBAdapter.isTableNotExist)
                return models;

            // Matches custom rows by the keystrokes and pattern pair. Several rows come back if
            // the pair is stored more than once.
            m_DBAdapter.Command.CommandText = "SELECT * FROM profile WHERE keystrokes = @keystrokes And pattern = @pattern And isCustom = 1";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@keystrokes", model.keystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@pattern", model.pattern);

            try
            {
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                models = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader();
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Select", ex);
                m_DBAdapter.CloseReader();
            }

            return models;
        }
        /// <summary>
        /// Unlike the other reads, this count ignores isCustom and covers custom and temporary rows
        /// alike.
        /// </summary>
        public int GetCountByByBPMFNChasewNPattern(Profile model)
        {
            if (m_DBAdapter.isTableNotExist)
                return 0;

            m_DBAdapter.Command.CommandText = "SELECT Count(*) FROM profile WHERE ChasewKey = @chasewKey and keystrokes = @keystrokes";
            m_DBAdapter.Command.Parameters.Clear();
            // Null fields are bound as empty strings, so they match rows whose column holds empty
            // text.
            m_DBAdapter.Command.Parameters.AddWithValue("@chasewKey", model.ChasewKey ?? string.Empty);
            m_DBAdapter.Command.Parameters.AddWithValue("@keystrokes", model.keystrokes ?? string.Empty);

            try
            {
                return Convert.ToInt32(m_DBAdapter.Command.ExecuteScalar());
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController SelectAllByBPMFNChasewNPattern", ex);
            }

            return 0;
        }
        public List<Profile> SelectTemporaryVoc()
        {
            return SelectTemporaryVoc("");
        }
        public override List<Profile> Select()
        {
            return Select("");
        }

        public override bool Update(Profile newModel, Profile oldModel)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // Only custom rows with the old keystrokes and pattern are changed, and hits, isCustom
            // and timestamp keep their stored values. Every row holding the old pair is rewritten,
            // and true is returned if any matched.
            m_DBAdapter.Command.CommandText = "UPDATE profile Set keystrokes = @newkeystrokes ,pattern = @newpattern, Chasewkey = @chasewKey, bpmfKey = @bpmfKey WHERE keystrokes = @oldkeystrokes And pattern = @oldpattern And isCustom = 1";
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newkeystrokes", newModel.keystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@newpattern", newModel.pattern);
            m_DBAdapter.Command.Parameters.AddWithValue("@chasewKey", newModel.ChasewKey);
            m_DBAdapter.Command.Parameters.AddWithValue("@bpmfKey", newModel.bpmfKey);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldkeystrokes", oldModel.keystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldpattern", oldModel.pattern);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController UPDATE", ex);
            }

            return false;
        }

        public override bool Insert(Profile model)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // isCustom is taken from the model, so Insert can add either a custom or a temporary
            // row.
            m_DBAdapter.Command.CommandText = "INSERT INTO profile(keystrokes, pattern, hits, isCustom, timestamp,chasewKey,bpmfkey) " +
                "VALUES (@keystrokes, @pattern, @hits, @isCustom, @timestamp,@chasewKey,@bpmfKey)";

            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@keystrokes", model.keystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@pattern", model.pattern);
            m_DBAdapter.Command.Parameters.AddWithValue("@hits", model.hits);
            m_DBAdapter.Command.Parameters.AddWithValue("@isCustom", model.isCustom);
            // The model's own timestamp is not used. The row gets the current UTC time passed
            // through Go9.ConvertDateTimeToUnixTimestamp, which the timestamp-ordered reads sort
            // on.
            m_DBAdapter.Command.Parameters.AddWithValue("@timestamp", Csc.Go9.ConvertDateTimeToUnixTimestamp(DateTime.Now.ToUniversalTime()));
            m_DBAdapter.Command.Parameters.AddWithValue("@chasewKey", model.ChasewKey);
            m_DBAdapter.Command.Parameters.AddWithValue("@bpmfKey", model.bpmfKey);
            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Insert", ex);
            }

            return false;
        }

        public override bool Insert(List<Profile> model)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public override bool Delete(Profile model)
        {
            // The default delete leaves temporary rows with the same keystrokes and pattern in
            // place.
            return Delete(model, false);
        }
        public bool Delete(Profile model, bool isIncludeTemporaryVoc)
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            // With isIncludeTemporaryVoc set, both custom and temporary rows holding the pair are
            // removed.
            if (isIncludeTemporaryVoc)
            {
                m_DBAdapter.Command.CommandText = "Delete From profile Where keystrokes = @keystrokes And pattern = @pattern";
            }
            else
            {
                m_DBAdapter.Command.CommandText = "Delete From profile Where keystrokes = @keystrokes And pattern = @pattern And isCustom = 1";
            }
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@keystrokes", model.keystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@pattern", model.pattern);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Delete", ex);
            }

            return false;
        }

        public override bool DeleteAll()
        {

            if (m_DBAdapter.isTableNotExist)
                return false;

            // Removes custom and temporary rows alike. An already empty table gives false because
            // no row is affected.
            m_DBAdapter.Command.CommandText = "Delete From profile";
            m_DBAdapter.Command.Parameters.Clear();

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (Exception ex)
            {
                Csc.FileLogController.WriteToErrLog("profileController Delete", ex);
            }

            return false;
        }
        /// <summary>
        /// Returns true when the table is missing and nothing is indexed. Only a thrown error gives
        /// false, and that error is not logged.
        /// </summary>
        public bool CreateProfileIndex()
        {
            try
            {
                if (!m_DBAdapter.isTableNotExist)
                {
                    // IF NOT EXISTS keeps repeated calls from failing on an existing index. The
                    // ChasewKey index covers the column GetCountByByBPMFNChasewNPattern filters
                    // on.
                    m_DBAdapter.Command.CommandText = "CREATE INDEX IF NOT EXISTS index_profile_bpmfKey ON profile(bpmfKey);";
                    m_DBAdapter.Command.ExecuteNonQuery();
                    m_DBAdapter.Command.CommandText = "CREATE INDEX IF NOT EXISTS index_profile_ChasewKey ON profile(ChasewKey);";
                    m_DBAdapter.Command.ExecuteNonQuery();
                }

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public override DbTransaction BeginTransaction()
        {
            // Unlike in AcronymController and UddTableController, which only return the new
            // transaction, it is also stored on the adapter.
            m_DBAdapter.Transaction = m_DBAdapter.Connection.BeginTransaction();
            return m_DBAdapter.Transaction;
        }

        public override DbConnection GetConnection()
        {
            return m_DBAdapter.Connection;
        }

        public void Dispose()
        {
            // Setting the field to null makes a second Dispose do nothing, and most other methods
            // would then throw on the null adapter.
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            m_DBAdapter = null;
        }
    }
}
