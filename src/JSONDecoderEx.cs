/*
 * Extracts values from JSON text by scanning characters, without building a full parse tree, in
 * two independent modes. Decode first walks the text to learn every key that holds a plain value
 * and the dotted path of object keys around each occurrence. It then finds each occurrence of that
 * key and stores the n-th value as record n. GetString, GetInteger and the other single-argument
 * getters read the record at a 1-based cursor that MoveNext advances until EOF, while the
 * overloads taking a path pick the value whose occurrence carries that path. DecodeWithFields
 * needs AddField calls first and builds cRecordObject rows, read through RecordCount and
 * get_GetRecord.
 */
using System;
using System.Collections;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace EFTConnectV3;

public class JSONDecoderEx
{
    /// <summary>
    /// Holds everything learned about one key: its values in text order, where value n is record n,
    /// and in the same order the enclosing path at each occurrence. Index i of both arrays
    /// therefore describes the same occurrence.
    /// </summary>
    private class cValueStruct
    {
        /// <summary>
        /// A mutable counter kept in the hashtable, so AddObjectString can increment it in place.
        /// </summary>
        private class cCount
        {
            public int m_iCount;
        }

        /// <summary>
        /// The key as spelled at its first sighting. Decode's second pass searches for it without
        /// regard to case.
        /// </summary>
        public string m_szFieldName;

        private string[] m_arrValues;

        private string[] m_arrObjectFields;

        /// <summary>
        /// Number of paths stored in m_arrObjectFields, exposed through ObjectCount.
        /// </summary>
        private int m_iObjects;

        /// <summary>
        /// Maps a path string to its occurrence counter, which is used to number repeated paths.
        /// </summary>
        private Hashtable m_objFields = new Hashtable();

        public int ObjectCount => m_iObjects;

        public cValueStruct(string szFieldName)
        {
            m_szFieldName = szFieldName;
        }

        /// <summary>
        /// Grows the array to exactly iRecNo slots and stores the value in the last one, so calls
        /// must come with rising record numbers starting at 1. Record numbers passed over leave
        /// null slots. For example, calls with 1, 2 and 3 give a three-slot array.
        /// </summary>
        public void AddValue(int iRecNo, string szVal)
        {
            if (m_arrValues == null)
            {
                m_arrValues = new string[iRecNo];
            }
            else
            {
                Array.Resize(ref m_arrValues, iRecNo);
            }

            m_arrValues[iRecNo - 1] = szVal;
        }

        /// <summary>
        /// Appends the path for the key's next occurrence, numbering repeats of the same path so
        /// each entry can be asked for separately.
        /// </summary>
        public void AddObjectString(string szVal)
        {
            cCount objCount;
            if (m_objFields.ContainsKey(szVal))
            {
                objCount = (cCount)m_objFields[szVal];
            }
            else
            {
                objCount = new cCount();
                m_objFields.Add(szVal, objCount);
            }

            objCount.m_iCount++;
            // Duplicate path: the first stored match gets ".1" (count 2 minus 1) and the new one
            // gets ".2". For example "items" and "items" become "items.1" and "items.2", and a
            // third "items" becomes "items.3".
            if (m_iObjects > 0)
            {
                // Only an entry still equal to the bare path is renamed. After the second call no
                // such entry is left, so later repeats only add a new numbered entry.
                for (int i = 0; i < m_arrObjectFields.Length; i++)
                {
                    if (m_arrObjectFields[i].ToLower() == szVal.ToLower())
                    {
                        m_arrObjectFields[i] = m_arrObjectFields[i] + "." + (objCount.m_iCount - 1);
                        break;
                    }
                }
            }

            if (objCount.m_iCount > 1)
            {
                szVal = szVal + "." + objCount.m_iCount;
            }

            if (m_iObjects == 0)
            {
                m_arrObjectFields = new string[m_iObjects + 1];
            }
            else
            {
                Array.Resize(ref m_arrObjectFields, m_iObjects + 1);
            }

            m_arrObjectFields[m_iObjects] = szVal;
            m_iObjects++;
        }

        /// <summary>
        /// Record numbers are 1-based, and a number beyond the stored values gives an empty string.
        /// </summary>
        public string get_GetValue(int iRecNo)
        {
            if (m_arrValues != null)
            {
                if (m_arrValues.Length >= iRecNo)
                {
                    return m_arrValues[iRecNo - 1];
                }

                return string.Empty;
            }

            return string.Empty;
        }

