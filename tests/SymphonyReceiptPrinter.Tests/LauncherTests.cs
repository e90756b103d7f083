/*
 * Runs the debug launcher from bin/, which starts the main program and echoes its output. The
 * tests check what it prints both with and without the main program beside it.
 */
using System.Diagnostics;
using System.IO;
using Xunit;

namespace SymphonyReceiptPrinter.Tests
{
    public class LauncherTests
    {
        [Fact]
        public void StartsThePrinterProgramAndEchoesItsOutput()
        {
            using (PrinterRun run = new PrinterRun())
            {
                try
                {
                    Assert.True(run.Start("SymphonyReceiptPrinterDebug.exe", "settings.xml"), run.Output.ToString());
                    string output = run.Output.ToString();
                    Assert.Contains("Starting program....", output);
                    Assert.Contains("Symphony Receipt Printer - Version", output);
                    Assert.Contains("End Config Load", output);
                }
                finally
                {
                    // Disposing the run stops only the launcher, so the main program it started is
                    // ended here by its command line.
                    Process.Start("pkill", "-f SymphonyReceiptPrinter.exe").WaitForExit();
                }
            }
        }

        [Fact]
        public void WithoutThePrinterProgramBesideItPrintsTheError()
        {
            using (PrinterRun run = new PrinterRun())
            {
                string launcher = Path.Combine(run.Folder, "SymphonyReceiptPrinterDebug.exe");
                File.Copy(Path.Combine(PrinterRun.BinFolder, "SymphonyReceiptPrinterDebug.exe"), launcher);
                // The launcher is copied alone into the run folder and started by its rooted path.
                // The ready text is the program name followed by a quote, and Start's result is
                // ignored because the launcher is expected to end.
                run.Start(launcher, "", "SymphonyReceiptPrinter.exe'");
                Assert.True(run.Program.WaitForExit(20000));
                Assert.Contains("Cannot find the specified file", run.Output.ToString());
                Assert.DoesNotContain("Beginning Run Loop", run.Output.ToString());
            }
        }
    }
}
