/*
 * Reads and writes rows of a three-column SQLite table through one SQLLiteAdapter that holds a
 * single shared Command. Every operation overwrites that Command's text and parameters, so calls
 * must not interleave on one controller. The table may be absent: CreateNewIMTable builds it with
 * its indexes and refreshes the adapter's flag, and until then Select returns an empty list while
 * Insert, Update, Delete and DeleteAll return false. Errors are logged and turned into empty or
 * false results rather than thrown.
 */
using System;
using System.Collections.Generic;
using FenviVex.Database.Connection;
using System.Data.SQLite;
using FenviVex.Database.Model;
using System.Data.Common;

namespace FenviVex.Database.Controller
{
    public class ChasewC2WMappingTableController : ControllerBase<ChasewC2WMappingTable> , IDisposable
    {
        private const string TABLE_NAME = "ChasewC2WMappingTable";
        protected SQLLiteAdapter<ChasewC2WMappingTable> m_DBAdapter;

        public ChasewC2WMappingTableController()
        {
            // TSIConnectString is already filled here, since the ControllerBase constructor runs
            // SetFolderPath before this body executes.
            initialize(TSIConnectString);
        }
        public ChasewC2WMappingTableController(string connectionString)
        {
            initialize(connectionString);
        }

        public ChasewC2WMappingTableController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            // Shares the caller's connection and transaction so several controllers can work
            // inside one transaction; a connection that is not a SQLiteConnection makes the cast
            // throw.
            m_DBAdapter = new SQLLiteAdapter<ChasewC2WMappingTable>((SQLiteConnection)dbConnection, dbTrans, TABLE_NAME);
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<ChasewC2WMappingTable>(connectionString, TABLE_NAME);
        }

