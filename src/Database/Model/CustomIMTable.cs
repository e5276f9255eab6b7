/*
 * Model for one row of CustomIMTable, holding a custom input-method table's name.
 */
namespace FenviVex.Database.Model
{
    public class CustomIMTable : ModelBase
    {
        protected string m_imTableName;
        
        public virtual string imTableName
		{
			get { return  m_imTableName; }
            set { m_imTableName = value; }
		}
     
    }
}