        /// <summary>
        /// Finds the first stored path equal to szObject, ignoring case, and returns the value at
        /// the same index, so path index 0 pairs with record 1. With no match, or fewer values than
        /// that index needs, the result is empty.
        /// </summary>
        public string get_GetValue(string szField, string szObject)
        {
            if (m_arrObjectFields != null)
            {
                int iIndex = 0;
                int iFound = -1;
                foreach (string szObjectField in m_arrObjectFields)
                {
                    if (szObjectField != null && szObjectField.ToLower() == szObject.ToLower())
                    {
                        iFound = iIndex;
                        break;
                    }

                    iIndex++;
                }

                if (iFound > -1 && m_arrValues != null && m_arrValues.Length > iFound)
                {
                    return m_arrValues[iFound];
                }
            }

            return string.Empty;
        }
    }

    /// <summary>
    /// One row built by DecodeWithFields. Field values are keyed by lowercased name, so lookups
    /// ignore case and a repeated field keeps only its last value.
    /// </summary>
    public class cRecordObject
    {
        private class cDataObject
        {
            public string m_szField;

            public string m_szData;
        }

        private Hashtable m_arrData = new Hashtable();

        public void AddData(string szField, string szVal)
        {
            cDataObject objData;
            if (!m_arrData.ContainsKey(szField.ToLower()))
            {
                objData = new cDataObject();
                objData.m_szField = szField;
                m_arrData.Add(szField.ToLower(), objData);
            }
            else
            {
                objData = (cDataObject)m_arrData[szField.ToLower()];
            }

            objData.m_szData = szVal;
        }

        /// <summary>
        /// Missing fields and text that does not convert both give 0.
        /// </summary>
        public double get_GetDouble(string szField)
        {
            cDataObject objData = null;
            double result = 0.0;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                objData = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (objData != null)
            {
                try
                {
                    result = Conversions.ToDouble(objData.m_szData);
                }
                catch (Exception)
                {
                    result = 0.0;
                }
            }

            return result;
        }

        public int get_GetInt(string szField)
        {
            cDataObject objData = null;
            int result = 0;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                objData = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (objData != null)
            {
                try
                {
                    result = Conversions.ToInteger(objData.m_szData);
                }
                catch (Exception)
                {
                    result = 0;
                }
            }

            return result;
        }

        /// <summary>
        /// Missing fields give an empty string. A stored value is returned as captured, without its
        /// surrounding quotes.
        /// </summary>
        public string get_GetString(string szField)
        {
            cDataObject objData = null;
            string result = string.Empty;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                objData = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (objData != null)
            {
                try
                {
                    result = objData.m_szData;
                }
                catch (Exception)
                {
                    result = string.Empty;
                }
            }

            return result;
        }
    }

    /// <summary>
    /// The raw JSON text. Both decoders read it, and only the constructor sets it.
    /// </summary>
    private string m_szJSONString;

    /// <summary>
    /// A 1-based cursor used by the single-argument getters. Decode sets it to 1 and MoveNext
    /// advances it.
    /// </summary>
    private int m_iRecNo;

    /// <summary>
    /// The highest occurrence count reached by any key, which is the number of records EOF allows.
    /// </summary>
    private int m_iMaxRecPos;

    /// <summary>
    /// Rows built by DecodeWithFields, grown by one each time the first field reappears.
    /// </summary>
    private cRecordObject[] m_arrRecords;

    /// <summary>
    /// Index of the row currently receiving values in DecodeWithFields.
    /// </summary>
    private int m_iRecPos;

    /// <summary>
    /// Maps a lowercased key name to its cValueStruct. Decode fills it.
    /// </summary>
    private Hashtable m_arrValues = new Hashtable();
    /// <summary>
    /// Lowercased names that DecodeWithFields captures. Entry 0 marks the start of a row.
    /// </summary>
    private ArrayList m_arrFields = new ArrayList();

    public JSONDecoderEx(string szJSONString)
    {
        m_szJSONString = szJSONString;
    }