        public bool CreateNewIMTable()
        {
            try
            {
                // Columns are declared without types, which SQLite accepts; if the table already
                // exists this statement throws and the method returns false.
                m_DBAdapter.Command.CommandText = "create table " + TABLE_NAME + " (chasewKeystrokes, char2WordCharacters, bpmfKeystrokes);";
                m_DBAdapter.Command.ExecuteNonQuery();
                // Refreshing the flag here is what lets Insert and the other methods run on this
                // controller once the table is created.
                m_DBAdapter.SetTableStatusExistOrNot(TABLE_NAME);
                if (!m_DBAdapter.CheckTableExist(TABLE_NAME))
                    return false;
                // A failure on any index after the table was made still returns false, leaving the
                // table in place without the remaining indexes.
                m_DBAdapter.Command.CommandText = "create index ChasewC2WMappingTable_index_ChasewKey on ChasewC2WMappingTable (chasewKeystrokes);";
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.Command.CommandText = "create index ChasewC2WMappingTable_index_C2WChar on ChasewC2WMappingTable (char2WordCharacters);";
                m_DBAdapter.Command.ExecuteNonQuery();
                m_DBAdapter.Command.CommandText = "create index ChasewC2WMappingTable_index_BPMFKey on ChasewC2WMappingTable (bpmfKeystrokes);";
                m_DBAdapter.Command.ExecuteNonQuery();
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        public override List<ChasewC2WMappingTable> Select()
        {
            List<ChasewC2WMappingTable> tempList = new List<ChasewC2WMappingTable>();

            if (m_DBAdapter.isTableNotExist)
                return tempList;  
            m_DBAdapter.Command.CommandText = "select * from " + TABLE_NAME;
            try
            {
                // Assigning through the DataReader property closes any earlier reader first, and
                // the reader is closed on both paths so the next command can run.
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                // Columns are matched to properties by name; on an exception the result stays
                // empty rather than partly filled, because tempList is replaced only after mapping
                // finishes.
                tempList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader();
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChasewC2WMappingTableController Select", ex);
                m_DBAdapter.CloseReader();
            }
            return tempList;
        }

        public override bool Insert(ChasewC2WMappingTable mappingData)
        {
            if (m_DBAdapter.isTableNotExist)                
                return false;

            m_DBAdapter.Command.CommandText = "INSERT INTO ChasewC2WMappingTable (chasewKeystrokes, char2WordCharacters, bpmfKeystrokes) VALUES (@chasewKeystrokes, @char2WordCharacters, @bpmfKeystrokes)";

            // Clearing is required because the Command is shared: without it, parameters left by
            // an earlier Update or Delete would still be attached.
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@chasewKeystrokes", mappingData.chasewKeystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@char2WordCharacters", mappingData.char2WordCharacters);
            m_DBAdapter.Command.Parameters.AddWithValue("@bpmfKeystrokes", mappingData.bpmfKeystrokes);

            try
            {
                // Returns true only when SQLite reports at least one inserted row.
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog(TABLE_NAME + " Insert", ex);
            }
            return false;
        }

        public override bool Update(ChasewC2WMappingTable newMappingData, ChasewC2WMappingTable oldMappingData)
        {
            if (m_DBAdapter.isTableNotExist)                
                return false;

            // The target is found by matching all three old values, so every row equal to
            // oldMappingData is rewritten, and false comes back when none matches.
            m_DBAdapter.Command.CommandText = "UPDATE ChasewC2WMappingTable Set chasewKeystrokes = @newchasewKeystrokes " +
                                                    ",char2WordCharacters = @newchar2WordCharacters " +
                                                    " ,bpmfKeystrokes = @newbpmfKeystrokes " +
                                                    "WHERE chasewKeystrokes = @oldchasewKeystrokes " +
                                                    "And char2WordCharacters = @oldchar2WordCharacters " +
                                                    "And bpmfKeystrokes = @oldbpmfKeystrokes ";

            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newchasewKeystrokes", newMappingData.chasewKeystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@newchar2WordCharacters", newMappingData.char2WordCharacters);
            m_DBAdapter.Command.Parameters.AddWithValue("@newbpmfKeystrokes", newMappingData.bpmfKeystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldchasewKeystrokes", oldMappingData.chasewKeystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldchar2WordCharacters", oldMappingData.char2WordCharacters);
            m_DBAdapter.Command.Parameters.AddWithValue("@oldbpmfKeystrokes", oldMappingData.bpmfKeystrokes);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChasewC2WMappingTableController UPDATE", ex);
            }
            return false;
        }

        public override bool Delete(ChasewC2WMappingTable mappingData)
        {
            if (m_DBAdapter.isTableNotExist)                
                return false;

            // Removes every row whose three columns equal mappingData; the parameters are named
            // @new even though they carry the row to delete.
            m_DBAdapter.Command.CommandText = "Delete From ChasewC2WMappingTable Where chasewKeystrokes = @newchasewKeystrokes "+
                       "and char2WordCharacters = @newchar2WordCharacters and bpmfKeystrokes = @newbpmfKeystrokes" ;
            m_DBAdapter.Command.Parameters.Clear();
            m_DBAdapter.Command.Parameters.AddWithValue("@newchasewKeystrokes", mappingData.chasewKeystrokes);
            m_DBAdapter.Command.Parameters.AddWithValue("@newchar2WordCharacters", mappingData.char2WordCharacters);
            m_DBAdapter.Command.Parameters.AddWithValue("@newbpmfKeystrokes", mappingData.bpmfKeystrokes);

            try
            {
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChasewC2WMappingTableController Delete", ex);
            }
            return false;
        }

        public override bool DeleteAll()
        {
            if (m_DBAdapter.isTableNotExist)
                return false;

            m_DBAdapter.Command.CommandText = "Delete From ChasewC2WMappingTable";
            m_DBAdapter.Command.Parameters.Clear();

            try
            {
                // A table that is already empty affects no rows, so this returns false even though
                // nothing failed.
                if (m_DBAdapter.Command.ExecuteNonQuery() > 0)
                    return true;
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ChasewC2WMappingTableController DeleteAll", ex);
            }
            return false;
        }

        public bool CheckIMTableExist()
        {
            // Queries the schema each time, unlike the isTableNotExist flag checked by the other
            // methods.
            return m_DBAdapter.CheckTableExist(TABLE_NAME);
        }

        public override DbTransaction BeginTransaction()
        {
            // Begins a transaction on this controller's own connection; pass it with GetConnection
            // to another controller's two-argument constructor to share it, and commit or roll
            // back through the returned object.
            return m_DBAdapter.Connection.BeginTransaction();
        }

        public override DbConnection GetConnection()
        {
            return m_DBAdapter.Connection;
        }

        public void Dispose()
        {
            // Disposing the adapter closes and disposes its connection, even one supplied through
            // the shared-connection constructor.
            if (m_DBAdapter != null)
                m_DBAdapter.Dispose();
            m_DBAdapter = null;
        }

    }
}
