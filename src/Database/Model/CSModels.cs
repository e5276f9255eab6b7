/*
 * Defines plain data models for typing-history and mapping tables, each a set of properties over
 * protected backing fields. ChineseSeqTableBase makes its properties virtual so subclasses can
 * change them. Acronym cleans punctuation off a word when it is set. SubSeq adds nothing and is
 * the row type that SubSeqController reads and writes. Apart from that trimming, no model
 * validates its input or holds logic.
 */
using System;

namespace FenviVex.Database.Model
{
    /// <summary>
    /// Common base for every model here; it adds no members.
    /// </summary>
    public class ModelBase
    {
        public ModelBase()
        { }
    }

    //4-1
    public class ChineseSeqTableBase : ModelBase
    {
        protected string m_seq; //text
        protected string m_word; //ft_bih text
        protected string m_key; //ft_bih keystrokes
        protected int m_timestamp; //timestamp long
        protected int m_freq; //freq long

        /// <summary>
        /// These properties are virtual so that subclasses such as Acronym can override them while
        /// keeping the same backing fields.
        /// </summary>
        public virtual string seq
        {
            get { return m_seq; }
            set { m_seq = value; }
        }

        public virtual string word
        {
            get { return m_word; }
            set { m_word = value; }
        }

        public virtual string key
        {
            get { return m_key; }
            set { m_key = value; }
        }

        /// <summary>
        /// An int, so it holds values only up to 2,147,483,647.
        /// </summary>
        public virtual int timestamp
        {
            get { return m_timestamp; }
            set { m_timestamp = value; }
        }

        public virtual int freq
        {
            get { return m_freq; }
            set { m_freq = value; }
        }

        public ChineseSeqTableBase()
        { }
    }

    //4-1-1
    public class Acronym : ChineseSeqTableBase
    {
        /// <summary>
        /// Strips leading double quotes and opening parentheses, and trailing double quotes,
        /// closing parentheses, commas, periods and spaces. For "(ABC).", trimming the start leaves
        /// ABC)." and trimming the end leaves ABC. Leading spaces and inner characters stay, and a
        /// null value throws because the trim runs on it.
        /// </summary>
        public override string word
        {
            get
            {
                return base.word;
            }
            set
            {
                base.word = value.TrimStart("\"(".ToCharArray())
                                 .TrimEnd("\"),. ".ToCharArray());
            }
        }

        public Acronym()
        { }
    }

    //4-2-1
    public class ChasewC2WMappingTable : ModelBase
    {
        protected string m_chasewKeystrokes;   //Text		用華倉輸入法的鍵擊法
        protected string m_char2WordCharacters;  //Text		MSKLM的字根字串得出的對應字詞
        protected string m_bpmfKeystrokes;  //Text		用標注輸入法的鍵擊法

        public string chasewKeystrokes
        {
            get
            { return m_chasewKeystrokes; }
            set
            { m_chasewKeystrokes = value; }
        }

        public string char2WordCharacters
        {
            get
            { return m_char2WordCharacters; }
            set
            { m_char2WordCharacters = value; }
        }

        public string bpmfKeystrokes
        {
            get
            { return m_bpmfKeystrokes; }
            set
            { m_bpmfKeystrokes = value; }
        }

        public ChasewC2WMappingTable()
        { }
    }

    //4-3
    public class ChineseSeq : ModelBase
    {
        protected string m_keystroke;  //text
        protected string m_text;  //text
        protected string m_inputSubSeq1;  //text
        protected string m_inputSubSeq2;  //text
        protected string m_ime;  //text
        protected int m_timestamp;  //timestamp long
        protected int m_freq;  //freq long

        public string keystroke
        {
            get { return m_keystroke; }
            set { m_keystroke = value; }
        }

        public string text
        {
            get { return m_text; }
            set { m_text = value; }
        }

        public string inputSubSeq1
        {
            get { return m_inputSubSeq1; }
            set { m_inputSubSeq1 = value; }
        }

        public string inputSubSeq2
        {
            get { return m_inputSubSeq2; }
            set { m_inputSubSeq2 = value; }
        }

        public string ime
        {
            get { return m_ime; }
            set { m_ime = value; }
        }

        public int timestamp
        {
            get { return m_timestamp; }
            set { m_timestamp = value; }
        }

        public int freq
        {
            get { return m_freq; }
            set { m_freq = value; }
        }

        public ChineseSeq()
        { }
    }

    //4-4
    public class Profile : ModelBase
    {
        /// <summary>
        /// Named values matching the two states stored in isCustom.
        /// </summary>
        public const long ProfileType_Synthetic = 0;
        public const long ProfileType_Custom = 1;

        protected string m_keystrokes;   //ChasewKeystrokes = Keystrokes
        protected string m_pattern;  //BpmfKeystrokes = Pattern
        protected long m_hits;  //Hits
        protected long m_isCustom;  //0 is synthetic, 1 is custom
        protected long m_timestamp;  //timestamp

        /// <summary>
        /// Kept apart from keystrokes and pattern; setting one pair does not change the other.
        /// </summary>
        protected string m_chasewKey;
        protected string m_bpmfKey;

        public string keystrokes
        {
            get
            { return m_keystrokes; }
            set
            { m_keystrokes = value; }
        }

        public string pattern
        {
            get
            { return m_pattern; }
            set
            { m_pattern = value; }
        }

        public long hits
        {
            get
            { return m_hits; }
            set
            { m_hits = value; }
        }

        public long isCustom
        {
            get
            { return m_isCustom; }
            set
            { m_isCustom = value; }
        }

        public long timestamp
        {
            get
            { return m_timestamp; }
            set
            { m_timestamp = value; }
        }

        public string ChasewKey
        {
            get
            { return m_chasewKey; }
            set
            { m_chasewKey = value; }
        }

        public string bpmfKey
        {
            get
            { return m_bpmfKey; }
            set
            { m_bpmfKey = value; }
        }

        public Profile()
        { }
    }

    //4-7
    public class UddTable : ModelBase
    {
        protected string m_uddkey;  //text
        protected string m_uddtext;  //text
        protected long m_timestamp;  //timestamp long

        public string uddkey
        {
            get { return m_uddkey; }
            set { m_uddkey = value; }
        }

        public string uddtext
        {
            get { return m_uddtext; }
            set { m_uddtext = value; }
        }

        /// <summary>
        /// A long here, unlike the int timestamps of ChineseSeq and ChineseSeqTableBase.
        /// </summary>
        public long timestamp
        {
            get { return m_timestamp; }
            set { m_timestamp = value; }
        }

        public UddTable()
        { }
    }

    //4-9
    public class SubSeq : ChineseSeqTableBase
    {
        /// <summary>
        /// Inherits all five ChineseSeqTableBase columns. SubSeqController selects only seq and
        /// word, and its Update writes word, key and seq.
        /// </summary>
        public SubSeq()
        { }
    }
}
