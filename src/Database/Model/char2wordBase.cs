namespace FenviVex.Database.Model
{
    /// <summary>
    /// One row of a char-to-word table: characters map to a word id with its log probability and
    /// back-off weight.
    /// </summary>
    public class char2wordBase : ModelBase
    {
        protected string m_characters;  //TEXT
        protected long m_wordId;  //INTEGER
        protected double m_logProb;  //REAL
        protected double m_backOff;  //REAL

        public virtual string characters
        {
            get { return m_characters; }
            set { m_characters = value; }
        }

        public virtual long wordId
        {
            get { return m_wordId; }
            set { m_wordId = value; }
        }

        public virtual double logProb
        {
            get { return m_logProb; }
            set { m_logProb = value; }
        }

        public virtual double backOff
        {
            get { return m_backOff; }
            set { m_backOff = value; }
        }
    }
}
