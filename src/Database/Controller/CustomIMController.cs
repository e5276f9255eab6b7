/*
 * Keeps a one-column list of custom input-method table names in a table called CustomIMTable,
 * which WriterCustomTable creates on first use before adding a name. Select returns every stored
 * name, and Delete removes rows by name. Both return early while the adapter's isTableNotExist
 * flag is set. WriterCustomTable calls SetTableStatusExistOrNot after a successful insert so that
 * those two methods can run once the table exists. All statements share one adapter command,
 * connection and reader.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using FenviVex.Database.Connection;
using FenviVex.Database.Model;

namespace FenviVex.Database.Controller
{
    public class CustomIMController : ControllerBase<CustomIMTable>, IDisposable
    {
        protected SQLLiteAdapter<CustomIMTable> m_DBAdapter;

         public CustomIMController()
        {
            initialize(IMTableConnectString);
        }

        public CustomIMController(string connectionString)
        {
            initialize(connectionString);
        }

        /// <summary>
        /// Reuses a caller's connection and transaction. The connection must be an SQLiteConnection
        /// or the cast throws.
        /// </summary>
        public CustomIMController(DbConnection dbConnection, DbTransaction dbTrans)
        {
            m_DBAdapter = new SQLLiteAdapter<CustomIMTable>((SQLiteConnection)dbConnection, dbTrans, "CustomIMTable");
        }

        private void initialize(string connectionString)
        {
            m_DBAdapter = new SQLLiteAdapter<CustomIMTable>(connectionString, "CustomIMTable");
        }

        /// <summary>
        /// Private here, unlike the same helper in the other controllers; only WriterCustomTable
        /// uses it.
        /// </summary>
        private bool CheckIMTableExist(string tableName)
        {
            return m_DBAdapter.CheckTableExist(tableName);
        }

        /// <summary>
        /// Unlike Select and Delete, this method has no try block, so SQL errors from any of its
        /// statements reach the caller. The tableName argument is stored as a row value and is
        /// never used as a table name.
        /// </summary>
        public bool WriterCustomTable(string tableName) 
        {
            if (!CheckIMTableExist("CustomIMTable"))
            {   
                // The single column has no declared type, so SQLite keeps each name in whatever
                // type it arrives as.
                m_DBAdapter.Command.CommandText = "create table CustomIMTable (imTableName)";
                // A CREATE TABLE reports no changed rows, so the schema tells whether it worked.
                m_DBAdapter.Command.ExecuteNonQuery();
                if (!CheckIMTableExist("CustomIMTable"))
                {
                    return false;
                }
            }

            // There is no unique constraint, so writing the same name twice stores two rows.
            m_DBAdapter.Command.CommandText = "insert into CustomIMTable values (@tablename)";
            m_DBAdapter.Command.Parameters.Clear();                        //Clear the prior parameters
            m_DBAdapter.Command.Parameters.AddWithValue("@tablename", tableName);
            // Zero changed rows means nothing was stored, and the status refresh below is then
            // skipped.
            if (m_DBAdapter.Command.ExecuteNonQuery() == 0)
            {
                return false;
            }
            // Select and Delete now see CustomIMTable, which may have been created above.
            m_DBAdapter.SetTableStatusExistOrNot("CustomIMTable");
            return true;
        }

        //此函數在外面呼叫需先new controller
        public override List<CustomIMTable> Select()
         {
             // Stays empty when the table is flagged missing or the query throws; errors are
             // logged, not rethrown.
             var custom2WordResultList = new List<CustomIMTable>();
 
             //checking table given, and see if it exist
             if (m_DBAdapter.isTableNotExist)
             {
                return custom2WordResultList;
             } 
 
             //SQL select statement
             m_DBAdapter.Command.CommandText = "SELECT * FROM CustomIMTable";

             try
             {
                //Executing Command and reading out the SQL query result
                m_DBAdapter.DataReader = m_DBAdapter.Command.ExecuteReader();
                custom2WordResultList = m_DBAdapter.CreateCustomBusinessObjects(m_DBAdapter.DataReader);
                m_DBAdapter.CloseReader(); //每次都要記關掉，一個connection只能有一個reader
             }
             catch (Exception ex)
             {
                FileLogController.WriteToErrLog("CustomIMController Select", ex);
                m_DBAdapter.CloseReader();
             }
             return custom2WordResultList;
         }

         /// <summary>
         /// Removes every row carrying model.imTableName, so duplicate names are deleted together.
         /// Returns true if at least one row went, and false when none matched or an error was
         /// logged.
         /// </summary>
         public override bool Delete(CustomIMTable model)
         {
             //checking table given, and see if it exist
             if (m_DBAdapter.isTableNotExist)
             {
                 return false;
             }

             //SQL delete statement
             m_DBAdapter.Command.CommandText = "Delete From CustomIMTable Where imTableName = @imTableName";
             m_DBAdapter.Command.Parameters.Clear();
             m_DBAdapter.Command.Parameters.AddWithValue("@imTableName", model.imTableName); 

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
                FileLogController.WriteToErrLog("CustomIMController Delete", ex);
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
        /// After disposal the adapter field is null, so any further call throws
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
