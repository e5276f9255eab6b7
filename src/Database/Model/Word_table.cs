namespace FenviVex.Database.Model
{
    /// <summary>
    /// One word of word_table with the probabilities of its cangjie_char2word_table row.
    /// </summary>
    public class Word_table : char2wordBase
    {
        protected string m_word;  //TEXT

        public virtual string word
        {
            get { return m_word; }
            set { m_word = value; }
        }
    }
}
