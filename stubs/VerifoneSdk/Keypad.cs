// Stand-in for the Verifone payment terminal SDK (a device and its services), not the real library.
using System;
using System.Collections.Generic;
using System.IO;

namespace VerifoneSdk;

/// <summary>
/// The keypad's answers: a plain text file named by the environment variable PSDK_KEYPAD_FILE,
/// one answer a line, taken in order over the life of the program. Lines added later are taken
/// when their turn comes.
/// </summary>
internal static class Keypad
{
    private static readonly Dictionary<string, int> Taken = new Dictionary<string, int>();

    /// <summary>The full path of the answers file, or null when the variable is unset.</summary>
    internal static string AnswersFile
    {
        get
        {
            string path = Environment.GetEnvironmentVariable("PSDK_KEYPAD_FILE");
            return string.IsNullOrWhiteSpace(path) ? null : Path.GetFullPath(path.Trim());
        }
    }

    /// <summary>The next answer, trimmed, or null when there is none yet.</summary>
    internal static string Take()
    {
        string path = AnswersFile;
        lock (Taken)
        {
            try
            {
                string[] lines = path != null && File.Exists(path) ? File.ReadAllLines(path) : new string[0];
                Taken.TryGetValue(path ?? string.Empty, out int count);
                if (count >= lines.Length)
                {
                    return null;
                }

                Taken[path] = count + 1;
                return lines[count].Trim();
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return null; // the file is being written; the next look will find it
            }
        }
    }
}
