/*
 * Starts SymphonyReceiptPrinter.exe from this program's own directory, forwarding whatever text
 * followed this program's path on the raw command line, and echoes the child's standard output to
 * the console line by line. If starting or reading fails, the exception message is printed
 * instead.
 */
using System;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SymphonyReceiptPrinterDebug
{
    internal static class SymphonyReceiptDebug
    {
        [STAThread]
        public static void Main()
        {
            Console.WriteLine(Environment.CommandLine);
            ProcessStartInfo processStartInfo;
            // A leading quote means the program path was quoted, so two extra characters are
            // skipped; for "C:\a.exe" x the path is 8 characters long, and skipping 10 leaves "
            // x", trimmed to "x".
            if (Operators.CompareString(Conversions.ToString(Environment.CommandLine[0]), "\"", false) == 0)
            {
                processStartInfo = new ProcessStartInfo(My.MyProject.Application.Info.DirectoryPath + "\\SymphonyReceiptPrinter.exe", Environment.CommandLine.Substring(Environment.GetCommandLineArgs()[0].Length + 2).Trim());
            }
            else
            {
                processStartInfo =
                    new ProcessStartInfo(My.MyProject.Application.Info.DirectoryPath + "\\SymphonyReceiptPrinter.exe",
                        Environment.CommandLine.Substring(Environment.GetCommandLineArgs()[0].Length).Trim());
            }
            // Redirecting standard output requires UseShellExecute to be false.
            processStartInfo.UseShellExecute = false;
            processStartInfo.RedirectStandardOutput = true;

            try
            {
                Console.WriteLine("Starting program....");
                Process process = Process.Start(processStartInfo);
                // Reading continues until the child closes its output stream.
                while (!process.StandardOutput.EndOfStream)
                {
                    Console.WriteLine(process.StandardOutput.ReadLine());
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Console.WriteLine(ex.Message);
                ProjectData.ClearProjectError();
            }
        }
    }
}
