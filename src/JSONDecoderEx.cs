using System;
using System.Collections;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace EFTConnectV3;

/// <summary>
/// Minimal JSON reader that scans the raw text by character instead of building a tree. Call Decode
/// for flat field lookup by record number or object path, or register fields with AddField and call
/// DecodeWithFields to build records.
/// </summary>
public class JSONDecoderEx
{
    /// <summary>
    /// Holds every occurrence of one field name. Values are indexed by record number starting at 1,
    /// and object paths are stored in the same order as values, so index i in both arrays refers to
    /// the same occurrence.
    /// </summary>
    private class cValueStruct
    {
        private class cCount
        {
            public int m_iCount;
        }

        public string m_szFieldName;

        private string[] m_arrValues;

        private string[] m_arrObjectFields;

        private int m_iObjects;

        private Hashtable m_objFields = new Hashtable();

        public int ObjectCount => m_iObjects;

        public cValueStruct(string szFieldName)
        {
            m_szFieldName = szFieldName;
        }

        /// <summary>
        /// iRecNo is 1-based and is expected to grow by one on each call. The array is resized to
        /// exactly iRecNo, so a smaller iRecNo truncates earlier values.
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
        /// Records the dotted path of the enclosing object for one occurrence of this field.
        /// Repeated paths are made unique by suffixes.
        /// </summary>
        public void AddObjectString(string szVal)
        {
            cCount cCount2;
            if (m_objFields.ContainsKey(szVal))
            {
                cCount2 = (cCount)m_objFields[szVal];
            }
            else
            {
                cCount2 = new cCount();
                m_objFields.Add(szVal, cCount2);
            }

            // The count is per path text, so the second "items" occurrence gives count 2.
            cCount2.m_iCount++;
            // Duplicate path: the first stored match gets ".1" (count 2 minus 1) and the new one
            // gets ".2". For example "items" and "items" become "items.1" and "items.2", and a
            // third "items" becomes "items.3".
            if (m_iObjects > 0)
            {
                for (int i = 0; i < m_arrObjectFields.Length; i++)
                {
                    if (m_arrObjectFields[i].ToLower() == szVal.ToLower())
                    {
                        m_arrObjectFields[i] = m_arrObjectFields[i] + "." + (cCount2.m_iCount - 1);
                        break;
                    }
                }
            }

            if (cCount2.m_iCount > 1)
            {
                szVal = szVal + "." + cCount2.m_iCount;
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
        /// Returns empty text instead of throwing when the record number is past the stored values.
        /// A record number of 0 or less still indexes outside the array.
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
        /// Finds the first occurrence whose path matches szObject, ignoring case, and returns the
        /// value at the same index. szField is not used here.
        /// </summary>
        public string get_GetValue(string szField, string szObject)
        {
            if (m_arrObjectFields != null)
            {
                int num = 0;
                int num2 = -1;
                foreach (string text in m_arrObjectFields)
                {
                    if (text != null && text.ToLower() == szObject.ToLower())
                    {
                        num2 = num;
                        break;
                    }

                    num++;
                }

                if (num2 > -1 && m_arrValues != null && m_arrValues.Length > num2)
                {
                    return m_arrValues[num2];
                }
            }

            return string.Empty;
        }
    }

    /// <summary>
    /// One record built by DecodeWithFields: field name (case-insensitive) to raw text. If a field
    /// repeats within a record, the last value wins.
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
            cDataObject cDataObject2;
            if (!m_arrData.ContainsKey(szField.ToLower()))
            {
                cDataObject2 = new cDataObject();
                cDataObject2.m_szField = szField;
                m_arrData.Add(szField.ToLower(), cDataObject2);
            }
            else
            {
                cDataObject2 = (cDataObject)m_arrData[szField.ToLower()];
            }

            cDataObject2.m_szData = szVal;
        }

