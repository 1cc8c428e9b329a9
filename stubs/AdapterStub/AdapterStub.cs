using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace OpticsLib
{
    /// <summary>
    /// Stand-in for the USB-I2C adapter with a transceiver module behind it, which can't be had
    /// here. It opens a pseudo-terminal whose other end OpticsDevice opens as its serial port, and
    /// answers the adapter's frames: setup (5A ...), mode select (63 MODE), and reads and writes
    /// (55 ADDR REG COUNT [DATA], 56 ADDR 00 REG COUNT [DATA]; an odd ADDR reads) of a 256-byte
    /// memory per mode and I2C address. The upper half of XFP A0 follows the page in register 7F.
    /// </summary>
    public class AdapterStub
    {
        [DllImport("libc")] static extern int posix_openpt(int flags);
        [DllImport("libc")] static extern int grantpt(int fd);
        [DllImport("libc")] static extern int unlockpt(int fd);
        [DllImport("libc")] static extern IntPtr ptsname(int fd);
        [DllImport("libc")] static extern int open(string path, int flags);
        [DllImport("libc")] static extern int tcgetattr(int fd, byte[] termios);
        [DllImport("libc")] static extern void cfmakeraw(byte[] termios);
        [DllImport("libc")] static extern int tcsetattr(int fd, int when, byte[] termios);
        [DllImport("libc")] static extern IntPtr read(int fd, byte[] buffer, IntPtr count);
        [DllImport("libc")] static extern IntPtr write(int fd, byte[] buffer, IntPtr count);

        const int ReadWriteNoControllingTerminal = 2 | 0x100;   // O_RDWR | O_NOCTTY

        readonly int master;
        readonly Dictionary<int, byte[]> memories = new Dictionary<int, byte[]>();
        byte mode;

        /// <summary>The port to give InitDevice.</summary>
        public readonly string PortName;

        /// <summary>Only a test sets it: the module then refuses each write, answering 0.</summary>
        public volatile bool RefuseWrites;

        public AdapterStub()
        {
            master = posix_openpt(ReadWriteNoControllingTerminal);
            grantpt(master);
            unlockpt(master);
            PortName = Marshal.PtrToStringAnsi(ptsname(master));
            // The stand-in keeps the port open itself, so that the pair stays up while
            // OpticsDevice closes and opens it again.
            int port = open(PortName, ReadWriteNoControllingTerminal);
            var termios = new byte[64];
            tcgetattr(port, termios);
            cfmakeraw(termios);
            tcsetattr(port, 0, termios);
            new Thread(Answer) { IsBackground = true }.Start();
        }

        public static void Main()
        {
            var adapter = new AdapterStub();
            Console.WriteLine("Adapter stand-in on " + adapter.PortName + ": give this port to InitDevice; Enter stops it.");
            if (Console.ReadLine() == null) Thread.Sleep(Timeout.Infinite);
        }

        byte Next()
        {
            var buffer = new byte[1];
            while ((long)read(master, buffer, (IntPtr)1) != 1) Thread.Sleep(10);
            return buffer[0];
        }

        void Send(params byte[] bytes)
        {
            write(master, bytes, (IntPtr)bytes.Length);
        }

        void Answer()
        {
            while (true)
            {
                switch (Next())
                {
                    case 0x5a:    // 5A 02 60 and 5A 02 10 B0 are answered with 2 bytes, 5A 01 00 00 with 3
                        if (Next() == 1)
                        {
                            Next();
                            Next();
                            Send(0, 0, 0);
                        }
                        else
                        {
                            if (Next() == 0x10) Next();
                            Send(0, 0);
                        }
                        break;
                    case 0x63:
                        mode = Next();
                        Send(mode);
                        break;
                    case 0x55:
                        Access(Next(), Next());
                        break;
                    case 0x56:
                        byte address = Next();
                        Next();
                        Access(address, Next());
                        break;
                }
            }
        }

        void Access(byte address, byte register)
        {
            int count = Next();
            if ((address & 1) == 1)
            {
                var reply = new byte[count];
                for (int i = 0; i < count; i++)
                {
                    int at = (register + i) & 0xff;
                    reply[i] = Memory(address, at)[at];
                }
                Send(reply);
            }
            else
            {
                byte data = Next();
                if (!RefuseWrites) Memory(address, register)[register] = data;
                Send((byte)(RefuseWrites ? 0 : 1));
            }
        }

        byte[] Memory(int address, int register)
        {
            int key = mode << 8 | address & 0xfe;
            if (mode == 2 && key == 0x2a0 && register > 0x7f)
            {
                key |= (Memory(address, 0x7f)[0x7f] + 1) << 16;
            }
            byte[] memory;
            if (!memories.TryGetValue(key, out memory)) memories[key] = memory = new byte[256];
            return memory;
        }
    }
}
