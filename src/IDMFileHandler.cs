using System;
using System.Collections.Generic;
using System.Text;

namespace FenviVex
{
    ///<summary>
    /// IDMFileHandler, idiom file handler.
    ///</summary>
    public class IDMFileHandler
    {
        /// <summary>
        /// Load and decrypt IDM file then to return originial data.
        /// </summary>
        /// <param name="filePath">File path.</param>
        /// <returns>Return original data.</returns>
        public List<String> LoadIMDFile(String filePath)
        {
            // File layout: a 4-byte record count, a 4-byte data length, then the scrambled data.
            // Both header ints use BitConverter's byte order and are not scrambled.
            if (System.IO.File.Exists(filePath) == false)
            {
                return new List<String>();
            }
            List<Byte> loadDataSource = new List<Byte>();
            loadDataSource.AddRange(System.IO.File.ReadAllBytes(filePath));
            return Decoder(loadDataSource);
        }
        /// <summary>
        /// Save data to file after encrypt.
        /// </summary>
        /// <param name="filePath">File path.</param>
        /// <param name="saveDataList">Save data.</param>
        /// <returns>if save success return true, otherwise return false.</returns>
        public Boolean SaveIMDFile(String filePath, List<String> saveDataList)
        {
            try
            {
                if (filePath.Trim() == "" || saveDataList.Count == 0)
                {
                    return false;
                }
                // Lines are joined with no separator, while Decoder splits on '\0'. Each line must
                // already end in '\0' to load back as the same lines.
                StringBuilder saveDataSourc = new StringBuilder(saveDataList.Count * 4);
                foreach (String dataLine in saveDataList)
                {
                    saveDataSourc.Append(dataLine);
                }
                List<Byte> encodingSource = Encoder(saveDataSourc.ToString(), saveDataList.Count);
                if (System.IO.File.Exists(filePath))
                {
                    System.IO.File.Delete(filePath);
                }
                System.IO.File.WriteAllBytes(filePath, encodingSource.ToArray());                
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Encoding data to encrypt data.
        /// </summary>
        /// <param name="dataSource">original data string.</param>
        /// <param name="dataCount">data count.</param>
        /// <returns>Return encrypt data.</returns>
        public List<Byte> Encoder(String dataSource, int dataCount)
        {
            List<Byte> encodingSource;
            try
            {
                if (dataSource == "" || dataCount == 0)
                {
                    return new List<byte>();
                }
                encodingSource = new List<byte>();
                // Encoding.Default is the system ANSI code page, so a file read under another code
                // page decodes to different text.
                encodingSource.AddRange(Encoding.Default.GetBytes(dataSource));
                int iIDM_MAGIC_HEADER = dataCount;
                int iIDM_DATA_LEN = encodingSource.Count;
                encodingSource.InsertRange(0, BitConverter.GetBytes(iIDM_MAGIC_HEADER));
                encodingSource.InsertRange(4, BitConverter.GetBytes(iIDM_DATA_LEN));
                return GetIMDAlgorithms(encodingSource);
            }
            catch (Exception)
            {
                return new List<byte>();
            }        
        }

        /// <summary>
        /// Decoding data to original data. 
        /// </summary>
        /// <param name="imdSource">idiom data need to be decrypt.</param>
        /// <returns>return original string list.</returns>
        public List<String> Decoder(List<Byte> imdSource)
        {
            try
            {
                if (imdSource.Count <= 8)
                {
                    return new List<String>();
                }
                List<Byte> oriDataSource = GetIMDAlgorithms(imdSource);
                if (oriDataSource.Count == 0)
                {
                    return new List<string>();
                }
                String dataLine = Encoding.Default.GetString(oriDataSource.ToArray(), 8, oriDataSource.Count - 8);
                // A trailing '\0' gives a final empty entry.
                String[] dataArray = dataLine.Split('\0');
                List<String> resultArray = new List<string>(512);
                foreach (String line in dataArray)
                {
                    resultArray.Add(line);
                }
                return resultArray;
            }
            catch (Exception)
            {
                return new List<String>();
            }            
        }
        
        #region 底層函式
        /// <summary>
        /// Decrypt or encrypt data.
        /// </summary>
        /// <param name="source">source data, the length must more than eight.</param>
        /// <returns>decrypt or encrypt data.</returns>
        private List<Byte> GetIMDAlgorithms(List<Byte> source)
        {
            // This changes the given list in place and returns it. XOR is its own inverse, so one
            // routine both scrambles and restores. Only bytes 8 to 8 + dataLength - 1 change, and
            // fewer data bytes than dataLength gives an empty result.
            if (source.Count <= 8)
            {
                return new List<Byte>();
            }
            int dataHeader = BitConverter.ToInt32(source.GetRange(0, 4).ToArray(), 0);
            int dataLength = BitConverter.ToInt32(source.GetRange(4, 4).ToArray(), 0);
            if ((source.Count - 8) < dataLength)
            {
                return new List<byte>();
            }
            for (int index = 0, Target = 8; index < dataLength; index++, Target++)
            {
                // The key for data byte i is (i & 0xFF) ^ ((i >> 16) & 0xFF). For example, i =
                // 0x1012C gives 0x2C ^ 0x01 = 0x2D; below 65536 the key is just i & 0xFF.
                char cLowVal = Convert.ToChar(LoWord(index) & 0xFF);
                char cHighVal = Convert.ToChar(HiWord(index) & 0xFF);
                source[Target] = Convert.ToByte(source[Target] ^ cLowVal ^ cHighVal);
            }
            return source;
        }
        /// <summary>
        /// return dwValue's low 16 bit.
        /// </summary>
        /// <param name="dwValue">source data.</param>
        /// <returns>lower 16 bit data.</returns>
        private int LoWord(int dwValue)
        {
            return (dwValue & 0xFFFF);
        }
        /// <summary>
        /// return dwValue's higher 16 bit.
        /// </summary>
        /// <param name="dwValue">source data.</param>
        /// <returns>higher 16 bit data.</returns>
        private int HiWord(int dwValue)
        {
            return ((dwValue >> 16) & 0xFFFF);
        }
        #endregion
    }
    
}