        /// <summary>
        /// Missing field or text that does not convert gives 0. A stored 0 cannot be told apart
        /// from a failed conversion.
        /// </summary>
        public double get_GetDouble(string szField)
        {
            cDataObject cDataObject2 = null;
            double result = 0.0;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                cDataObject2 = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (cDataObject2 != null)
            {
                try
                {
                    result = Conversions.ToDouble(cDataObject2.m_szData);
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
            cDataObject cDataObject2 = null;
            int result = 0;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                cDataObject2 = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (cDataObject2 != null)
            {
                try
                {
                    result = Conversions.ToInteger(cDataObject2.m_szData);
                }
                catch (Exception)
                {
                    result = 0;
                }
            }

            return result;
        }

        public string get_GetString(string szField)
        {
            cDataObject cDataObject2 = null;
            string result = string.Empty;
            if (m_arrData.ContainsKey(szField.ToLower()))
            {
                cDataObject2 = (cDataObject)m_arrData[szField.ToLower()];
            }

            if (cDataObject2 != null)
            {
                try
                {
                    result = cDataObject2.m_szData;
                }
                catch (Exception)
                {
                    result = string.Empty;
                }
            }

            return result;
        }
    }

    private string m_szJSONString;

    private int m_iRecNo;

    private int m_iMaxRecPos;

    private cRecordObject[] m_arrRecords;

    private int m_iRecPos;

    private Hashtable m_arrValues = new Hashtable();
    private ArrayList m_arrFields = new ArrayList();

    public JSONDecoderEx(string szJSONString)
    {
        m_szJSONString = szJSONString;
    }

    /// <summary>
    /// Only "true" or "1" (any case) counts as true. Everything else, including a missing field, is
    /// false.
    /// </summary>
    public bool GetBoolean(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            string text;
            try
            {
                text = cValueStruct2.get_GetValue(m_iRecNo);
            }
            catch (Exception)
            {
                text = string.Empty;
            }

            if (text != null && text.ToLower() == "true")
            {
                return true;
            }

            if (text != null && text.ToLower() == "1")
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// A JSON literal null is returned as empty text. Quoted "null" is also stored without quotes,
    /// so it becomes empty as well.
    /// </summary>
    public string GetString(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            string text = ((cValueStruct)m_arrValues[szField.ToLower()]).get_GetValue(m_iRecNo);
            if (text == "null")
            {
                text = string.Empty;
            }

            return text;
        }

        return string.Empty;
    }

    /// <summary>
    /// Counts the occurrences of the field seen in Decode, including ones whose value could not be
    /// extracted.
    /// </summary>
    public int get_MaxObjects(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            return ((cValueStruct)m_arrValues[szField.ToLower()]).ObjectCount;
        }

        return 0;
    }

    public string GetString(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            return ((cValueStruct)m_arrValues[szField.ToLower()]).get_GetValue(szField, szObject);
        }

        return string.Empty;
    }

