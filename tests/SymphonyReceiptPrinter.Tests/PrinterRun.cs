using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;

namespace SymphonyReceiptPrinter.Tests
{
    // Runs a program of bin/ under Mono in a new folder that holds its settings file, its
    // agencies file and the stand-in printer's folder, as it runs on a workstation.
    internal sealed class PrinterRun : IDisposable
    {
        internal static readonly string BinFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "bin"));
        internal readonly string Folder = Path.Combine(Path.GetTempPath(), "receipt-" + Guid.NewGuid().ToString("N"));
        internal readonly string PrinterFolder;
        internal readonly StringBuilder Output = new StringBuilder();
        internal Process Program;

        // settings: the nodes under HZReceipt beside Printer; agencies: the Agency nodes.
        internal PrinterRun(string settings = "", string agencies = null)
        {
            PrinterFolder = Path.Combine(Folder, "printers", "Symphony Receipt Printer");
            Directory.CreateDirectory(PrinterFolder);
            if (settings != null) Write("settings.xml", "<HZReceipt><Printer>Symphony Receipt Printer</Printer>" + settings + "</HZReceipt>");
            if (agencies != null) Write("agencies.xml", "<Agencies>" + agencies + "</Agencies>");
        }

        internal void Write(string name, string text)
        {
            File.WriteAllText(Path.Combine(Folder, name), text);
        }

        // Starts the program and waits for the line that tells it is ready.
        internal bool Start(string exe = "SymphonyReceiptPrinter.exe", string arguments = "", string ready = "Beginning Run Loop")
        {
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + (Path.IsPathRooted(exe) ? exe : Path.Combine(BinFolder, exe)) + "\" " + arguments);
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            info.WorkingDirectory = Folder;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            info.EnvironmentVariables["MONO_PATH"] = BinFolder;
            ManualResetEventSlim seen = new ManualResetEventSlim();
            Program = Process.Start(info);
            Program.OutputDataReceived += (sender, e) =>
            {
                if (e.Data == null) { seen.Set(); return; }
                lock (Output) Output.AppendLine(e.Data);
                if (e.Data.Contains(ready)) seen.Set();
            };
            Program.BeginOutputReadLine();
            return seen.Wait(30000) && !Program.HasExited;
        }

        // Writes a receipt into pipe HZReceipt as the circulation system does.
        internal void Send(string receipt)
        {
            using (NamedPipeClientStream pipe = new NamedPipeClientStream(".", "HZReceipt", PipeDirection.Out))
            {
                pipe.Connect(10000);
                byte[] bytes = Encoding.UTF8.GetBytes(receipt);
                pipe.Write(bytes, 0, bytes.Length);
            }
        }

        // The job the stand-in printer received as number n, as one character a byte; null when
        // none came within the time.
        internal string Job(int n, int milliseconds = 15000)
        {
            string path = Path.Combine(PrinterFolder, "job" + n.ToString("D6") + ".prn");
            for (int waited = 0; !File.Exists(path); waited += 100)
            {
                if (waited >= milliseconds) return null;
                Thread.Sleep(100);
            }
            Thread.Sleep(200);
            return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(path));
        }

        // Runs xdotool on this display, waiting at most 20 seconds; true when it found its window.
        // xdotool exits on an X error when a window closes while it searches the window tree: then
        // it searches again, from its first search on, so that a click before that is not repeated.
        internal static bool Xdotool(string arguments)
        {
            Stopwatch time = Stopwatch.StartNew();
            for (int left = 20; left > 0; left = 20 - (int)time.Elapsed.TotalSeconds)
            {
                ProcessStartInfo info = new ProcessStartInfo("timeout", left + " xdotool " + arguments);
                info.UseShellExecute = false;
                info.RedirectStandardOutput = true;
                info.RedirectStandardError = true;
                Process xdotool = Process.Start(info);
                xdotool.StandardOutput.ReadToEnd();
                string error = xdotool.StandardError.ReadToEnd();
                xdotool.WaitForExit();
                if (xdotool.ExitCode == 0) return true;
                if (!error.Contains("X Error")) return false;
                arguments = arguments.Substring(Math.Max(0, arguments.IndexOf("search ")));
            }
            return false;
        }

        // Clicks the button of that name in the message box that shows.
        internal static bool Click(string button)
        {
            return Xdotool("search --sync --onlyvisible --name \"^" + button + "$\" mousemove --window %1 5 5 click 1");
        }

        // True when a balloon or box whose text holds these words shows.
        internal static bool Shows(string text)
        {
            return Xdotool("search --sync --onlyvisible --name \"" + text + "\"");
        }

        public void Dispose()
        {
            if (Program != null && !Program.HasExited) Program.Kill();
            if (Program != null) Program.WaitForExit(10000);
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }
}