    /// <summary>
    /// True only for "true" or "1", in any case, at the current record. A missing key, any other
    /// text or a lookup error gives false.
    /// </summary>
    public bool GetBoolean(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            string szValue;
            try
            {
                szValue = objField.get_GetValue(m_iRecNo);
            }
            catch (Exception)
            {
                szValue = string.Empty;
            }

            if (szValue != null && szValue.ToLower() == "true")
            {
                return true;
            }

            if (szValue != null && szValue.ToLower() == "1")
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Reads the current record. The unquoted JSON token null becomes an empty string, and a record
    /// past the key's own values also gives empty.
    /// </summary>
    public string GetString(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            string szValue = ((cValueStruct)m_arrValues[szField.ToLower()]).get_GetValue(m_iRecNo);
            if (szValue == "null")
            {
                szValue = string.Empty;
            }

            return szValue;
        }

        return string.Empty;
    }

    /// <summary>
    /// Number of occurrences recorded for the key, each with its path, or 0 for an unknown key.
    /// </summary>
    public int get_MaxObjects(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            return ((cValueStruct)m_arrValues[szField.ToLower()]).ObjectCount;
        }

        return 0;
    }

    /// <summary>
    /// Looks up by enclosing path rather than by cursor. For example, after Decode of
    /// {"list":[{"x":1},{"x":2}]}, "x" has paths "list.1" and "list.2", and GetString("x",
    /// "list.2") returns "2".
    /// </summary>
    public string GetString(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            return ((cValueStruct)m_arrValues[szField.ToLower()]).get_GetValue(szField, szObject);
        }

        return string.Empty;
    }

    /// <summary>
    /// Empty values give default(DateTime). The first branch handles the escaped \/Date(...)\/ form
    /// as it is stored raw from the text. Anything else is read as a date and a time separated by
    /// one space.
    /// </summary>
    public DateTime GetDate(string szField)
    {
        string szValue = GetString(szField);
        DateTime result = default(DateTime);
        if (szValue.Length <= 0)
        {
            return result;
        }

        if (szValue.StartsWith("\\/Date(", StringComparison.Ordinal))
        {
            string szDate = szValue.Replace("\\/Date(", string.Empty);
            szDate = szDate.Replace(")\\/", string.Empty);
            // The offset is the last '+' or '-'; a '-' at the start belongs to the milliseconds.
            int iOffsetPos = szDate.LastIndexOfAny(new char[] { '+', '-' });
            long lMilliseconds;
            int iOffsetHours = 0;
            int iOffsetMinutes = 0;
            // For example "\/Date(86400000+0130)\/" gives 1970-01-02 01:30 and "-0130" gives
            // 1970-01-01 22:30: the offset is added to the time with its sign.
            result = new DateTime(1970, 1, 1);
            if (iOffsetPos > 0)
            {
                // Everything before the sign is the millisecond count. Mid's third argument is a
                // length, and the sign's 0-based index equals the number of characters before it.
                lMilliseconds = Conversions.ToLong(Strings.Mid(szDate, 1, iOffsetPos));
                // The offset is left-padded to four digits, so "+130" becomes "0130".
                string szOffset = Strings.Mid(szDate, iOffsetPos + "+".Length + 1).PadLeft("0000".Length, '0');
                iOffsetHours = Conversions.ToInteger(Strings.Mid(szOffset, 1, "00".Length));
                iOffsetMinutes = Conversions.ToInteger(Strings.Mid(szOffset, "00".Length + 1, "00".Length));
                if (szDate[iOffsetPos] == '-')
                {
                    iOffsetHours = -iOffsetHours;
                    iOffsetMinutes = -iOffsetMinutes;
                }
            }
            else
            {
                lMilliseconds = Conversions.ToLong(szDate);
            }

            result = result.AddMilliseconds(lMilliseconds);
            result = result.AddHours(iOffsetHours);
            result = result.AddMinutes(iOffsetMinutes);
            return result;
        }

        // In this fallback form the date is split on '-' and the time on ':', and each must have
        // exactly three parts. A failed conversion keeps the parts parsed before it and leaves the
        // rest at 0. A year, month or day left at 0 makes the constructor throw, which returns
        // default(DateTime), while a bad time only leaves later time parts at 0.
        int iYear = 0;
        int iMonth = 0;
        int iDay = 0;
        int iHour = 0;
        int iMinute = 0;
        int iSecond = 0;
        // Text without exactly one space leaves every part at 0, which also ends in
        // default(DateTime).
        string[] arrParts = szValue.Split(' ');
        if (arrParts.Length == 2 && arrParts[0] != null)
        {
            string[] arrDate = arrParts[0].Split('-');
            if (arrDate.Length == 3)
            {
                try
                {
                    iYear = Conversions.ToInteger(arrDate[0]);
                    iMonth = Conversions.ToInteger(arrDate[1]);
                    iDay = Conversions.ToInteger(arrDate[2]);
                }
                catch (Exception)
                {
                }
            }

            if (arrParts[1] != null)
            {
                string[] arrTime = arrParts[1].Split(':');
                if (arrTime.Length == 3)
                {
                    try
                    {
                        iHour = Conversions.ToInteger(arrTime[0]);
                        iMinute = Conversions.ToInteger(arrTime[1]);
                        iSecond = Conversions.ToInteger(arrTime[2]);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        try
        {
            result = new DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond);
        }
        catch (Exception)
        {
        }

        return result;
    }

    /// <summary>
    /// Gives 0 for a missing key or a current-record value that does not convert.
    /// </summary>
    public double GetDouble(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            double result = 0.0;
            try
            {
                result = Conversions.ToDouble(objField.get_GetValue(m_iRecNo));
            }
            catch (Exception)
            {
                result = 0.0;
            }

            return result;
        }

        return 0.0;
    }

    /// <summary>
    /// Same rules as GetDouble, but converted to a 64-bit integer.
    /// </summary>
    public long GetLong(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            long result = 0L;
            try
            {
                result = Conversions.ToLong(objField.get_GetValue(m_iRecNo));
            }
            catch (Exception)
            {
                result = 0L;
            }

            return result;
        }

        return 0L;
    }

    /// <summary>
    /// Path-based form of GetLong. An unknown key, an unknown path or an unconvertible value gives
    /// 0.
    /// </summary>
    public long GetLong(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            long result = 0L;
            try
            {
                result = Conversions.ToLong(objField.get_GetValue(szField, szObject));
            }
            catch (Exception)
            {
                result = 0L;
            }

            return result;
        }

        return 0L;
    }

    /// <summary>
    /// Quotes and surrounding spaces are removed before converting, and an empty result gives 0
    /// without trying.
    /// </summary>
    public double GetDouble(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            double result = 0.0;
            string szValue = objField.get_GetValue(szField, szObject);
            if (szValue != null)
            {
                szValue = szValue.Replace("\"", "");
                szValue = Strings.Trim(szValue);
            }

            if (szValue.Length > 0)
            {
                try
                {
                    result = Conversions.ToDouble(szValue);
                }
                catch (Exception)
                {
                    result = 0.0;
                }
            }

            return result;
        }

        return 0.0;
    }

    /// <summary>
    /// Integer at the current record, or 0 when the key is missing or the value does not convert.
    /// </summary>
    public int GetInteger(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct objField = (cValueStruct)m_arrValues[szField.ToLower()];
            int result = 0;
            try
            {
                result = Conversions.ToInteger(objField.get_GetValue(m_iRecNo));
            }
            catch (Exception)
            {
                result = 0;
            }

            return result;
        }

        return 0;
    }

    /// <summary>
    /// Becomes true once MoveNext passes the last record. Right after a Decode that found no
    /// values, 1 &gt; 0, so it is already true.
    /// </summary>
    public bool EOF
    {
        get
        {
            if (m_iRecNo > m_iMaxRecPos)
            {
                return true;
            }

            return false;
        }
    }

    /// <summary>
    /// Stops at one past the last record, so further calls leave EOF true.
    /// </summary>
    public void MoveNext()
    {
        if (m_iRecNo <= m_iMaxRecPos)
        {
            m_iRecNo++;
        }
    }

    /// <summary>
    /// Must be called before DecodeWithFields, and the first field added becomes the row marker.
    /// </summary>
    public void AddField(string szField)
    {
        m_arrFields.Add(szField.ToLower());
    }

    public int RecordCount
    {
        get
        {
            int result = 0;
            if (m_arrRecords != null)
            {
                result = m_arrRecords.Length;
            }

            return result;
        }
    }

    /// <summary>
    /// Returns null when nothing was decoded or iPos lies outside 0 to RecordCount-1.
    /// </summary>
    public cRecordObject get_GetRecord(int iPos)
    {
        cRecordObject result = null;
        if (m_arrRecords != null)
        {
            try
            {
                result = m_arrRecords[iPos];
            }
            catch (Exception)
            {
            }
        }

        return result;
    }

    /// <summary>
    /// Returns without work when no fields were added or the text is empty. Records are appended to
    /// any earlier ones, so calling it again adds rows after them.
    /// </summary>
    public void DecodeWithFields()
    {
        if (m_arrFields.Count <= 0 || m_szJSONString == null || m_szJSONString.Length <= 0)
        {
            return;
        }

        string szScanned = string.Empty;
        string szKey = string.Empty;
        int iQuotePos = -1;
        // i is a 1-based position for Strings.Mid. szScanned collects the characters since the
        // last key and is tested for a closing quote followed by a colon.
        for (int i = 1; i < m_szJSONString.Length; i++)
        {
            char c = Conversions.ToChar(Strings.Mid(m_szJSONString, i, 1));
            szScanned = szScanned + c;
            if (!szScanned.EndsWith("\":"))
            {
                continue;
            }

            iQuotePos = 0;
            // Drops the closing quote and the colon, so the last quote left opens the key. For
            // example, a scan of ,{"id": leaves ,{"id, and the key is id.
            string szBeforeColon = Strings.Mid(szScanned, 1, szScanned.Length - 2);
            for (int j = szBeforeColon.Length - 1; j >= 0; j--)
            {
                if (szBeforeColon[j] == '"')
                {
                    iQuotePos = j + 1;
                    break;
                }
            }

            // With no quote before the colon, no key name can be taken, and the text is passed
            // over.
            if (iQuotePos > 0)
            {
                iQuotePos++;
                // Passing i as the length simply takes the rest of szBeforeColon, which is the key
                // name between the quotes.
                szKey = Strings.Mid(szBeforeColon, iQuotePos, i);
                if (m_arrFields.Contains(szKey.ToLower()))
                {
                    // The first added field opens a new row. Other wanted fields found before any
                    // row exists are ignored.
                    if ((string)m_arrFields[0] == szKey.ToLower())
                    {
                        if (m_arrRecords == null)
                        {
                            m_iRecPos = 0;
                        }
                        else
                        {
                            m_iRecPos = m_arrRecords.Length;
                        }

                        Array.Resize(ref m_arrRecords, m_iRecPos + 1);
                        m_arrRecords[m_iRecPos] = new cRecordObject();
                    }

                    if (m_arrRecords != null)
                    {
                        // Moves past the colon and any spaces, so i then marks the first value
                        // character.
                        i++;
                        while (i < m_szJSONString.Length && Strings.Mid(m_szJSONString, i, 1) == " ")
                        {
                            i++;
                        }

                        int iValueStart = i;
                        int iValueEnd = -1;
                        int iCharsRead = 0;
                        // Skips leading spaces and delimiters such as an opening quote, then
                        // reads until the next comma, quote or '}'. A string value therefore ends
                        // at its first comma, and nested objects or arrays are not understood.
                        while (i < m_szJSONString.Length)
                        {
                            c = Conversions.ToChar(Strings.Mid(m_szJSONString, i, 1));
                            if (c == ',')
                            {
                                iValueEnd = i;
                            }

                            if (c == '"')
                            {
                                iValueEnd = i;
                            }

                            if (c == '}')
                            {
                                iValueEnd = i;
                            }

                            // A delimiter met before any character is read, such as an opening
                            // quote, moves the start past it, and one met after characters ends
                            // the value. For example, "id": "ab", gives ab, and "s":"" gives an
                            // empty value because the closing quote follows the opening one at
                            // once.
                            if (iValueEnd != -1)
                            {
                                if (iCharsRead > 0)
                                {
                                    break;
                                }

                                iValueStart = i + 1;
                                iValueEnd = -1;
                            }

                            i++;
                            iCharsRead++;
                        }

                        int iValueLength = iValueEnd - iValueStart;
                        string szValue;
                        if (iValueLength > 0)
                        {
                            szValue = Strings.Mid(m_szJSONString, iValueStart, iValueLength);
                        }
                        else
                        {
                            szValue = string.Empty;
                        }

                        // A field repeated inside one row overwrites its earlier value.
                        m_arrRecords[m_iRecPos].AddData(szKey, szValue);
                    }
                }
            }

            // Cleared after every key, so the backward quote search only sees text since the
            // previous key.
            szScanned = string.Empty;
        }
    }

    /// <summary>
    /// Rebuilds all key data and resets the cursor to record 1. Returns true when at least one key
    /// holding a plain value was found.
    /// </summary>
    public bool Decode()
    {
        m_arrValues.Clear();
        char cPrev = '\0';
        int iPos = 0;
        string szPath = string.Empty;
        m_iMaxRecPos = 0;
        m_iRecNo = 1;
        int iValueStart = 0;
        int iLength = 0;
        string szSearch = string.Empty;
        int iFoundPos = 0;
        int iScanFrom = 0;
        cValueStruct objField = null;
        for (int i = 0; i < m_szJSONString.Length; i++)
        {
            char cThis = m_szJSONString[i];
            // A closing bracket ends an array of objects, so the last path segment is dropped. The
            // dot search starts at Length-2, and a path without a dot becomes empty.
            if (cThis == ']')
            {
                int iDot = -1;
                for (int j = szPath.Length - 2; j >= 0; j--)
                {
                    if (szPath[j] == '.')
                    {
                        iDot = j;
                        break;
                    }
                }

                if (iDot > -1)
                {
                    szPath = Strings.Mid(szPath, 1, iDot);
                }
                else
                {
                    szPath = string.Empty;
                }
            }

            // A colon right after a quote marks the end of a key. iPos is the position of the
            // colon.
            if (cThis == ':' && cPrev == '"')
            {
                // Looks past spaces after the colon. A '{', or a '[' followed directly by '{',
                // means the key opens an object or an array of objects and becomes a path segment;
                // anything else is a plain value.
                iScanFrom = iPos + 1;
                bool bOpensObject = false;
                for (int j = iScanFrom; j <= m_szJSONString.Length - 1; j++)
                {
                    if (m_szJSONString[j] == '{' || m_szJSONString[j] == '[')
                    {
                        if (m_szJSONString[j] == '[' && m_szJSONString[j + 1] != '{')
                        {
                            break;
                        }

                        bOpensObject = true;
                        break;
                    }

                    if (m_szJSONString[j] != ' ')
                    {
                        break;
                    }
                }

                iFoundPos = -1;
                // Scans backward from before the key's closing quote to its opening quote. At top
                // level it stops there. Inside a path it keeps going over commas and spaces, and a
                // '}' found that way means the previous object has closed, so one path segment is
                // dropped.
                iScanFrom = iPos - 2;
                bool bKeyStartFound = false;
                if (iScanFrom > 0)
                {
                    for (int k = iScanFrom; k >= 0; k--)
                    {
                        if (!bKeyStartFound)
                        {
                            if (m_szJSONString[k] == '"')
                            {
                                iFoundPos = k;
                                if (szPath.Length == 0)
                                {
                                    break;
                                }

                                bKeyStartFound = true;
                            }

                            continue;
                        }

                        if (m_szJSONString[k] == '}')
                        {
                            int iDot = -1;
                            for (int j = szPath.Length - 2; j >= 0; j--)
                            {
                                if (szPath[j] == '.')
                                {
                                    iDot = j;
                                    break;
                                }
                            }

                            if (iDot > -1)
                            {
                                szPath = Strings.Mid(szPath, 1, iDot);
                                break;
                            }

                            szPath = string.Empty;
                            break;
                        }

                        if (m_szJSONString[k] != ',' && m_szJSONString[k] != ' ')
                        {
                            break;
                        }
                    }
                }

                if (iFoundPos > -1)
                {
                    // The key text lies between the quotes, with iFoundPos at the opening quote
                    // and iPos at the colon. For {"ab":1}, the quote at 1 and the colon at 5 give
                    // a length of 2 and a Mid start at 1-based 3, which is ab.
                    iLength = iPos - (iFoundPos + 1 + 1);
                    string szKey = Strings.Mid(m_szJSONString, iFoundPos + 1 + 1, iLength);
                    // Object keys extend the dotted path, so in {"a":{"b":{"c":1}}} the key c sees
                    // the path a.b. Plain keys are registered once by lowercased name and record
                    // the current path for this occurrence.
                    if (bOpensObject)
                    {
                        if (szPath.Length > 0)
                        {
                            szPath += ".";
                        }

                        szPath += szKey;
                    }
                    else
                    {
                        cValueStruct objKeyField;
                        if (!m_arrValues.ContainsKey(szKey.ToLower()))
                        {
                            objKeyField = new cValueStruct(szKey);
                            m_arrValues.Add(szKey.ToLower(), objKeyField);
                        }
                        else
                        {
                            objKeyField = (cValueStruct)m_arrValues[szKey.ToLower()];
                        }

                        objKeyField.AddObjectString(szPath);
                    }
                }
            }

            cPrev = cThis;
            iPos++;
        }

        // In the second pass, every case-insensitive match of "key": in the text, whatever its
        // path, is read in text order as record 1, 2 and so on.
        foreach (DictionaryEntry objEntry in m_arrValues)
        {
            objField = (cValueStruct)objEntry.Value;
            szSearch = "\"" + objField.m_szFieldName + "\":";
            iScanFrom = 0;
            int iRecNo = 0;
            while (true)
            {
                iPos = m_szJSONString.IndexOf(szSearch, iScanFrom, StringComparison.CurrentCultureIgnoreCase);
                if (iPos <= -1)
                {
                    break;
                }

                // Searching resumes one past the match. iRecNo counts matches even when no value
                // is stored, which keeps record numbers aligned with occurrences.
                iScanFrom = iPos + 1;
                iRecNo++;
                // Spaces after the colon are skipped. cFirst is the first character of the value.
                iValueStart = iPos + szSearch.Length;
                while (m_szJSONString[iValueStart] == ' ')
                {
                    iValueStart++;
                }

                char cFirst = m_szJSONString[iValueStart];
                // The opening quote or bracket is stepped over. Together with these iLength
                // starting values and the Mid call below, this yields the value without its
                // delimiters.
                switch (cFirst)
                {
                    case '"':
                        iValueStart++;
                        iLength = 0;
                        break;
                    case '[':
                        iValueStart++;
                        iLength = 1;
                        break;
                    default:
                        iLength = 1;
                        break;
                }

                iFoundPos = -1;
                bool bEndAllowed;
                // Commas and '}' end a plain value at once and end a quoted value only after a
                // quote has been seen. They never end an array, so [1,2] is stored as 1,2.
                switch (cFirst)
                {
                    case '"':
                        bEndAllowed = false;
                        break;
                    case '[':
                        bEndAllowed = false;
                        break;
                    default:
                        bEndAllowed = true;
                        break;
                }

                // Quoted values end at the first comma or '}' after the closing quote, and arrays
                // end at the first ']', whatever quoted elements they hold. A value that runs to
                // the end of the text indexes past the end and throws.
                for (int l = iValueStart; l <= m_szJSONString.Length; l++)
                {
                    if (m_szJSONString[l] == '"' && cFirst != '[')
                    {
                        bEndAllowed = true;
                    }

                    if (m_szJSONString[l] == ',' && bEndAllowed)
                    {
                        iFoundPos = l;
                        break;
                    }

                    if (m_szJSONString[l] == '}' && bEndAllowed)
                    {
                        iFoundPos = l;
                        break;
                    }

                    if (m_szJSONString[l] == ']' && cFirst == '[')
                    {
                        iFoundPos = l;
                        break;
                    }

                    iLength++;
                }

                // If no terminator was found or nothing was counted, this record number is left
                // without a value.
                if (iFoundPos <= -1 || iLength <= 0)
                {
                    continue;
                }

                // For a quoted value the closing quote is left out by taking iLength-1 characters.
                // For example "a":"xy" gives xy.
                string szValue = Strings.Mid(m_szJSONString, iValueStart + 1, iLength - 1);
                objField.AddValue(iRecNo, szValue);
                // EOF and MoveNext use the largest record number any key reached.
                if (iRecNo > m_iMaxRecPos)
                {
                    m_iMaxRecPos = iRecNo;
                }
            }
        }

        if (m_arrValues.Count > 0)
        {
            return true;
        }

        return false;
    }
}