    /// <summary>
    /// Accepts either the escaped form \/Date(ms+hhmm)\/ or "yyyy-MM-dd HH:mm:ss". Empty text or an
    /// unparsable date gives default(DateTime).
    /// </summary>
    public DateTime GetDate(string szField)
    {
        string text = GetString(szField);
        DateTime result = default(DateTime);
        if (text.Length <= 0)
        {
            return result;
        }

        if (text.StartsWith("\\/Date(", StringComparison.Ordinal))
        {
            string text2 = text.Replace("\\/Date(", string.Empty);
            text2 = text2.Replace(")\\/", string.Empty);
            // The offset is the last '+' or '-'; a '-' at the start belongs to the milliseconds.
            int num = text2.LastIndexOfAny(new char[] { '+', '-' });
            long num2;
            int num3 = 0;
            int num4 = 0;
            // For example "\/Date(86400000+0130)\/" gives 1970-01-02 01:30 and "-0130" gives
            // 1970-01-01 22:30: the offset is added to the time with its sign.
            result = new DateTime(1970, 1, 1);
            if (num > 0)
            {
                num2 = Conversions.ToLong(Strings.Mid(text2, 1, num));
                // The offset is left-padded to four digits, so "+130" becomes "0130".
                string expression = Strings.Mid(text2, num + "+".Length + 1).PadLeft("0000".Length, '0');
                num3 = Conversions.ToInteger(Strings.Mid(expression, 1, "00".Length));
                num4 = Conversions.ToInteger(Strings.Mid(expression, "00".Length + 1, "00".Length));
                if (text2[num] == '-')
                {
                    num3 = -num3;
                    num4 = -num4;
                }
            }
            else
            {
                num2 = Conversions.ToLong(text2);
            }

            result = result.AddMilliseconds(num2);
            result = result.AddHours(num3);
            result = result.AddMinutes(num4);
            return result;
        }

        // Parts that fail to parse stay 0. Year 0 or month 0 then makes the DateTime constructor
        // throw, which leaves the default value.
        int num5 = 0;
        int num6 = 0;
        int num7 = 0;
        int num8 = 0;
        int num9 = 0;
        int num10 = 0;
        string[] array = text.Split(' ');
        if (array.Length == 2 && array[0] != null)
        {
            string[] array2 = array[0].Split('-');
            if (array2.Length == 3)
            {
                try
                {
                    num5 = Conversions.ToInteger(array2[0]);
                    num6 = Conversions.ToInteger(array2[1]);
                    num7 = Conversions.ToInteger(array2[2]);
                }
                catch (Exception)
                {
                }
            }

            if (array[1] != null)
            {
                string[] array3 = array[1].Split(':');
                if (array3.Length == 3)
                {
                    try
                    {
                        num8 = Conversions.ToInteger(array3[0]);
                        num9 = Conversions.ToInteger(array3[1]);
                        num10 = Conversions.ToInteger(array3[2]);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        try
        {
            result = new DateTime(num5, num6, num7, num8, num9, num10);
        }
        catch (Exception)
        {
        }

        return result;
    }

    public double GetDouble(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            double result = 0.0;
            try
            {
                result = Conversions.ToDouble(cValueStruct2.get_GetValue(m_iRecNo));
            }
            catch (Exception)
            {
                result = 0.0;
            }

            return result;
        }

        return 0.0;
    }

    public long GetLong(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            long result = 0L;
            try
            {
                result = Conversions.ToLong(cValueStruct2.get_GetValue(m_iRecNo));
            }
            catch (Exception)
            {
                result = 0L;
            }

            return result;
        }

        return 0L;
    }

    public long GetLong(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            long result = 0L;
            try
            {
                result = Conversions.ToLong(cValueStruct2.get_GetValue(szField, szObject));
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
    /// Quotes and spaces are removed first, so a quoted number such as "\"12.5\"" still converts.
    /// </summary>
    public double GetDouble(string szField, string szObject)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            double result = 0.0;
            string text = cValueStruct2.get_GetValue(szField, szObject);
            if (text != null)
            {
                text = text.Replace("\"", "");
                text = Strings.Trim(text);
            }

            // If the value text is null this throws, because Length is read outside the null
            // check.
            if (text.Length > 0)
            {
                try
                {
                    result = Conversions.ToDouble(text);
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

    public int GetInteger(string szField)
    {
        if (m_arrValues.ContainsKey(szField.ToLower()))
        {
            cValueStruct cValueStruct2 = (cValueStruct)m_arrValues[szField.ToLower()];
            int result = 0;
            try
            {
                result = Conversions.ToInteger(cValueStruct2.get_GetValue(m_iRecNo));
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
    /// True once MoveNext has passed the highest record number Decode saw. Record numbers run from
    /// 1 to m_iMaxRecPos.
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

    public void MoveNext()
    {
        if (m_iRecNo <= m_iMaxRecPos)
        {
            m_iRecNo++;
        }
    }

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
    /// An index outside the range gives null instead of throwing.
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
    /// Scans for each "name": key. The first field passed to AddField marks the start of a new
    /// record, so fields must be added with that one first. Keys found before the first record
    /// starts are skipped.
    /// </summary>
    public void DecodeWithFields()
    {
        if (m_arrFields.Count <= 0 || m_szJSONString == null || m_szJSONString.Length <= 0)
        {
            return;
        }

        string text = string.Empty;
        string text2 = string.Empty;
        int num = -1;
        // The loop starts at 1 because Strings.Mid is 1-based. The last character is never read.
        for (int i = 1; i < m_szJSONString.Length; i++)
        {
            char c = Conversions.ToChar(Strings.Mid(m_szJSONString, i, 1));
            text = text + c;
            if (!text.EndsWith("\":"))
            {
                continue;
            }

            num = 0;
            string text3 = Strings.Mid(text, 1, text.Length - 2);
            for (int num2 = text3.Length - 1; num2 >= 0; num2--)
            {
                if (Conversions.ToString(text3[num2]) == "\"")
                {
                    num = num2 + 1;
                    break;
                }
            }

            if (num > 0)
            {
                num++;
                // Passing i as the length simply takes the rest of text3, which is the key name
                // between the quotes.
                text2 = Strings.Mid(text3, num, i);
                if (m_arrFields.Contains(text2.ToLower()))
                {
                    if (Conversions.ToBoolean(Operators.ConditionalCompareObjectEqual(m_arrFields[0], text2.ToLower(), false)))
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
                        i++;
                        while (i < m_szJSONString.Length && Strings.Mid(m_szJSONString, i, 1) == " ")
                        {
                            i++;
                        }

                        int num3 = i;
                        int num4 = -1;
                        int num5 = 0;
                        // Skips leading spaces and delimiters such as an opening quote, then
                        // reads until the next comma, quote or '}'. A string value therefore ends
                        // at its first comma, and nested objects or arrays are not understood.
                        while (i < m_szJSONString.Length)
                        {
                            c = Conversions.ToChar(Strings.Mid(m_szJSONString, i, 1));
                            if (Conversions.ToString(c) == ",")
                            {
                                num4 = i;
                            }

                            if (Conversions.ToString(c) == "\"")
                            {
                                num4 = i;
                            }

                            if (Conversions.ToString(c) == "}")
                            {
                                num4 = i;
                            }

                            if (num4 != -1)
                            {
                                if (num5 > 0)
                                {
                                    break;
                                }

                                num3 = i + 1;
                                num4 = -1;
                            }

                            i++;
                            num5++;
                        }

                        int num6 = num4 - num3;
                        string vartextval;
                        if (num6 > 0)
                        {
                            vartextval = Strings.Mid(m_szJSONString, num3, num6);
                        }
                        else
                        {
                            vartextval = string.Empty;
                        }

                        m_arrRecords[m_iRecPos].AddData(text2, vartextval);
                    }
                }
            }

            text = string.Empty;
        }
    }

    /// <summary>
    /// Pass 1 walks the text and builds the dotted object path for every key. Pass 2 extracts each
    /// key's values in order of appearance. Returns false when no keys were found. Re-running
    /// Decode resets state, but values already in the table are not cleared.
    /// </summary>
    public bool Decode()
    {
        m_arrValues.Clear();
        char c = '\0';
        int num = 0;
        string text = string.Empty;
        m_iMaxRecPos = 0;
        m_iRecNo = 1;
        int num2 = 0;
        int num3 = 0;
        string text2 = string.Empty;
        int num4 = 0;
        int num5 = 0;
        cValueStruct cValueStruct2 = default(cValueStruct);
        for (int i = 0; i < m_szJSONString.Length; i++)
        {
            char c2 = m_szJSONString[i];
            // Closing an array drops the last segment from the current path. The search starts at
            // Length-2 so that a trailing '.' is ignored.
            if (Conversions.ToString(c2) == "]")
            {
                int num6 = -1;
                for (int num7 = text.Length - 2; num7 >= 0; num7--)
                {
                    if (Conversions.ToString(text[num7]) == ".")
                    {
                        num6 = num7;
                        break;
                    }
                }

                if (num6 > -1)
                {
                    text = Strings.Mid(text, 1, num6);
                }
                else
                {
                    text = string.Empty;
                }
            }

            // A colon right after a quote marks the end of a key. num is the position of the
            // colon.
            if (Conversions.ToString(c2) == ":" && c == '"')
            {
                num5 = num + 1;
                bool flag = false;
                // Looks past spaces after the colon. A '{' or '[{' means the key opens a nested
                // object, so it extends the path rather than becoming a value. A '[' as the last
                // character makes j+1 run past the end.
                for (int j = num5; j <= m_szJSONString.Length - 1; j++)
                {
                    if (Conversions.ToString(m_szJSONString[j]) == "{" || Conversions.ToString(m_szJSONString[j]) == "[")
                    {
                        if (Conversions.ToString(m_szJSONString[j]) == "[" && Conversions.ToString(m_szJSONString[j + 1]) != "{")
                        {
                            break;
                        }

                        flag = true;
                        break;
                    }

                    if (Conversions.ToString(m_szJSONString[j]) != " ")
                    {
                        break;
                    }
                }

                num4 = -1;
                num5 = num - 2;
                bool flag2 = false;
                // Walks back from the key's closing quote to its opening quote. Inside a path, a
                // '}' just before the key, with only commas and spaces in between, means the
                // previous object closed, so one segment is removed.
                if (num5 > 0)
                {
                    for (int k = num5; k >= 0; k--)
                    {
                        if (!flag2)
                        {
                            if (m_szJSONString[k] == '"')
                            {
                                num4 = k;
                                if (text.Length == 0)
                                {
                                    break;
                                }

                                flag2 = true;
                            }

                            continue;
                        }

                        if (Conversions.ToString(m_szJSONString[k]) == "}")
                        {
                            int num8 = -1;
                            for (int num9 = text.Length - 2; num9 >= 0; num9--)
                            {
                                if (Conversions.ToString(text[num9]) == ".")
                                {
                                    num8 = num9;
                                    break;
                                }
                            }

                            if (num8 > -1)
                            {
                                text = Strings.Mid(text, 1, num8);
                                break;
                            }

                            text = string.Empty;
                            break;
                        }

                        if (Conversions.ToString(m_szJSONString[k]) != "," && Conversions.ToString(m_szJSONString[k]) != " ")
                        {
                            break;
                        }
                    }
                }

                if (num4 > -1)
                {
                    // The key text sits between the two quotes. For example, with an opening quote
                    // at 10 and a colon at 14, the length is 14-(10+2)=2.
                    num3 = num - (num4 + 1 + 1);
                    string text4 = Strings.Mid(m_szJSONString, num4 + 1 + 1, num3);
                    if (flag)
                    {
                        if (text.Length > 0)
                        {
                            text += ".";
                        }

                        text += text4;
                    }
                    else
                    {
                        cValueStruct cValueStruct3;
                        if (!m_arrValues.ContainsKey(text4.ToLower()))
                        {
                            cValueStruct3 = new cValueStruct(text4);
                            m_arrValues.Add(text4.ToLower(), cValueStruct3);
                        }
                        else
                        {
                            cValueStruct3 = (cValueStruct)m_arrValues[text4.ToLower()];
                        }

                        cValueStruct3.AddObjectString(text);
                    }
                }
            }

            c = c2;
            num++;
        }

        // Hashtable order is not insertion order, but each field numbers its own occurrences from
        // 1, so the order does not matter. Matching is case-insensitive and also finds the key
        // text inside string values.
        foreach (DictionaryEntry arrValue in m_arrValues)
        {
            cValueStruct2 = (cValueStruct)arrValue.Value;
            text2 = "\"" + cValueStruct2.m_szFieldName + "\":";
            num5 = 0;
            int num10 = 0;
            while (true)
            {
                num = m_szJSONString.IndexOf(text2, num5, StringComparison.CurrentCultureIgnoreCase);
                if (num <= -1)
                {
                    break;
                }

                num5 = num + 1;
                num10++;
                // Spaces after the colon are skipped. c3 is the first character of the value.
                num2 = num + text2.Length;
                while (m_szJSONString[num2] == ' ')
                {
                    num2++;
                }

                char c3 = m_szJSONString[num2];
                switch (c3)
                {
                    case '"':
                        num2++;
                        num3 = 0;
                        break;
                    case '[':
                        num2++;
                        num3 = 1;
                        break;
                    default:
                        num3 = 1;
                        break;
                }

                num4 = -1;
                bool flag3;
                switch (c3)
                {
                    case '"':
                        flag3 = false;
                        break;
                    case '[':
                        flag3 = false;
                        break;
                    default:
                        flag3 = true;
                        break;
                }

                // Quoted values end at the first comma or '}' after the closing quote, and arrays
                // end at the first ']', whatever quoted elements they hold. A value that runs to
                // the end of the text indexes past the end and throws.
                for (int l = num2; l <= m_szJSONString.Length; l++)
                {
                    if (m_szJSONString[l] == '"' && c3 != '[')
                    {
                        flag3 = true;
                    }

                    if (Conversions.ToString(m_szJSONString[l]) == "," && flag3)
                    {
                        num4 = l;
                        break;
                    }

                    if (Conversions.ToString(m_szJSONString[l]) == "}" && flag3)
                    {
                        num4 = l;
                        break;
                    }

                    if (Conversions.ToString(m_szJSONString[l]) == "]" && Conversions.ToString(c3) == "[")
                    {
                        num4 = l;
                        break;
                    }

                    num3++;
                }

                if (num4 <= -1 || num3 <= 0)
                {
                    continue;
                }

                // For a quoted value the closing quote is left out by taking num3-1 characters.
                // For example "a":"xy" gives xy.
                string text3 = Strings.Mid(m_szJSONString, num2 + 1, num3 - 1);
                cValueStruct2.AddValue(num10, text3);
                if (num10 > m_iMaxRecPos)
                {
                    m_iMaxRecPos = num10;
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
