using FenviVex.Database.Model;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Reflection;

namespace FenviVex.Database.Connection
{
    /// <summary>
    /// A standard transaction adapter. 
    /// </summary>
    /// <typeparam name="T">The type of data which will be the transaction model.</typeparam>
    public class AdapterBase<T, X, Y, Z> : IDisposable 
        where T : ModelBase, new() 
        where X : DbConnection
        where Y : DbCommand
        where Z : DbDataReader
    {

        /// <summary>
        /// Replacing the connection first tears down the current reader, command and connection, so
        /// assign Command and DataReader again afterwards.
        /// </summary>
        private X m_connection;
        public X Connection
        {
            get { return m_connection; }
            set 
            {
                Disconnect();
                m_connection = value;
            }
        }
        /// <summary>
        /// Setting a new command cancels and disposes the previous one first; assigning null just
        /// clears it.
        /// </summary>
        public Y Command
        {
            get { return m_command;}
            set 
            {
                CancelCommand();
                m_command = value;
            }
        }
        /// <summary>
        /// Setting a new reader closes any open previous reader, so only one reader is tracked at a
        /// time.
        /// </summary>
        public Z DataReader
        {
            get { return m_dataReader;}
            set 
            {
                CloseReader();
                m_dataReader = value;
            }
        }

        private Y m_command;
        private Z m_dataReader;
        /// <summary>
        /// Creates a List of instantiated T objects from a given data reader.
        /// </summary>
        /// <param name="dReader">The reader which has the information to create the objects from.</param>
        /// <returns>A list of N-number of initialized T objects.</returns>
        public List<T> CreateCustomBusinessObjects(Z dReader)
        {      
            // A null reader or one with no rows yields an empty list rather than null, so callers
            // can iterate without checks.
            List<T> customBusinessObjects = new List<T>();
            if(dReader == null || !dReader.HasRows) 
            {
                return customBusinessObjects;
            }            
            while (dReader.Read())
            {
                T customBusinessObject = new T();
                // Columns are matched to properties by exact name; a column with no writable
                // property of the same name is ignored.
                for (int i = 0; i < dReader.FieldCount; i++)
                {
                    // If it's not a valid column, move on. 
                    if (dReader.GetValue(i) != System.DBNull.Value)
                    {
                        string columnName = dReader.GetName(i);

                        // Get the custom business object type - we'll want the information about the type
                        // regarding it's properties.
                        Type objectType = customBusinessObject.GetType();

                        // Get the property based off of the current column name.
                        PropertyInfo property = objectType.GetProperty(columnName);


                        // If the property is valid...
                        if ((property != null) && property.CanWrite)
                        {
                            try
                            {
                                // A value whose type does not fit the property is dropped
                                // silently, leaving that property at its default.
                                property.SetValue(customBusinessObject, dReader.GetValue(i), null);
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                }
                // Every row becomes one object, even when no column matched a property.
                customBusinessObjects.Add(customBusinessObject);
            }

            return customBusinessObjects;
        }

        private void Disconnect()
        {
            // The reader is closed before the command and connection because it holds the command
            // busy while open.
            CloseReader();
            CancelCommand();
            if(m_connection!=null)
            {
                if(m_connection.State==System.Data.ConnectionState.Open)
                    m_connection.Close();
                m_connection.Dispose();
                m_connection = null;
            }
        }

        public void CloseReader()
        {
            // Clean up the reader..
            if (m_dataReader != null && !m_dataReader.IsClosed)
            {
                m_dataReader.Close();
                // After closing, the reader is disposed and cleared so a later DataReader
                // assignment does not close it twice.
                m_dataReader.Dispose();
                m_dataReader = null;
            }
        }
        private void CancelCommand()
        {
            // Clean up the command.
            if (m_command != null)
            {
                m_command.Cancel();
                m_command.Dispose();
                m_command = null;
            }
        }
        public void Dispose()
        {
            Disconnect();
        }
    }
}
