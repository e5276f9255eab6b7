/*
 * Base for the table controllers: it resolves six SQLite database file paths from an install
 * folder and an application-data folder, turns each path into a connection string, and gives every
 * data operation a virtual default that throws. Subclasses read one of the connection string
 * properties when building their adapter and override only the operations they support.
 */
using System;
using System.Collections.Generic;
using FenviVex.Database.Connection;
using System.Data.SQLite;
using FenviVex.Database.Model;
using System.Data.Common;
using System.IO;

namespace FenviVex.Database.Controller
{
    public class ControllerBase<T>
    {
        private string m_imtablePath;
        private string m_tsiPath;
        private string m_phrasePath;
        private string m_profilePath;
        private string m_searchTypingDataZHPath;
        private string m_searchTypingDataENGPath;
        private string m_phraseConnectString;
        private string m_profileConnectString;
        private string m_searchTypingDataZHConnectString;
        private string m_searchTypingDataENGConnectString;
        private string m_imtableConnectString;
        private string m_tsiConnectString;

        protected string ProfilePath { get { return m_profilePath; } set { m_profilePath = value; } }
        protected string PhraseConnectString { get { return m_phraseConnectString; } set { m_phraseConnectString = value; } }
        protected string ProfileConnectString { get { return m_profileConnectString; } set { m_profileConnectString = value; } }
        protected string SearchTypingDataZHConnectString { get { return m_searchTypingDataZHConnectString; } set { m_searchTypingDataZHConnectString = value; } }
        protected string SearchTypingDataENGConnectString { get { return m_searchTypingDataENGConnectString; } set { m_searchTypingDataENGConnectString = value; } }
        protected string IMTableConnectString { get { return m_imtableConnectString; } set { m_imtableConnectString = value; } }
        protected string TSIConnectString { get { return m_tsiConnectString; } set { m_tsiConnectString = value; } }
        public ControllerBase()
        {
            // Because SetFolderPath is virtual and called here, an override in a subclass runs
            // before that subclass's constructor body.
            SetFolderPath(Go9.GetGoing9InstallDir(), Go9.GetAppDataGoing32Dir());
        }
        /// <summary>
        /// Keeps the install folder from Go9 and replaces only the application-data folder.
        /// </summary>
        public virtual void SetFolderPath(string appGoing32Folder)
        {
            SetFolderPath(Go9.GetGoing9InstallDir(), appGoing32Folder);
        }
        public virtual void SetFolderPath(string installFolder ,string appGoing32Folder)
        {
            // tsi.db and imtables.db live under the install folder's Modules/OVIMTobacco, and the
            // other four files go directly in appGoing32Folder.
            m_tsiPath = Path.Combine(installFolder, "Modules", "OVIMTobacco", "tsi.db");
            m_imtablePath = Path.Combine(installFolder, "Modules", "OVIMTobacco", "imtables.db");
            m_phrasePath = Path.Combine(appGoing32Folder , "phrase.db");            
            m_profilePath = Path.Combine(appGoing32Folder, "profile.db");
            m_searchTypingDataZHPath = Path.Combine(appGoing32Folder, "SearchTypingDataZH.db");
            m_searchTypingDataENGPath = Path.Combine(appGoing32Folder, "SearchTypingDataENG.db");
            

            // Each string is Data Source= plus the path, so an install folder named inst gives
            // Data Source=inst/Modules/OVIMTobacco/tsi.db with the platform's separator. Adapters
            // already built keep the old strings, since controllers use these values only in their
            // constructors.
            m_tsiConnectString = "Data Source=" + m_tsiPath;
            m_imtableConnectString = "Data Source=" + m_imtablePath;
            m_phraseConnectString = "Data Source=" + m_phrasePath;
            m_profileConnectString = "Data Source=" + m_profilePath;
            m_searchTypingDataZHConnectString = "Data Source=" + m_searchTypingDataZHPath;
            m_searchTypingDataENGConnectString = "Data Source=" + m_searchTypingDataENGPath;           
        }
        public virtual List<T> Select()
        {
            // Each default throws, so calling an operation that a subclass does not override fails
            // at run time rather than at compile time.
            throw new Exception("The method or operation is not implemented.");
        }
        public virtual List<T> Select(T model)
        {
            throw new Exception("The method or operation is not implemented.");
        }
        public virtual bool Update(T newModel, T oldModel)
        {
            throw new Exception("The method or operation is not implemented.");
        }
        public virtual bool Insert(T model)
        {
            throw new Exception("The method or operation is not implemented.");
        }
        public virtual bool Insert(List<T> model)
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public virtual bool Delete(T model)
        {
            throw new Exception("The method or operation is not implemented.");
        }
        public virtual bool DeleteAll()
        {
            throw new Exception("The method or operation is not implemented.");
        }


       
        public virtual DbTransaction BeginTransaction()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// ChasewC2WMappingTableController and ChineseSeqController do not override this or
        /// RollbackTransaction, so end a transaction through the DbTransaction that
        /// BeginTransaction returns.
        /// </summary>
        public virtual void CommitTransaction()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public virtual void RollbackTransaction()
        {
            throw new Exception("The method or operation is not implemented.");
        }
  
        public virtual DbConnection GetConnection()
        {
            // Subclasses return their adapter's live connection here so another controller can
            // join the same transaction.
            throw new Exception("The method or operation is not implemented.");

        }

    }
}
