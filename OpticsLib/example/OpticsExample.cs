using System;

namespace OpticsLib
{
    /// <summary>
    /// Opens the adapter on the port given, reads the first bytes of the SFP A0 map, writes one
    /// byte at 0x60 and reads it back.
    /// </summary>
    static class OpticsExample
    {
        static int Main(string[] args)
        {
            var device = new OpticsDevice();
            if (device.InitDevice(args[0]) != 0)
            {
                Console.WriteLine("Cannot open " + args[0]);
                return 1;
            }
            byte[] map = device.AccessDevice(0, 0, 0, 0, 0, 0, 8);
            Console.WriteLine("SFP A0 0x00-0x07: " + BitConverter.ToString(map, 0, 8));
            byte[] written = device.AccessDevice(0, 1, 0, 0, 0x60, 0x42, 0);
            Console.WriteLine("Wrote 0x42 at 0x60, status 0x" + written[256].ToString("x2"));
            map = device.AccessDevice(0, 0, 0, 0, 0x60, 0, 1);
            Console.WriteLine("Read back at 0x60: 0x" + map[0x60].ToString("x2"));
            return 0;
        }
    }
}
