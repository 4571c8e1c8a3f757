using System;
using System.Collections.Generic;
using System.Text;

/// <summary>
/// Entries map a key path and value name to the value's data text, exactly as read from the file.
/// </summary>
class RegistryFile
{
    public string FileName;
    public SortedList<Entry, string> Entries = new SortedList<Entry,string>();

    public RegistryFile()
    {
    }

    public void OpenFile(string fileName)
    {
        System.Diagnostics.Process Prog = null;
        System.IO.TextReader textReader = null;
        string lastKey = null;
        Entries.Clear();
        FileName = fileName;
        string line = string.Empty;

        // Compiled hives are not read directly. The external compiler turns them into text on its
        // standard output, which is then parsed like a plain-text file.
        if (System.IO.Path.GetExtension(fileName).ToLower() == ".hv")
        {
            Prog = new System.Diagnostics.Process();

            // This variable is set only in the compiler's environment, not in this process.
            Prog.StartInfo.EnvironmentVariables["_FLATRELEASEDIR"] = ".";
            Prog.StartInfo.FileName = "rgucomp.exe";
            Prog.StartInfo.Arguments = "-o \"" + FileName + "\" -nologo";
            // Redirecting output and setting environment variables both need UseShellExecute to be
            // false.
            Prog.StartInfo.UseShellExecute = false;
            Prog.StartInfo.CreateNoWindow = true;
            Prog.StartInfo.RedirectStandardOutput = true;

            Prog.Start();

            textReader = Prog.StandardOutput;
        }

        else if (System.IO.Path.GetExtension(fileName).ToLower() == ".rgu")
        {
            // UTF-16 is assumed unless the file starts with a byte order mark that says otherwise.
            textReader = new System.IO.StreamReader(FileName, System.Text.Encoding.Unicode, true);
            line = textReader.ReadLine();
            // A file without the exact header leaves Entries empty, but FileName is still set.
            if (line != "REGEDIT4")
            {
                textReader.Close();
                return;
            }
        }

        // Any other extension is not read, and Entries stay empty as for a file without the header.
        else
        {
            return;
        }

        // For a hive, line is still empty here, so the compiler's first line is parsed. For text
        // files, the header line has already been consumed.
        if (line != null)
        {
            line = textReader.ReadLine();
            // Values that appear before any section are stored under the empty key.
            lastKey = string.Empty;
            if (line != null)
            {
                do
                {
                    Add(line.Trim(), ref lastKey, textReader);
                    line = textReader.ReadLine();
                } while (line != null);
            }
        }

        textReader.Close();
        if (Prog != null)
        {
            Prog.Dispose();
        }
    }

    /// <summary>
    /// Writes the entries as a REGEDIT4 text file in UTF-16, as OpenFile assumes: the values under
    /// the empty key first, then each key as [key] followed by its name=data lines.
    /// </summary>
    public void SaveFile(string fileName)
    {
        FileName = fileName;
        string lastKey = string.Empty;

        using (System.IO.StreamWriter writer = new System.IO.StreamWriter(FileName, false, System.Text.Encoding.Unicode))
        {
            writer.NewLine = "\r\n";
            writer.WriteLine("REGEDIT4");
            foreach (KeyValuePair<Entry, string> entry in Entries)
            {
                if (entry.Key.Key != lastKey)
                {
                    lastKey = entry.Key.Key;
                    writer.WriteLine();
                    writer.WriteLine("[" + lastKey + "]");
                }
                writer.WriteLine(entry.Key.Name + "=" + entry.Value);
            }
        }
    }

    public void FileError(int line, string msg)
    {
    }

    public void Add(string line, ref string lastKey, System.IO.TextReader textReader)
    {
        if (line.Length != 0 && !line.StartsWith("//"))
        {
            if (line.StartsWith("["))
            {
                // Strips the first and last characters, so "[HKLM\Foo]" becomes "HKLM\Foo".
                lastKey = line.Substring(1, line.Length - 2);
            }
            else
            {
                // A value line must contain '=', and a line without one is skipped. The name is
                // everything before the first one, quotes included. So "Dll"=x:1 gives the name
                // "Dll" and the data x:1.
                int i = line.IndexOf("=");
                if (i < 0)
                {
                    return;
                }

                string entryName = line.Substring(0, i);
                string data = line.Substring(i + 1);
                // A trailing comma continues the list on the next line, until the end of the file.
                // Each line is trimmed, and the commas are kept.
                if (data.StartsWith("multi_sz:") && data.EndsWith(","))
                {
                    do
                    {
                        string next = textReader.ReadLine();
                        if (next == null)
                            break;
                        data += next.Trim();
                    } while (data.EndsWith(","));
                }
                // A trailing backslash continues the data, until the end of the file. It is dropped
                // before joining, so "hex:01,\" followed by "02" gives "hex:01,02".
                if (data.StartsWith("hex:") && data.EndsWith("\\"))
                {
                    do
                    {
                        data = data.Remove(data.Length - 1);
                        string next = textReader.ReadLine();
                        if (next == null)
                            break;
                        data += next.Trim();
                    } while (data.EndsWith("\\"));
                }

                Entry entry;
                entry.Key = lastKey;
                entry.Name = entryName;
                // A repeated name under the same key keeps the last value.
                if (Entries.ContainsKey(entry))
                {
                    Entries[entry] = data;
                }
                else
                {
                    Entries.Add(entry, data);
                }
            }
        }
    }
}
