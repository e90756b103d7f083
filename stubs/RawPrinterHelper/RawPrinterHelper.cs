// Stand-in for the Windows print spooler (winspool.drv) and the receipt printer behind it,
// which can't be had here. A printer counts as installed when a folder of its name exists in
// printers\ under the current folder; each raw job sent to it is written into that folder as a
// new file, one byte per character (Latin-1), named so that jobs sort in the order they printed.
using System.IO;
using System.Text;

public static class RawPrinterHelper
{
    private static readonly object jobLock = new object();

    public static bool ValidPrinter(string szPrinterName)
    {
        return szPrinterName.Length > 0 && Directory.Exists(Path.Combine("printers", szPrinterName));
    }

    public static bool SendStringToPrinter(string szPrinterName, string szString)
    {
        if (!ValidPrinter(szPrinterName)) return false;
        lock (jobLock)
        {
            string folder = Path.Combine("printers", szPrinterName);
            string job = Path.Combine(folder, "job" + (Directory.GetFiles(folder).Length + 1).ToString("D6") + ".prn");
            File.WriteAllBytes(job, Encoding.GetEncoding(28591).GetBytes(szString));
        }
        return true;
    }
}
