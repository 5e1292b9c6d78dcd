/*
 * Reads and writes values under HKEY_LOCAL_MACHINE through Microsoft.Win32.Registry. Each method
 * opens the named subkey, performs one read or write, and closes the key again, so no handle is
 * kept between calls. Exceptions from opening, reading or writing are caught. Failures show up
 * only as fallback results: an empty list, an empty string, -1, or a write that does nothing.
 */
using System;
using System.Collections;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;

namespace EFTConnectV3;

public class Regestry
{
    /// <summary>
    /// Returns the names of the immediate subkeys under szKey. An absent or unreadable key gives an
    /// empty list rather than null.
    /// </summary>
    public ArrayList GetLocalMachineKeys(string szKey)
    {
        RegistryKey registryKey = null;
        ArrayList arrKeys = new ArrayList();
        try
        {
            registryKey = Registry.LocalMachine.OpenSubKey(szKey);
        }
        catch (Exception)
        {
            registryKey = null;
        }

        if (registryKey != null)
        {
            string[] arrSubKeys = null;
            try
            {
                arrSubKeys = registryKey.GetSubKeyNames();
            }
            catch (Exception)
            {
                arrSubKeys = null;
            }

            if (arrSubKeys != null)
            {
                foreach (string szSubKey in arrSubKeys)
                {
                    arrKeys.Add(szSubKey);
                }
            }

            registryKey.Close();
        }

        return arrKeys;
    }

    /// <summary>
    /// Returns the value converted to text. An absent key, a missing value or a failed read gives
    /// an empty string.
    /// </summary>
    public string GetLocalMachineStringVal(string szKey, string szVal)
    {
        RegistryKey registryKey = null;
        string szValue = string.Empty;
        try
        {
            registryKey = Registry.LocalMachine.OpenSubKey(szKey);
        }
        catch (Exception)
        {
            registryKey = null;
        }

        if (registryKey != null)
        {
            try
            {
                szValue = Conversions.ToString(registryKey.GetValue(szVal));
            }
            catch (Exception)
            {
            }

            registryKey.Close();
        }

        if (szValue != null)
        {
            return szValue;
        }

        return string.Empty;
    }

    /// <summary>
    /// Opens the key writable and stores a DWORD. The key must already exist, because OpenSubKey
    /// does not create it, and any failure is silent.
    /// </summary>
    public void SetLocalMachineIntVal(string szKey, string szKeyName, int iVal)
    {
        RegistryKey registryKey = null;
        try
        {
            registryKey = Registry.LocalMachine.OpenSubKey(szKey, true);
        }
        catch (Exception)
        {
            registryKey = null;
        }

        if (registryKey != null)
        {
            try
            {
                registryKey.SetValue(szKeyName, iVal, RegistryValueKind.DWord);
            }
            catch (Exception)
            {
            }

            registryKey.Close();
        }
    }

    /// <summary>
    /// String counterpart of SetLocalMachineIntVal, stored as REG_SZ, with the same silent
    /// failures.
    /// </summary>
    public void SetLocalMachineStringVal(string szKey, string szKeyName, string szVal)
    {
        RegistryKey registryKey = null;
        try
        {
            registryKey = Registry.LocalMachine.OpenSubKey(szKey, true);
        }
        catch (Exception)
        {
            registryKey = null;
        }

        if (registryKey != null)
        {
            try
            {
                registryKey.SetValue(szKeyName, szVal, RegistryValueKind.String);
            }
            catch (Exception)
            {
            }

            registryKey.Close();
        }
    }

    /// <summary>
    /// Returns -1 when the key cannot be opened or the conversion throws, because iResult is
    /// assigned only on success.
    /// </summary>
    public int GetLocalMachineIntVal(string szKey, string szVal)
    {
        RegistryKey registryKey = null;
        int iResult = -1;
        try
        {
            registryKey = Registry.LocalMachine.OpenSubKey(szKey);
        }
        catch (Exception)
        {
            registryKey = null;
        }

        if (registryKey != null)
        {
            try
            {
                iResult = Conversions.ToInteger(registryKey.GetValue(szVal));
            }
            catch (Exception)
            {
            }

            registryKey.Close();
        }

        return iResult;
    }
}
