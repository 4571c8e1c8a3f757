// Stand-in for rgucomp.exe, the Windows CE registry compiler, which can't be had here. It takes
// -o FILE and -nologo. The hive FILE is, for this stand-in, registry text in the form of a .rgu
// (UTF-16, or any encoding with a byte order mark); its registry lines are written to standard
// output without the REGEDIT4 header.
using System;
using System.IO;

static class Program
{
    static void Main(string[] args)
    {
        string fileName = args[Array.IndexOf(args, "-o") + 1];

        using (StreamReader reader = new StreamReader(fileName, System.Text.Encoding.Unicode, true))
        {
            for (string line = reader.ReadLine(); line != null; line = reader.ReadLine())
            {
                if (line.Trim() != "REGEDIT4")
                    Console.WriteLine(line);
            }
        }
    }
}
