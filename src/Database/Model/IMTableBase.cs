/*
 * Model for one key, value and ord row of an input-method table, as IMTableController writes and
 * reads it.
 */
namespace FenviVex.Database.Model
{
    public class IMTableBase : ModelBase
    {
        protected string m_key;
        protected string m_value;
        protected long m_ord;

        public IMTableBase()
        {

        }

        /// <summary>
        /// Builds a row in one step; the parameterless constructor instead leaves key and value
        /// null and ord at 0.
        /// </summary>
        public IMTableBase(string key, string value, long ord)
        {
            m_key = key;
            m_value = value;
            m_ord = ord;
        }

        public virtual string key
        {
            get { return m_key; }
            set { m_key = value; }
        }

        public virtual string value
        {
            get { return m_value; }
            set { m_value = value; }
        }

        public virtual long ord
        {
            get { return m_ord; }
            set { m_ord = value; }
        }
    }
}
