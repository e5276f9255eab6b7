/*
 * Loads idiom lines from an encoded file through IDMFileHandler and indexes them by the character
 * at each of their first four positions, then answers lookups either as one list or cut into
 * pages. The calls go in order: LoadIdiomData, then CacheDictionary with its result, then
 * SearchCacheDictionary; searches made before caching return empty lists. Dispose sets both fields
 * to null, so any later call throws NullReferenceException.
 */
using System;
using System.Collections.Generic;

namespace FenviVex
{
    public class IdiomController : IDisposable
    {
        /// <summary>
        /// Only the first four characters of each idiom are indexed; later characters cannot be
        /// searched.
        /// </summary>
        private const int MAX_CACHE_WORD_LENGTH = 4;
        private IDMFileHandler m_imdHandler;
        /// <summary>
        /// Maps a 1-based position to a dictionary from the character at that position to its
        /// result list; each list's first entry is a title line, not an idiom.
        /// </summary>
        Dictionary<int, Dictionary<String, List<string>>> m_CacheDictionary;

        /// <summary>
        /// Initial idiom contoller's environment.
        /// </summary>
        public IdiomController()
        {
            m_imdHandler = new IDMFileHandler();
            m_CacheDictionary = new Dictionary<int,Dictionary<string,List<string>>>(MAX_CACHE_WORD_LENGTH);
        }

        /// <summary>
        /// Load idiom data.
        /// </summary>
        /// <param name="filePath">Idiom file path.</param>
        /// <returns>Idiom data.</returns>
        public List<String> LoadIdiomData(String filePath)
        {
            /// *****************僅須管理器載入例外錯誤的輸入(檔名不存在)**************
            if (System.IO.File.Exists(filePath) == false)
            {
                return new List<string>();
            }/// ***********************************************************************
            List<String> loadDataList = m_imdHandler.LoadIMDFile(filePath);
            return loadDataList;
        }

        /// <summary>
        /// Cache dictionary before searching operation.
        /// </summary>
        /// <param name="cacheSource">idioms dictionary from file.</param>
        /// <returns>if cache success return true, otherwise return false.</returns>
        public Boolean CacheDictionary(List<String> cacheSource)
        {
            // A null source throws here rather than returning false.
            if (cacheSource.Count == 0)
            {
                return false;
            }
            foreach (String line in cacheSource)
            {
                // The cache is never cleared, so a second call with the same lines adds each idiom
                // again to every list it already appears in.
                for (int index = 1; index <= MAX_CACHE_WORD_LENGTH; index++)
                {
                    Dictionary<String, List<String>> dictionary;
                    // Lines shorter than four characters are indexed only at the positions they
                    // have; for example "一二" goes under positions 1 and 2.
                    if (line.Length <= (index - 1))
                    {
                        break;
                    }
                    // Takes one UTF-16 char, so each key is a single char.
                    String chineseChar = line.Substring(index - 1, 1);
                    if (m_CacheDictionary.TryGetValue(index, out dictionary) == false)
                    {
                        dictionary = new Dictionary<String, List<String>>(500);
                    }
                    List<String> charLine;
                    if (dictionary.TryGetValue(chineseChar, out charLine) == false)
                    {
                        charLine = new List<String>();
                        // The title is inserted only when the list is created, so it always stays
                        // at index 0, ahead of every idiom.
                        charLine.Insert(0, "第" + index.ToString() + "字為:" + chineseChar);
                    }
                    charLine.Add(line);
                    dictionary[chineseChar] = charLine;
                    m_CacheDictionary[index] = dictionary;
                }
            }
            return true;
        }

        /// <summary>
        /// Search data in cahce dictionary.
        /// </summary>
        /// <param name="searchSingleWord">single Chinese character.</param>
        /// <param name="searchPos">search position of single Chinese character.</param>
        /// <returns>a list of idioms found.</returns>
        public List<String> SearchCacheDictionary(String searchSingleWord, int searchPos)
        {
            // Positions outside 1–4 and strings longer than one character give an empty list.
            if (searchPos > MAX_CACHE_WORD_LENGTH || searchPos <= 0 || searchSingleWord.Length > 1)
            {
                return new List<String>();
            }
            Dictionary<String, List<String>> dictionary;
            List<String> arrayList;
            if (m_CacheDictionary.TryGetValue(searchPos, out dictionary) == false)
            {
                return new List<String>();
            }
            else
            {
                if (dictionary.TryGetValue(searchSingleWord, out arrayList) == false)
                {
                    return new List<String>();
                }
            }
            // Returns the cached list itself, title included, so changes made by the caller alter
            // the cache.
            return arrayList;
        }

        /// <summary>
        /// Search data in cahce dictionary.
        /// </summary>
        /// <param name="splitRange">split range number, one and other character length of parameter equal 30,to show the desinged page.</param>
        /// <param name="searchSingleWord">single Chinese character.</param>
        /// <param name="searchPos">search position of single Chinese character.</param>
        /// <returns>a list of idioms found.</returns>
        public List<List<String>> SearchCacheDictionary(int splitRange, String searchSingleWord, int searchPos)
        {
            List<String> arrayList = SearchCacheDictionary(searchSingleWord, searchPos);
            List<List<String>> resultArrayList = new List<List<string>>();
            // A match list of splitRange entries or fewer, title included, gives no pages at all.
            if (arrayList != null && arrayList.Count > 0 && arrayList.Count > splitRange)
            {
                int margin = splitRange;
                int step = 0;
                while (step < arrayList.Count)
                {
                    List<String> sinleStep = new List<string>();
                    int len = 0;
                    if (step != 0)
                    {
                        margin = splitRange;
                        // Each later page takes splitRange idioms, or whatever remains, after one
                        // leading slot.
                        len = (step + splitRange) < arrayList.Count ? splitRange : arrayList.Count - step;
                        //每八行增加一個標題位置
                        if ((resultArrayList.Count % 8) == 0)
                        {
                            // Every eighth page (result counts 8, 16, …) repeats the title from
                            // page 0; the others get an empty placeholder, so every page has
                            // splitRange + 1 rows.
                            sinleStep.Add(resultArrayList[0][0]);
                        }
                        else
                        {
                            sinleStep.Add("");
                        }
                    }
                    else
                    {
                        // The first page takes splitRange + 1 entries because its first entry is
                        // the title. For example, with splitRange 3 and 8 entries: page 0 holds
                        // entries 0–3, page 1 holds "" and entries 4–6, and page 2 holds "" and
                        // entry 7.
                        margin = splitRange + 1;
                        len = ((step + splitRange + 1) < arrayList.Count) ? (splitRange + 1) : arrayList.Count - step;
                    }
                    sinleStep.AddRange(arrayList.GetRange(step, len).ToArray());
                    resultArrayList.Add(sinleStep);
                    step += margin;
                }
            }
            return resultArrayList;
        }

        /// <summary>
        /// Dispose internal variable dictionary m_CacheDictionary.
        /// </summary>
        public void Dispose()
        {
            m_CacheDictionary = null;
            m_imdHandler = null;
        }
    }
}
