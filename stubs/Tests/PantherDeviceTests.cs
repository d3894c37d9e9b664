using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace Stubs.Tests
{
    /// <summary>
    /// The device stand-in (stubs/start-device.sh), started alone, answers frames written to its COMn
    /// port through System.IO.Ports.SerialPort under Mono (in the SerialRelay child process, which
    /// runs with the pseudo-terminal shim in LD_PRELOAD), as the program's Utilities.vb reads them.
    /// </summary>
    public class PantherDeviceTests
    {
        const string RemoteA = "0013A20040A1C410";
        const string RemoteB = "0013A20040A1C7B2";

        [Fact]
        public void AnswersPanIdQueryAndSerialNumberRequests()
        {
            using (var device = new DeviceSession("COM7"))
            {
                // Get_Current_Addresses: local AT "ID" with frame id 2, answered by 0x88 / frame 2,
                // the two value bytes just before the checksum.
                byte[] id = device.Exchange(ApiFrame(0x08, 2, "", "4944"), 1)[0];
                Assert.Equal(0x88, id[3]);
                Assert.Equal(2, id[4]);
                Assert.Equal("ID", Encoding.ASCII.GetString(id, 5, 2));
                Assert.Equal(0, id[7]);
                Assert.Equal(11, id.Length);

                // Get_Serial_Number: TX64 "0000000002000A00", answered by a TX status then the
                // remote's RX64 frame; bytes 14..29 up to the first 0, less the last character.
                string serialA = SerialNumber(device.Exchange(ApiFrame(0x00, 1, RemoteA, "0000000002000A00"), 2), RemoteA);
                string serialB = SerialNumber(device.Exchange(ApiFrame(0x00, 1, RemoteB, "0000000002000A00"), 2), RemoteB);
                Assert.Equal("PX2041", serialA);
                Assert.Equal("PX3187", serialB);
            }
        }

        static string SerialNumber(byte[][] frames, string remote)
        {
            Assert.Equal(0x89, frames[0][3]);
            Assert.Equal(1, frames[0][4]);
            Assert.Equal(0, frames[0][5]);
            byte[] reply = frames[1];
            Assert.Equal(0x80, reply[3]);
            Assert.Equal(remote, ToHex(reply.Skip(4).Take(8).ToArray()));
            var serial = new StringBuilder();
            for (int i = 14; i <= 29 && reply[i] != 0 && reply[i] != 255; i++)
                serial.Append((char)reply[i]);
            return serial.ToString(0, serial.Length - 1);
        }

        /// <summary>A frame as Create_API_Packet builds it (64-bit address for API 0x00 and
        /// 0x17, plus an options byte for 0x00).</summary>
        static byte[] ApiFrame(byte api, byte frameId, string address, string command)
        {
            var body = new MemoryStream();
            body.WriteByte(api);
            body.WriteByte(frameId);
            if (api == 0x00 || api == 0x17)
                body.Write(FromHex(address), 0, 8);
            if (api == 0x00)
                body.WriteByte(0);
            byte[] cmd = FromHex(command);
            body.Write(cmd, 0, cmd.Length);
            byte[] b = body.ToArray();
            var packet = new byte[b.Length + 4];
            packet[0] = 0x7E;
            packet[1] = (byte)(b.Length >> 8);
            packet[2] = (byte)b.Length;
            b.CopyTo(packet, 3);
            packet[packet.Length - 1] = (byte)(0xFF - (b.Sum(x => x) & 0xFF));
            return packet;
        }

        internal static string ToHex(byte[] bytes) => string.Concat(bytes.Select(b => b.ToString("X2")));

        internal static byte[] FromHex(string hex) =>
            Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();

        /// <summary>Starts the device stand-in in a fresh folder and opens its port through the
        /// relay; stops both when disposed.</summary>
        sealed class DeviceSession : IDisposable
        {
            readonly string folder;
            readonly string port;
            readonly Process relay;

            public DeviceSession(string port)
            {
                this.port = port;
                folder = Path.Combine(Path.GetTempPath(), "stubs-tests-" + Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(folder);
                try
                {
                    relay = Start();
                }
                catch
                {
                    StopDevice();
                    throw;
                }
            }

            Process Start()
            {
                string stubs = FindStubs();
                string shim = Run("bash", "\"" + Path.Combine(stubs, "start-device.sh") + "\" \"" + folder + "\" " + port).Trim();
                Assert.True(File.Exists(shim), "start-device.sh printed no shim path: " + shim);

                var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SerialRelay.exe") + "\" " + port)
                {
                    WorkingDirectory = folder,
                    UseShellExecute = false,
                    RedirectStandardInput = true,
                    RedirectStandardOutput = true,
                };
                start.EnvironmentVariables["LD_PRELOAD"] = shim;
                Process process = Process.Start(start);
                string opened = process.StandardOutput.ReadLine();
                if (opened != "open")
                {
                    if (!process.WaitForExit(5000))
                        process.Kill();
                    Assert.Equal("open", opened);
                }
                return process;
            }

            /// <summary>Writes one frame and reads the given number of reply frames.</summary>
            public byte[][] Exchange(byte[] frame, int replies)
            {
                Command("w " + ToHex(frame));
                var frames = new byte[replies][];
                for (int i = 0; i < replies; i++)
                {
                    byte[] head = FromHex(Command("r 3 2000").Substring(2));
                    Assert.True(head.Length == 3 && head[0] == 0x7E, "no frame start in reply " + i);
                    int length = (head[1] << 8) | head[2];
                    byte[] rest = FromHex(Command("r " + (length + 1) + " 2000").Substring(2));
                    Assert.Equal(length + 1, rest.Length);
                    byte[] whole = head.Concat(rest).ToArray();
                    Assert.Equal(0xFF - (whole.Skip(3).Take(length).Sum(x => x) & 0xFF), whole[whole.Length - 1]);
                    frames[i] = whole;
                }
                return frames;
            }

            string Command(string line)
            {
                relay.StandardInput.WriteLine(line);
                relay.StandardInput.Flush();
                return relay.StandardOutput.ReadLine();
            }

            public void Dispose()
            {
                try
                {
                    if (!relay.HasExited)
                    {
                        relay.StandardInput.WriteLine("q");
                        relay.StandardInput.Flush();
                        if (!relay.WaitForExit(5000))
                            relay.Kill();
                    }
                }
                finally
                {
                    StopDevice();
                }
            }

            void StopDevice()
            {
                string pidFile = Path.Combine(folder, "." + port + ".pid");
                if (File.Exists(pidFile))
                    using (var kill = Process.Start(new ProcessStartInfo("kill", File.ReadAllText(pidFile).Trim()) { UseShellExecute = false }))
                        kill.WaitForExit();
                for (int i = 0; i < 50 && File.Exists(Path.Combine(folder, port)); i++)
                    System.Threading.Thread.Sleep(100);
                try { Directory.Delete(folder, true); } catch (IOException) { }
            }

            static string FindStubs()
            {
                var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                for (; dir != null; dir = dir.Parent)
                {
                    if (File.Exists(Path.Combine(dir.FullName, "start-device.sh")))
                        return dir.FullName;
                    if (File.Exists(Path.Combine(dir.FullName, "stubs", "start-device.sh")))
                        return Path.Combine(dir.FullName, "stubs");
                }
                throw new FileNotFoundException("stubs/start-device.sh not found above " + AppDomain.CurrentDomain.BaseDirectory);
            }

            static string Run(string file, string arguments)
            {
                var start = new ProcessStartInfo(file, arguments)
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                };
                using (var process = Process.Start(start))
                {
                    string output = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    Assert.True(process.ExitCode == 0, file + " " + arguments + " failed with exit code " + process.ExitCode);
                    return output;
                }
            }
        }
    }
}
