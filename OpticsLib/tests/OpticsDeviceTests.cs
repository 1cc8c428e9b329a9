/*
 * Runs OpticsDevice over the port named by a shared AdapterStub and checks what AccessDevice
 * returns. Most tests open a fresh device with Open, write bytes, then read them back and check
 * both the map slot and the status byte at index 256. Tests that touch the port run inside Within,
 * so a blocked spin loop fails the test instead of hanging the run. The adapter object is static,
 * so any flag a test sets on it must be restored before the test ends.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace OpticsLib
{
    /// <summary>
    /// Runs OpticsDevice against the stand-in adapter; the process needs LD_PRELOAD naming
    /// stubs/ptyioctl.so. OpticsDevice waits for ever on an unanswered frame, so each test has a
    /// time limit.
    /// </summary>
    public class OpticsDeviceTests
    {
        /// <summary>
        /// A single instance serves every test in the class, so bytes written by one test may still
        /// be there in the next.
        /// </summary>
        static readonly AdapterStub Adapter = new AdapterStub();

        static void Within(Action test)
        {
            // An assertion that fails inside the task comes back wrapped in an AggregateException
            // from Wait.
            Assert.True(Task.Run(test).Wait(TimeSpan.FromSeconds(60)), "the adapter left a frame unanswered");
        }

        static OpticsDevice Open()
        {
            // Each call costs at least one second, because InitDevice sleeps after its three setup
            // commands.
            var device = new OpticsDevice();
            Assert.Equal(0, device.InitDevice(Adapter.PortName));
            return device;
        }

        [Fact]
        public void InitDevice_sets_up_the_adapter_and_switches_ports()
        {
            // The second InitDevice closes the port opened by Open before it opens the new
            // adapter's port.
            Within(() => Assert.Equal(0, Open().InitDevice(new AdapterStub().PortName)));
        }

        [Fact]
        public void InitDevice_returns_1_when_the_port_cannot_be_opened()
        {
            // Opening fails before any spin loop runs, so this test needs no time limit.
            Assert.Equal(1, new OpticsDevice().InitDevice("/dev/no-such-port"));
        }

        [Fact]
        public void A_written_byte_reads_back_from_each_module()
        {
            Within(() =>
            {
                var device = Open();
                Assert.Equal(1, device.AccessDevice(0, 1, 0, 0, 0x10, 0x11, 0)[256]);
                Assert.Equal(1, device.AccessDevice(0, 1, 1, 0, 0x10, 0x22, 0)[256]);
                // The XFP write path sends no mode select, so this call puts the adapter in XFP
                // mode and selects page 1 first.
                device.XFPTriggerSwitchSetPageNumSetPassword(1);
                Assert.Equal(1, device.AccessDevice(1, 1, 0, 0, 0x90, 0x33, 0)[256]);
                Assert.Equal(1, device.AccessDevice(2, 1, 0, 0, 0x20, 0x44, 0)[256]);

                byte[] sfpA0 = device.AccessDevice(0, 0, 0, 0, 0x10, 0, 1);
                // A one-byte read fills only its own slot, so 0x11 stays 0xa5 and the status is 1.
                Assert.Equal(new byte[] { 0x11, 0xa5, 1 }, new[] { sfpA0[0x10], sfpA0[0x11], sfpA0[256] });
                Assert.Equal(0x22, device.AccessDevice(0, 0, 1, 0, 0x10, 0, 1)[0x10]);
                Assert.Equal(0x33, device.AccessDevice(1, 0, 0, 1, 0x90, 0, 1)[0x90]);
                // 0x90 is in the paged upper half, so page 0 must not show the byte written under
                // page 1.
                Assert.NotEqual(0x33, device.AccessDevice(1, 0, 0, 0, 0x90, 0, 1)[0x90]);
                Assert.Equal(0x44, device.AccessDevice(2, 0, 0, 0, 0x20, 0, 1)[0x20]);
            });
        }

        [Fact]
        public void A_whole_map_read_reaches_address_255()
        {
            Within(() =>
            {
                var device = Open();
                // Address 0xff is the byte a whole-map read fetches on its own after its loop
                // stops at 254.
                device.AccessDevice(2, 1, 0, 0, 0xff, 0x55, 0);
                byte[] map = device.AccessDevice(2, 0, 0, 0, 0, 0, 0);
                Assert.Equal(new byte[] { 0x55, 1 }, new[] { map[255], map[256] });
            });
        }

        [Fact]
        public void A_refused_write_reports_0xf0()
        {
            Within(() =>
            {
                var device = Open();
                Adapter.RefuseWrites = true;
                try
                {
                    Assert.Equal(0xf0, device.AccessDevice(0, 1, 0, 0, 0x30, 0x01, 0)[256]);
                }
                finally
                {
                    // Resetting the flag here keeps refused writes from reaching later tests on
                    // the shared adapter.
                    Adapter.RefuseWrites = false;
                }
            });
        }

        [Fact]
        public void An_unknown_device_or_direction_sends_nothing_and_returns_0xa5()
        {
            // The port was never opened, so any traffic would throw.
            var device = new OpticsDevice();
            Assert.All(device.AccessDevice(3, 0, 0, 0, 0, 0, 1), b => Assert.Equal(0xa5, b));
            Assert.All(device.AccessDevice(0, 2, 0, 0, 0, 0, 1), b => Assert.Equal(0xa5, b));
        }

        [Fact]
        public void A_partial_read_may_end_at_address_255_but_not_pass_it()
        {
            Within(() =>
            {
                var device = Open();
                device.AccessDevice(0, 1, 0, 0, 0xff, 0x66, 0);
                device.AccessDevice(2, 1, 0, 0, 0xff, 0x77, 0);
                // 0x80 plus 0x80 is exactly 256, so the last byte lands at 0xff and the checked
                // increment is skipped.
                Assert.Equal(0x66, device.AccessDevice(0, 0, 0, 0, 0x80, 0, 0x80)[0xff]);
                Assert.Equal(1, device.AccessDevice(1, 0, 0, 0, 0x80, 0, 0x80)[256]);
                Assert.Equal(0x77, device.AccessDevice(2, 0, 0, 0, 0x80, 0, 0x80)[0xff]);
                // 250 plus 10 is 260, which passes 256, so the checked cast throws.
                Assert.Throws<OverflowException>(() => device.AccessDevice(0, 0, 0, 0, 250, 0, 10));
            });
        }

        [Fact]
        public void The_XFP_password_goes_out_for_pages_1_and_2_only_while_enabled()
        {
            Within(() =>
            {
                var device = Open();
                byte[] location = { 0x7b, 0x7c, 0x7d, 0x7e };
                // Reading with page 0 is enough, because 0x7b to 0x7e lie below register 0x7f and
                // are not paged.
                Func<byte[]> stored = () => device.AccessDevice(1, 0, 0, 0, 0x7b, 0, 4).Skip(0x7b).Take(4).ToArray();

                device.SetXFPPasswordAndEnableUseOfPassword(location, new byte[] { 1, 2, 3, 4 });
                device.XFPTriggerSwitchSetPageNumSetPassword(0);
                Assert.NotEqual(new byte[] { 1, 2, 3, 4 }, stored());
                device.XFPTriggerSwitchSetPageNumSetPassword(1);
                Assert.Equal(new byte[] { 1, 2, 3, 4 }, stored());
                device.SetXFPPasswordAndEnableUseOfPassword(location, new byte[] { 5, 6, 7, 8 });
                device.XFPTriggerSwitchSetPageNumSetPassword(2);
                Assert.Equal(new byte[] { 5, 6, 7, 8 }, stored());

                device.SetXFPPasswordAndEnableUseOfPassword(location, new byte[] { 9, 9, 9, 9 });
                device.XFPDisableUseOfPassword();
                device.XFPTriggerSwitchSetPageNumSetPassword(1);
                // Disabling leaves the stored 9s unsent, so the bytes from page 2 remain.
                Assert.Equal(new byte[] { 5, 6, 7, 8 }, stored());
            });
        }
    }
}
