// Test helper for Stubs.Tests: opens a serial port with System.IO.Ports.SerialPort, as the
// program does (9600 8N1, port name COMn resolved in the current folder by Mono), and relays
// between the test and the port. It runs in its own mono process so that it can be started with
// LD_PRELOAD set to the pseudo-terminal shim (stubs/ptyshim.c).
//
// Usage: mono SerialRelay.exe PORT   (run in the folder holding the PORT link)
// Prints "open" once the port is open (or "error <message>" and exits 1), then reads commands
// from standard input, one per line:
//   w <hex>          write these bytes
//   t <text>         write the text followed by a carriage return
//   r <count> <ms>   read until <count> bytes have come or <ms> milliseconds have passed;
//                    prints "d <hex>" with what was read (polling BytesToRead: under Mono
//                    DataReceived never fires)
//   q                close the port and exit
using System;
using System.Diagnostics;
using System.IO.Ports;
using System.Text;
using System.Threading;

static class Program
{
    static int Main(string[] args)
    {
        var port = new SerialPort(args[0], 9600, Parity.None, 8, StopBits.One);
        try
        {
            port.Open();
        }
        catch (Exception ex)
        {
            Console.WriteLine("error " + ex.GetType().Name + ": " + ex.Message);
            return 1;
        }
        Console.WriteLine("open");
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            string[] parts = line.Split(new[] { ' ' }, 2);
            switch (parts[0])
            {
                case "w":
                    byte[] data = FromHex(parts[1]);
                    port.Write(data, 0, data.Length);
                    Console.WriteLine("ok");
                    break;
                case "t":
                    string text = parts[1] + "\r";
                    port.Write(text.ToCharArray(), 0, text.Length);
                    Console.WriteLine("ok");
                    break;
                case "r":
                    string[] counts = parts[1].Split(' ');
                    Console.WriteLine("d " + Read(port, int.Parse(counts[0]), int.Parse(counts[1])));
                    break;
                case "q":
                    port.Close();
                    return 0;
            }
        }
        port.Close();
        return 0;
    }

    static string Read(SerialPort port, int count, int milliseconds)
    {
        var received = new StringBuilder();
        var clock = Stopwatch.StartNew();
        int total = 0;
        while (total < count && clock.ElapsedMilliseconds < milliseconds)
        {
            int waiting = port.BytesToRead;
            if (waiting == 0)
            {
                Thread.Sleep(5);
                continue;
            }
            var buffer = new byte[Math.Min(waiting, count - total)];
            int read = port.Read(buffer, 0, buffer.Length);
            for (int i = 0; i < read; i++)
                received.Append(buffer[i].ToString("X2"));
            total += read;
        }
        return received.ToString();
    }

    static byte[] FromHex(string hex)
    {
        var bytes = new byte[hex.Length / 2];
        for (int i = 0; i < bytes.Length; i++)
            bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
        return bytes;
    }
}
