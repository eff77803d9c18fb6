using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace PowerHome.Tests
{
    /// <summary>
    /// The example host (PowerHome's part) running the plug-in in a process of its own, with
    /// stubs/win32 as PowerHome: its output holds PowerHome's lines and the answers to commands.
    /// Runs inside stubs/netns.sh.
    /// </summary>
    class PowerHomeRun : IDisposable
    {
        public readonly string Ini = Path.GetTempFileName();
        readonly Process process;
        readonly List<string> lines = new List<string>();

        public PowerHomeRun(string exe, string ini, string formulaResult = null)
        {
            File.WriteAllText(Ini, ini);
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            ProcessStartInfo psi = new ProcessStartInfo("mono", Path.Combine(dir, exe) + " " + Ini)
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            psi.EnvironmentVariables["LD_LIBRARY_PATH"] = Path.GetFullPath(Path.Combine(dir, "../../../../../stubs/win32/bin"));
            psi.EnvironmentVariables["PH_PROBE_IP"] = "127.0.0.1";
            psi.EnvironmentVariables.Remove("PH_FORMULA_RESULT");
            if (formulaResult != null) psi.EnvironmentVariables["PH_FORMULA_RESULT"] = formulaResult;
            process = Process.Start(psi);
            process.OutputDataReceived += (s, e) => { lock (lines) lines.Add(e.Data); };
            process.BeginOutputReadLine();
            WaitFor("PHPI_Enable: ");
        }

        // A loopback port that is free now, for a listener of the test's own.
        public static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public string Output { get { lock (lines) return string.Join("\n", lines) + "\n"; } }

        // Waits for the text in the output, or in what came after line number from.
        public string WaitFor(string text, int from = 0)
        {
            string since = "";
            for (int i = 0; i < 100; i++, Thread.Sleep(50))
            {
                lock (lines) since = string.Join("\n", lines.GetRange(from, lines.Count - from)) + "\n";
                if (since.Contains(text)) break;
            }
            Assert.Contains(text, since);
            return since;
        }

        // Sends a command; returns the number of lines before its answer.
        public int Command(string line)
        {
            int seen;
            lock (lines) seen = lines.Count;
            process.StandardInput.WriteLine(line);
            return seen;
        }

        // Sends a command and returns the first line of its answer (PowerHome's lines passed over).
        public string Ask(string line)
        {
            int seen = Command(line);
            for (int i = 0; i < 100; i++, Thread.Sleep(50))
            {
                lock (lines)
                {
                    for (int j = seen; j < lines.Count; j++) if (!lines[j].StartsWith("PowerHome ")) return lines[j];
                }
            }
            return "no answer";
        }

        // Ends the host the way a crash would.
        public void Kill()
        {
            process.Kill();
            process.WaitForExit();
        }

        // End of input: PHPI_Disable and PHPI_Close.
        public void Dispose()
        {
            if (!process.HasExited) process.StandardInput.Close();
            if (!process.WaitForExit(5000)) process.Kill();
            process.WaitForExit();
            File.Delete(Ini);
        }
    }
}
