/*
 * Starts the built programs as child processes and talks to them during tests. RunningProgram
 * launches "dotnet <name>.dll args" with XDG_CONFIG_HOME pointed at a new temporary directory,
 * merges stdout and stderr into one locked buffer, and polls that buffer for expected text.
 * StandIn runs HandReaderStandIn through RunningProgram on a free loopback port, waits for it to
 * print "listening", then sends single requests in the reader's line protocol over short-lived TCP
 * connections. FrontEnd is a raw TCP client that retries connecting and reads until expected text
 * arrives. The assembly attribute lets xUnit run up to eight tests at once, each of which may
 * start its own processes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(MaxParallelThreads = 8)]

namespace HandKey.Tests
{
    /// <summary>
    /// One of the programs, started as its users start it (dotnet Program.dll args), with its log
    /// folder in a fresh temporary directory.
    /// </summary>
    public sealed class RunningProgram : IDisposable
    {
        /// <summary>
        /// Initialized before the constructor body runs, so the environment assignment in the
        /// constructor can use it. Each instance gets a separate directory.
        /// </summary>
        public readonly string ConfigHome = Directory.CreateTempSubdirectory().FullName;
        private readonly Process mProcess;
        private readonly StringBuilder mOutput = new StringBuilder();

        public RunningProgram(string pName, string pArgs)
        {
            // The dll path is quoted so a base directory containing spaces stays one argument.
            // pArgs is appended unchanged, so quotes inside it reach the program's argument
            // parsing as written.
            ProcessStartInfo vInfo = new ProcessStartInfo("dotnet", $"\"{Path.Combine(AppContext.BaseDirectory, pName + ".dll")}\" {pArgs}")
            {
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            vInfo.Environment["XDG_CONFIG_HOME"] = ConfigHome;
            mProcess = Process.Start(vInfo);
            // Both handlers run on thread-pool threads and can fire at the same time, so each
            // appends under the lock. At stream end Data is null, which AppendLine writes as an
            // empty line.
            mProcess.OutputDataReceived += (s, e) => { lock (mOutput) mOutput.AppendLine(e.Data); };
            mProcess.ErrorDataReceived += (s, e) => { lock (mOutput) mOutput.AppendLine(e.Data); };
            mProcess.BeginOutputReadLine();
            mProcess.BeginErrorReadLine();
        }

        /// <summary>
        /// Reads under the same lock, so the snapshot is never taken in the middle of an append.
        /// </summary>
        public string Output { get { lock (mOutput) return mOutput.ToString(); } }

        public void Type(string pLine)
        {
            mProcess.StandardInput.WriteLine(pLine);
            // Flushing makes the line reach the child at once instead of waiting in the writer's
            // buffer.
            mProcess.StandardInput.Flush();
        }

        /// <summary>
        /// Waits until the output holds the text the given number of times.
        /// </summary>
        public string WaitFor(string pText, int pTimes = 1, int pSeconds = 15)
        {
            Stopwatch vWatch = Stopwatch.StartNew();
            // Counting occurrences rather than testing Contains lets a caller wait for a second
            // copy of text already printed. The check repeats every 50 ms until the assertion
            // fails with the output so far.
            while (Count(Output, pText) < pTimes)
            {
                Assert.True(vWatch.Elapsed.TotalSeconds < pSeconds, $"'{pText}' not printed:\n{Output}");
                Thread.Sleep(50);
            }
            return Output;
        }

        public string WaitForExit(int pSeconds = 30)
        {
            Assert.True(mProcess.WaitForExit(pSeconds * 1000), "Still running:\n" + Output);
            // The timed WaitForExit can return before the asynchronous output reads are done. The
            // untimed overload waits for them, so Output is complete when returned.
            mProcess.WaitForExit();
            return Output;
        }

        public static string Run(string pName, string pArgs, int pSeconds = 30)
        {
            // The using block kills the process if the WaitForExit assertion throws.
            using (RunningProgram vProgram = new RunningProgram(pName, pArgs))
            {
                return vProgram.WaitForExit(pSeconds);
            }
        }

        public static int Count(string pText, string pPart)
        {
            // Counts non-overlapping matches by how much text Replace removes. For example, "ab"
            // in "abxab": (5 - 1) / 2 = 2.
            return (pText.Length - pText.Replace(pPart, "").Length) / pPart.Length;
        }

        public void Dispose()
        {
            if (!mProcess.HasExited)
            {
                // Kill(true) also ends any processes the program itself started.
                mProcess.Kill(true);
            }
        }
    }

    /// <summary>
    /// The hand-reader stand-in from stubs/ on a free port, at reader address 0.
    /// </summary>
    public sealed class StandIn : IDisposable
    {
        public readonly int Port = FreePort();
        private readonly RunningProgram mProgram;

        public StandIn()
        {
            mProgram = new RunningProgram("HandReaderStandIn", Port + " 0");
            // Blocks until the program prints "listening", so callers can connect as soon as
            // construction returns.
            mProgram.WaitFor("listening");
        }

        public string Reader => "-readerAddr 0 -hostIp 127.0.0.1 -hostPort " + Port;

        public RunningProgram Program => mProgram;

        /// <summary>
        /// Presents a hand, as typed on the stand-in's console.
        /// </summary>
        public void Hand(string pId)
        {
            // The program echoes each hand as "hand <ten-digit id>:". Waiting for one more echo
            // than is already in the output makes a repeated Hand("1") wait for its own echo. For
            // example, the second call waits for two copies of "hand 0000000001:".
            string vSeen = "hand " + pId.PadLeft(10, '0') + ":";
            int vTimes = RunningProgram.Count(mProgram.Output, vSeen) + 1;
            mProgram.Type("hand " + pId);
            mProgram.WaitFor(vSeen, vTimes);
        }

        /// <summary>
        /// One request in the reader's own line protocol.
        /// </summary>
        public string Ask(string pRequest)
        {
            using (TcpClient vClient = new TcpClient("127.0.0.1", Port))
            {
                StreamWriter vWriter = new StreamWriter(vClient.GetStream()) { NewLine = "\n", AutoFlush = true };
                // Each request starts with reader address 0 and ends with "\n". Exactly one reply
                // line is read, and then the connection is closed by the using block.
                vWriter.WriteLine("0 " + pRequest);
                return new StreamReader(vClient.GetStream()).ReadLine();
            }
        }

        public void AddUser(string pId, string pTemplate, int pAuthority, int pThreshold, int pTimeZone)
        {
            // The id is padded to ten digits, the form the reader keys users by. Anything but "OK"
            // fails the test.
            Assert.Equal("OK", Ask($"PUTUSER {pId.PadLeft(10, '0')} {pTemplate} {pAuthority} {pThreshold} {pTimeZone}"));
        }

        public static int FreePort()
        {
            // Port 0 lets the operating system pick an unused loopback port. The listener is
            // stopped at once so the port can be handed to the program.
            TcpListener vListener = new TcpListener(IPAddress.Loopback, 0);
            vListener.Start();
            int vPort = ((IPEndPoint)vListener.LocalEndpoint).Port;
            vListener.Stop();
            return vPort;
        }

        public void Dispose()
        {
            mProgram.Dispose();
        }
    }

    /// <summary>
    /// A front-end access client of handkeyclientcmd: a plain socket.
    /// </summary>
    public sealed class FrontEnd : IDisposable
    {
        private readonly TcpClient mClient = new TcpClient();
        private readonly StringBuilder mReceived = new StringBuilder();

        public FrontEnd(int pPort)
        {
            Stopwatch vWatch = Stopwatch.StartNew();
            // Connection attempts repeat every 100 ms while the server may not be listening yet.
            // Once 15 seconds have passed, the exception filter is false and the SocketException
            // propagates.
            while (!mClient.Connected)
            {
                try
                {
                    mClient.Connect("127.0.0.1", pPort);
                }
                catch (SocketException) when (vWatch.Elapsed.TotalSeconds < 15)
                {
                    Thread.Sleep(100);
                }
            }
        }

        public void Send(string pText)
        {
            // ASCII encoding turns any non-ASCII character into '?'.
            byte[] vBytes = Encoding.ASCII.GetBytes(pText);
            mClient.GetStream().Write(vBytes, 0, vBytes.Length);
        }

        /// <summary>
        /// Everything received so far, once it holds the text.
        /// </summary>
        public string WaitFor(string pText, int pSeconds = 15)
        {
            Stopwatch vWatch = Stopwatch.StartNew();
            byte[] vBuffer = new byte[4096];
            // With a 200 ms timeout, Read throws an IOException when nothing arrives. That
            // exception is swallowed below, so the loop can recheck the deadline.
            mClient.ReceiveTimeout = 200;
            while (!mReceived.ToString().Contains(pText))
            {
                Assert.True(vWatch.Elapsed.TotalSeconds < pSeconds, $"'{pText}' not received:\n{mReceived}");
                try
                {
                    int vSize = mClient.GetStream().Read(vBuffer, 0, vBuffer.Length);
                    // A Read of zero bytes means the peer closed the connection, so the text can
                    // no longer arrive.
                    Assert.True(vSize > 0, $"'{pText}' not received before the end:\n{mReceived}");
                    mReceived.Append(Encoding.UTF8.GetString(vBuffer, 0, vSize));
                }
                catch (IOException)
                {
                }
            }
            return mReceived.ToString();
        }

        /// <summary>
        /// Drops the connection at once, as a front end that is gone.
        /// </summary>
        public void Reset()
        {
            // A zero linger time makes Close reset the connection instead of shutting it down in
            // order.
            mClient.LingerState = new LingerOption(true, 0);
            mClient.Close();
        }

        public void Dispose()
        {
            mClient.Close();
        }
    }
}
