Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

''' <summary>
''' Runs a program of bin/ under Mono in a new folder that holds its settings file, its agencies
''' file and the stand-in printer's folder, as it runs on a workstation.
''' </summary>
Friend NotInheritable Class PrinterRun
    Implements IDisposable

    Friend Shared ReadOnly BinFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "bin"))
    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "receipt-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly PrinterFolder As String
    Friend ReadOnly Output As New StringBuilder()
    Friend Program As Process

    ' settings: the nodes under HZReceipt beside Printer; agencies: the Agency nodes.
    Friend Sub New(Optional settings As String = "", Optional agencies As String = Nothing)
        PrinterFolder = Path.Combine(Folder, "printers", "Symphony Receipt Printer")
        Directory.CreateDirectory(PrinterFolder)
        If settings IsNot Nothing Then Write("settings.xml", "<HZReceipt><Printer>Symphony Receipt Printer</Printer>" & settings & "</HZReceipt>")
        If agencies IsNot Nothing Then Write("agencies.xml", "<Agencies>" & agencies & "</Agencies>")
    End Sub

    Friend Sub Write(name As String, text As String)
        File.WriteAllText(Path.Combine(Folder, name), text)
    End Sub

    ' Starts the Star program and waits for the line that tells it is ready.
    Friend Function Start(Optional arguments As String = "", Optional ready As String = "Beginning Run Loop") As Boolean
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, "SymphonyReceiptPrinterStar.exe") & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = Folder
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim seen As New ManualResetEventSlim()
        Program = Process.Start(info)
        AddHandler Program.OutputDataReceived,
            Sub(sender, e)
                If e.Data Is Nothing Then seen.Set() : Return
                SyncLock Output
                    Output.AppendLine(e.Data)
                End SyncLock
                If e.Data.Contains(ready) Then seen.Set()
            End Sub
        Program.BeginOutputReadLine()
        Return seen.Wait(30000) AndAlso Not Program.HasExited
    End Function

    ' Writes a receipt into pipe HZReceipt as the circulation system does.
    Friend Sub Send(receipt As String)
        Using pipe As New NamedPipeClientStream(".", "HZReceipt", PipeDirection.Out)
            pipe.Connect(10000)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(receipt)
            pipe.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ' The job the stand-in printer received as number n, one character a byte; Nothing when none
    ' came within the time.
    Friend Function Job(n As Integer, Optional milliseconds As Integer = 15000) As String
        Dim jobPath As String = Path.Combine(PrinterFolder, "job" & n.ToString("D6") & ".prn")
        Dim waited As Integer = 0
        While Not File.Exists(jobPath)
            If waited >= milliseconds Then Return Nothing
            Thread.Sleep(100)
            waited += 100
        End While
        Thread.Sleep(200)
        Return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(jobPath))
    End Function

    ' Runs xdotool on this display, waiting at most 20 seconds; True when it found its window.
    ' xdotool exits on an X error when a window closes while it searches the window tree: then it
    ' searches again, from its first search on, so that a click before that is not repeated.
    Friend Shared Function Xdotool(arguments As String) As Boolean
        Dim time As Stopwatch = Stopwatch.StartNew()
        Dim left As Integer = 20
        While left > 0
            Dim info As New ProcessStartInfo("timeout", left & " xdotool " & arguments)
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            Dim run As Process = Process.Start(info)
            run.StandardOutput.ReadToEnd()
            Dim [error] As String = run.StandardError.ReadToEnd()
            run.WaitForExit()
            If run.ExitCode = 0 Then Return True
            If Not [error].Contains("X Error") Then Return False
            arguments = arguments.Substring(Math.Max(0, arguments.IndexOf("search ")))
            left = 20 - CInt(Math.Floor(time.Elapsed.TotalSeconds))
        End While
        Return False
    End Function

    ' Clicks the button of that name in the message box that shows.
    Friend Shared Function Click(button As String) As Boolean
        Return Xdotool("search --sync --onlyvisible --name ""^" & button & "$"" mousemove --window %1 5 5 click 1")
    End Function

    ' True when a balloon or box whose text holds these words shows.
    Friend Shared Function Shows(text As String) As Boolean
        Return Xdotool("search --sync --onlyvisible --name """ & text & """")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        If Program IsNot Nothing Then Program.WaitForExit(10000)
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
