/*
 * Sorts FileInfo objects by last write time, oldest or newest first depending on SortOrder, for
 * any sort that accepts an IComparer. Compare turns each timestamp into a digit key and compares
 * the two keys as strings. The chosen order only swaps which key goes first.
 */
using System;
using System.Collections;
using System.IO;

namespace EFTConnectV3;

public class CompareFileInfo : IComparer
{
    public enum eSortOrder
    {
        eOldestFirst,
        eLatestFirst
    }

    /// <summary>
    /// Starts as eOldestFirst, the enum's zero value, until SortOrder is set.
    /// </summary>
    private eSortOrder m_eSortOrder;

    public eSortOrder SortOrder
    {
        get
        {
            return m_eSortOrder;
        }
        set
        {
            m_eSortOrder = value;
        }
    }

    /// <summary>
    /// Both arguments must be FileInfo. The casts sit outside the try blocks, so any other type
    /// throws instead of returning 0.
    /// </summary>
    public int Compare(object x, object y)
    {
        int result = 0;
        FileInfo objFileX = (FileInfo)x;
        FileInfo objFileY = (FileInfo)y;
        // The key is the year, then month, day, hour, minute and second padded to two digits and
        // milliseconds padded to three. So a month of 3 contributes "03", and every field after
        // the year keeps a fixed width.
        string szKeyX = objFileX.LastWriteTime.Year + objFileX.LastWriteTime.Month.ToString().PadLeft(2, '0') + objFileX.LastWriteTime.Day.ToString().PadLeft(2, '0') + objFileX.LastWriteTime.Hour.ToString().PadLeft(2, '0') + objFileX.LastWriteTime.Minute.ToString().PadLeft(2, '0') + objFileX.LastWriteTime.Second.ToString().PadLeft(2, '0') + objFileX.LastWriteTime.Millisecond.ToString().PadLeft(3, '0');
        string szKeyY = objFileY.LastWriteTime.Year + objFileY.LastWriteTime.Month.ToString().PadLeft(2, '0') + objFileY.LastWriteTime.Day.ToString().PadLeft(2, '0') + objFileY.LastWriteTime.Hour.ToString().PadLeft(2, '0') + objFileY.LastWriteTime.Minute.ToString().PadLeft(2, '0') + objFileY.LastWriteTime.Second.ToString().PadLeft(2, '0') + objFileY.LastWriteTime.Millisecond.ToString().PadLeft(3, '0');
        switch (m_eSortOrder)
        {
            case eSortOrder.eOldestFirst:
                try
                {
                    result = string.Compare(szKeyX, szKeyY);
                }
                catch (Exception)
                {
                    result = 0;
                }

                break;
            case eSortOrder.eLatestFirst:
                try
                {
                    result = string.Compare(szKeyY, szKeyX);
                }
                catch (Exception)
                {
                    result = 0;
                }

                break;
            // Reached only with a value outside the enum, and it sorts like eLatestFirst.
            default:
                try
                {
                    result = string.Compare(szKeyY, szKeyX);
                }
                catch (Exception)
                {
                    result = 0;
                }

                break;
        }

        return result;
    }
}
