using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;

namespace EFTConnectV3
{
    /// <summary>
    /// Shared helpers. The string conversions never throw: text that does not convert gives 0,
    /// false or an empty string.
    /// </summary>
    public static class Utilities
    {
        /// <summary>
        /// Writes "field":value, quoted when bQuote is set and followed by a comma when bAddComma
        /// is set. The value is written as given, so the caller escapes it.
        /// </summary>
        public static string AddJSONField(string szField, string szValue, bool bQuote = true, bool bAddComma = true)
        {
            string szRet = "\"" + szField + "\":";
            szRet += bQuote ? "\"" + szValue + "\"" : szValue;
            return bAddComma ? szRet + "," : szRet;
        }

        public static string ConvertByteArrayToString(byte[] arrBytes)
        {
            return Encoding.UTF8.GetString(arrBytes);
        }

        public static void CreateFolder(string szPath)
        {
            try
            {
                if (!Directory.Exists(szPath))
                {
                    Directory.CreateDirectory(szPath);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Keeps the iKeep newest files that match szPattern in szFolder and deletes the rest.
        /// </summary>
        public static void DeleteFilesFromFolder(string szFolder, string szPattern, int iKeep)
        {
            try
            {
                FileInfo[] arrFiles = new DirectoryInfo(szFolder).GetFiles(szPattern);
                CompareFileInfo objCompare = new CompareFileInfo();
                objCompare.SortOrder = CompareFileInfo.eSortOrder.eLatestFirst;
                Array.Sort(arrFiles, objCompare);
                for (int i = iKeep; i < arrFiles.Length; i++)
                {
                    try
                    {
                        arrFiles[i].Delete();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public static bool FileExists(string szFileName)
        {
            return File.Exists(szFileName);
        }

        public static string FileVersionString(Assembly objAssembly)
        {
            return FileVersionInfo.GetVersionInfo(objAssembly.Location).FileVersion;
        }

        public static string FormatNumber(double dValue, int iDecimals)
        {
            return dValue.ToString("F" + iDecimals.ToString(), CultureInfo.InvariantCulture);
        }

        public static string FromBase64String(string szValue)
        {
            try
            {
                return Encoding.UTF8.GetString(Convert.FromBase64String(szValue));
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        public static string ToBase64String(string szValue)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(szValue ?? string.Empty));
        }

        /// <summary>
        /// The folder of the program, ending in a path separator.
        /// </summary>
        public static string GetAppPath()
        {
            string szPath = AppDomain.CurrentDomain.BaseDirectory;
            if (!szPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                szPath += Path.DirectorySeparatorChar;
            }
            return szPath;
        }

        /// <summary>
        /// The text of the element szNode under szSection under szRoot, or "" when it is missing.
        /// </summary>
        public static string GetXMLValue(XmlDocument objDoc, string szRoot, string szSection, string szNode)
        {
            XmlNode objNode = objDoc.SelectSingleNode("//" + szRoot + "/" + szSection + "/" + szNode);
            return objNode == null ? string.Empty : objNode.InnerText;
        }

        /// <summary>
        /// Rounds away from zero at iDecimals places, so 1.231 gives 1.24 at 2 places.
        /// </summary>
        public static double RoundUp(double dValue, int iDecimals)
        {
            decimal dFactor = (decimal)Math.Pow(10, iDecimals);
            decimal dScaled = (decimal)dValue * dFactor;
            return (double)((dScaled < 0 ? Math.Floor(dScaled) : Math.Ceiling(dScaled)) / dFactor);
        }

        public static bool StringToBool(string szValue)
        {
            try
            {
                return Conversions.ToBoolean(szValue.Trim());
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static double StringToDouble(string szValue)
        {
            try
            {
                return Conversions.ToDouble(szValue.Trim());
            }
            catch (Exception)
            {
                return 0.0;
            }
        }

        public static int StringToInt(string szValue)
        {
            try
            {
                return Conversions.ToInteger(szValue.Trim());
            }
            catch (Exception)
            {
                return 0;
            }
        }

        public static long StringToLong(string szValue)
        {
            try
            {
                return Conversions.ToLong(szValue.Trim());
            }
            catch (Exception)
            {
                return 0L;
            }
        }

        public static string StringtoString(string szValue)
        {
            return szValue == null ? string.Empty : szValue.Trim();
        }
    }
}
