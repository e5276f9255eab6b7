/*
 * Plain mutable holder with no logic: seven string settings plus two dictionaries, each exposed
 * through a get/set property that reads and writes its backing field directly.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;

namespace FenviVex
{
    public class CinStruct {
        
        private string m_ename;
        private string m_cname;
        private string m_scname;
        private string m_tcname;
        private string m_encoding;
        private string m_selkey;
        private string m_endkey;
        /// <summary>
        /// Both dictionaries start out null, because no constructor or initializer creates them, so
        /// a caller must assign them before adding entries.
        /// </summary>
        private Dictionary<String,String> m_keyname;
        /// <summary>
        /// Each key maps to a list of strings, so one key can carry several values.
        /// </summary>
        private Dictionary<string, List<String>> m_chardef;

        public string ename { get { return m_ename; } set { m_ename = value; } }
        public string cname { get { return m_cname; } set { m_cname = value; } }
        public string scname { get { return m_scname; } set { m_scname = value; } }
        public string tcname { get { return m_tcname; } set { m_tcname = value; } }
        public string encoding { get { return m_encoding; } set { m_encoding = value; } }
        public string selkey { get { return m_selkey; } set { m_selkey = value; } }
        public string endkey { get { return m_endkey; } set { m_endkey = value; } }
        public Dictionary<String,string> keyname { get { return m_keyname; } set { m_keyname = value; } }
        public Dictionary<string, List<String>> chardef { get { return m_chardef; } set { m_chardef = value; } }
        
    }
}
