/*
 * Reads and writes the EEPROMs of SFP, XFP and CGMB optical modules through a serial adapter, one
 * register byte per command frame. InitDevice opens the port and sends setup frames, and has to
 * succeed before anything else is called. AccessDevice picks a sequence by device id and
 * direction: a 0x63 frame selects the target, then each byte is fetched or written with its own
 * frame and a one-byte reply. XFPTriggerSwitchSetPageNumSetPassword selects XFP access and a page,
 * and writes the four-byte password that the two password methods store or disable. Every exchange
 * spins until its reply bytes arrive and then sleeps a fixed delay.
 */
using System;
using System.IO.Ports;
using System.Threading;

namespace OpticsLib
{
    /// <summary>
    /// Has no locking, and every method writes a frame and then waits on the shared port for its
    /// reply, so two threads calling at once would interleave frames and consume each other's
    /// replies.
    /// </summary>
    public class OpticsDevice
    {
        /// <summary>
        /// Starts as an unopened port and is replaced by InitDevice; SerialPort throws
        /// InvalidOperationException on Write or BytesToRead while closed, so every other method
        /// fails until InitDevice returns 0.
        /// </summary>
        SerialPort USB_I2C = new SerialPort();

        /// <summary>
        /// XFPPassword[i] is written to register XFPPasswordLocation[i], in index order 0 to 3.
        /// </summary>
        byte[] XFPPasswordLocation = new byte[4];
        byte[] XFPPassword = new byte[4];
        /// <summary>
        /// Read only by XFPTriggerSwitchSetPageNumSetPassword, so AccessDevice never sends the
        /// password, even for XFP writes.
        /// </summary>
        bool XFPUsePassword = false;

        /// <summary>
        /// Selects XFP access, switches the module to page XFPPageNum, and writes the four stored
        /// password bytes only when the password is enabled and the page is 1 or 2. For any other
        /// page, or with the password disabled, it stops after the page select. Reply bytes are
        /// read and discarded, not checked, and nothing is returned.
        /// </summary>
        public void XFPTriggerSwitchSetPageNumSetPassword(byte XFPPageNum)
        {
            // Far larger than the five bytes any frame here uses; each reply is read into index 0,
            // overwriting the command byte that the next frame sets again.
            byte[] BytestoSend = new byte[401];

            BytestoSend[0] = 0x63;    //From the QSFP uController Manual
            BytestoSend[1] = 0x02;
            // Every frame is followed by a spin on BytesToRead and a one-byte read. The spin ends
            // only when a byte arrives, so ReadTimeout does not bound it. Reading the reply
            // matters: left in the buffer, it would let the next spin pass at once on a stale
            // byte.
            USB_I2C.Write(BytestoSend, 0, 2);

            while (USB_I2C.BytesToRead < 1);
            USB_I2C.Read(BytestoSend, 0, 1);

            System.Threading.Thread.Sleep(6);

            // Page select sends 0x55, address 0xa0, register 0x7f, 0x01 and the page number, the
            // same layout AccessDevice uses for its single-byte writes.
            BytestoSend[0] = (byte)0x55;    //QSFP Page Select (page)
            BytestoSend[1] = (byte)0xa0;
            BytestoSend[2] = (byte)0x7f;
            BytestoSend[3] = (byte)0x01;
            BytestoSend[4] = XFPPageNum;
            USB_I2C.Write(BytestoSend, 0, 5);

            while (USB_I2C.BytesToRead < 1) ;
            USB_I2C.Read(BytestoSend, 0, 1);

            // Waits 100 ms after the page change before any password byte goes out; the XFP read
            // in AccessDevice waits only 6 ms after the same frame.
            System.Threading.Thread.Sleep(100);

            if (XFPUsePassword == true)
            {
                // Pages 1 and 2 run identical four-write sequences, so a change to one branch has
                // to be repeated in the other to keep them matching.
                if (XFPPageNum == 1)
                {
                    // Each password byte is its own single-byte write to its stored location,
                    // followed by a reply wait and a 100 ms pause, so the password adds at least
                    // 400 ms to the call.
                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[0];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[0];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[1];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[1];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[2];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[2];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[3];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[3];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);
                }
                else if (XFPPageNum == 2)
                {
                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[0];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[0];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[1];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[1];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[2];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[2];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);

                    BytestoSend[0] = (byte)0x55;    //Send QSFP Password "WRITE Cmd" 
                    BytestoSend[1] = (byte)0xa0;
                    BytestoSend[2] = XFPPasswordLocation[3];
                    BytestoSend[3] = (byte)0x01;
                    BytestoSend[4] = XFPPassword[3];
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1) ;
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(100);
                }
            }
        }

        /// <summary>
        /// Copies only the first four bytes of each array, so later changes to the caller's arrays
        /// don't reach the stored values. Array.Copy throws ArgumentNullException for null and
        /// ArgumentException for an array shorter than four; then the flag keeps its old value,
        /// though Location may already have been copied. The bytes are sent on the next
        /// XFPTriggerSwitchSetPageNumSetPassword call for page 1 or 2.
        /// </summary>
        public void SetXFPPasswordAndEnableUseOfPassword(byte[] Location, byte[] Password)
        {
            Array.Copy(Location, 0, XFPPasswordLocation, 0, 4);
            Array.Copy(Password, 0, XFPPassword, 0, 4);
            XFPUsePassword = true;
        }

        /// <summary>
        /// Clears only the flag; the stored location and password bytes stay in the fields.
        /// </summary>
        public void XFPDisableUseOfPassword()
        {
            XFPUsePassword = false;
        }


        /// <summary>
        /// Reports through a 257-byte buffer: indexes 0 to 255 hold read bytes at their register
        /// address and index 256 holds status. DevID picks SFP (0), XFP (1) or CGMB (2); ReadWrite
        /// picks read (0) or write (1). Any other pair sends nothing and returns every byte as
        /// 0xa5, status included. XFPPageNum is used only by the XFP read, and SFPDevAddress only
        /// by the SFP branches.
        /// </summary>
        public byte[] AccessDevice(byte DevID,byte ReadWrite,byte SFPDevAddress, byte XFPPageNum,byte IntAdd, byte DataToWrite, byte BytesToRead)
        {
            // Filled with 0xa5 so that registers a partial read doesn't reach, and an unmatched
            // DevID/ReadWrite pair, come back as 0xa5 instead of 0.
            byte[] SPITXdataToBBoard = new byte[257];
            byte[] BytestoSend = new byte[401];

            // Cnt is a byte and can't reach 256, so a full dump loops to 254 and fetches register
            // 0xff with a separate frame; a condition of Cnt < 256 would always hold and never
            // end.
            byte Cnt = 0;

            for (int i = 0; i < 257; i++)
            {
                SPITXdataToBBoard[i] = 0xa5;
            }

            //Reads on Devices 0 and 1 have to be sequential due to way QSP56Lpt works.
            if (DevID == 0 & ReadWrite == 0)    //Reading SFP EEPROM
            {
                System.Threading.Thread.Sleep(150);
                // The second byte of the 0x63 frame matches the DevID branch: 1 for SFP, 2 for
                // XFP, 3 for CGMB.
                BytestoSend[0] = 0x63;    //QSFP_Get_Status
                BytestoSend[1] = 0x01;    //Set Up SFP Access
                USB_I2C.Write(BytestoSend, 0, 2);
                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);

                System.Threading.Thread.Sleep(15);
                // BytesToRead 0 means a full dump of registers 0 to 255 and ignores IntAdd; any
                // other value reads that many consecutive registers starting at IntAdd.
                if (BytesToRead == 0)
                {
                    while (Cnt < 255)
                    {
                        BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                        // Reads use 0xa1 or 0xa3, the write addresses 0xa0 and 0xa2 with the low
                        // bit set; any nonzero SFPDevAddress picks the second.
                        if (SFPDevAddress == 0)
                        {
                            BytestoSend[1] = (byte)0xa1;
                        }
                        else
                        {
                            BytestoSend[1] = (byte)0xa3;
                        }
                        BytestoSend[2] = Cnt;
                        BytestoSend[3] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 4);

                        while (USB_I2C.BytesToRead < 1);
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[Cnt] = BytestoSend[0];
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(15);
                    }

                    // Without this frame, index 255 of a full dump would keep its 0xa5 fill.
                    BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                    if (SFPDevAddress == 0)
                    {
                        BytestoSend[1] = (byte)0xa1;
                    }
                    else
                    {
                        BytestoSend[1] = (byte)0xa3;
                    }
                    BytestoSend[2] = (byte)0xff;
                    BytestoSend[3] = (byte)0x01;
                    USB_I2C.Write(BytestoSend, 0, 4);

                    while (USB_I2C.BytesToRead < 1);
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(15);

                    SPITXdataToBBoard[255] = BytestoSend[0];
                }
                else
                {
                    // Each byte is stored at buffer[IntAdd], not packed from index 0: IntAdd 20
                    // with BytesToRead 3 fills indexes 20, 21 and 22 and leaves the rest 0xa5.
                    while (Cnt < BytesToRead)
                    {
                        BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                        if (SFPDevAddress == 0)
                        {
                            BytestoSend[1] = (byte)0xa1;
                        }
                        else
                        {
                            BytestoSend[1] = (byte)0xa3;
                        }
                        BytestoSend[2] = IntAdd;
                        BytestoSend[3] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 4);

                        while (USB_I2C.BytesToRead < 1);
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[IntAdd] = BytestoSend[0];
                        // The checked cast throws OverflowException once IntAdd would pass 255 with bytes
                        // still to read, so IntAdd + BytesToRead must not exceed 256. For example, IntAdd 250
                        // with BytesToRead 10 throws after the sixth byte, and no buffer is returned.
                        if (Cnt + 1 < BytesToRead)
                        {
                            IntAdd = checked((byte)(IntAdd + 1));
                        }
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(15);
                    }
                }
                // Reads set status 1 whatever the replies held; the data bytes carry no error
                // indication.
                SPITXdataToBBoard[256] = 1;
                //Following is XFP Specific code
            }
            else if (DevID == 1 & ReadWrite == 0) //Reading XFP EEPROM
            {
                // Selects XFP access and the page itself, as XFPTriggerSwitchSetPageNumSetPassword
                // does, but with 6 ms pauses and without sending the stored password.
                BytestoSend[0] = 0x63;    //QSFP_Get_Status
                BytestoSend[1] = 0x02;    //Set Up XFP Access
                USB_I2C.Write(BytestoSend, 0, 2);
                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);

                System.Threading.Thread.Sleep(6);
                BytestoSend[0] = (byte)0x55;    //QSFP Page Select (page)
                BytestoSend[1] = (byte)0xa0;
                BytestoSend[2] = (byte)0x7f;
                BytestoSend[3] = (byte)0x01;
                BytestoSend[4] = XFPPageNum;
                USB_I2C.Write(BytestoSend, 0, 5);

                while (USB_I2C.BytesToRead < 1) ;
                USB_I2C.Read(BytestoSend, 0, 1);

                System.Threading.Thread.Sleep(6);

                if (BytesToRead == 0)
                {
                    while (Cnt < 255)
                    {
                        BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                        // XFP reads always address 0xa1; SFPDevAddress has no effect in this
                        // branch.
                        BytestoSend[1] = (byte)0xa1;
                        BytestoSend[2] = Cnt;
                        BytestoSend[3] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 4);

                        while (USB_I2C.BytesToRead < 1) ;
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[Cnt] = BytestoSend[0];
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(6);
                    }
                    BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                    BytestoSend[1] = (byte)0xa1;
                    BytestoSend[2] = (byte)0xff;
                    BytestoSend[3] = (byte)0x01;
                    USB_I2C.Write(BytestoSend, 0, 4);

                    while (USB_I2C.BytesToRead < 1);
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(6);

                    SPITXdataToBBoard[255] = BytestoSend[0];
                }
                else
                {
                    while (Cnt < BytesToRead)
                    {
                        BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                        BytestoSend[1] = (byte)0xa1;
                        BytestoSend[2] = IntAdd;
                        BytestoSend[3] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 4);

                        while (USB_I2C.BytesToRead < 1) ;
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[IntAdd] = BytestoSend[0];
                        // Same address-indexed storage and the same IntAdd + BytesToRead limit of
                        // 256 as the SFP partial read.
                        if (Cnt + 1 < BytesToRead)
                        {
                            IntAdd = checked((byte)(IntAdd + 1));
                        }
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(6);
                    }
                }
                SPITXdataToBBoard[256] = 1;
            }
            else if (DevID == 2 & ReadWrite == 0)    //Reading CGMB EEPROM
            {
                BytestoSend[0] = 0x63;    //QSFP_Get_Status
                BytestoSend[1] = 0x03;    //Set Up CGMB Access
                USB_I2C.Write(BytestoSend, 0, 2);
                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);

                System.Threading.Thread.Sleep(6);

                if (BytesToRead == 0)
                {
                    while (Cnt < 255)   
                    {
                        // CGMB frames start with 0x56 and carry an extra 0x00 before the register
                        // byte, so reads are five bytes and writes six; reads use 0xaf and writes
                        // 0xae.
                        BytestoSend[0] = (byte)0x56;    //Send CGMB's Page address using "WRITE Cmd"
                        BytestoSend[1] = (byte)0xaf;
                        BytestoSend[2] = (byte)0x00;
                        BytestoSend[3] = Cnt;
                        BytestoSend[4] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 5);

                        while (USB_I2C.BytesToRead < 1) ;
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[Cnt] = BytestoSend[0];
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(6);
                    }
                    BytestoSend[0] = (byte)0x56;    //Send CGMB's Page address using "WRITE Cmd"
                    BytestoSend[1] = (byte)0xaf;
                    BytestoSend[2] = (byte)0x00;
                    BytestoSend[3] = (byte)0xff;
                    BytestoSend[4] = (byte)0x01;
                    USB_I2C.Write(BytestoSend, 0, 5);

                    while (USB_I2C.BytesToRead < 1);
                    USB_I2C.Read(BytestoSend, 0, 1);
                    System.Threading.Thread.Sleep(6);

                    SPITXdataToBBoard[255] = BytestoSend[0];
                }
                else
                {
                    while (Cnt < BytesToRead)
                    {
                        BytestoSend[0] = (byte)0x56;    //Send CGMB's Page address using "WRITE Cmd"
                        BytestoSend[1] = (byte)0xaf;
                        BytestoSend[2] = (byte)0x00;
                        BytestoSend[3] = IntAdd;
                        BytestoSend[4] = (byte)0x01;
                        USB_I2C.Write(BytestoSend, 0, 5);

                        while (USB_I2C.BytesToRead < 1);
                        USB_I2C.Read(BytestoSend, 0, 1);
                        SPITXdataToBBoard[IntAdd] = BytestoSend[0];
                        if (Cnt + 1 < BytesToRead)
                        {
                            IntAdd = checked((byte)(IntAdd + 1));
                        }
                        Cnt = (byte)(Cnt + 1);
                        System.Threading.Thread.Sleep(6);
                    }
                }
                SPITXdataToBBoard[256] = 1;
            }
            else if (DevID == 0 & ReadWrite == 1)    //Writing SFP EEPROM
            {
                // Selects SFP access before the single-byte write, with the same 150 ms lead-in as
                // the SFP read.
                System.Threading.Thread.Sleep(150);
                BytestoSend[0] = 0x63;
                BytestoSend[1] = 1;
                USB_I2C.Write(BytestoSend, 0, 2);
                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);
                System.Threading.Thread.Sleep(6);

                BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                if (SFPDevAddress == 0)
                {
                    BytestoSend[1] = (byte)0xa0;
                }
                else
                {
                    BytestoSend[1] = (byte)0xa2;
                }
                BytestoSend[2] = IntAdd;
                BytestoSend[3]  = (byte)0x01;
                BytestoSend[4] = DataToWrite;
                USB_I2C.Write(BytestoSend, 0, 5);

                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);

                // A reply byte of 0 is reported as 0xf0, any other value as 1; only index 256 is
                // set, so indexes 0 to 255 stay 0xa5.
                if (BytestoSend[0] == 0)
                {
                    SPITXdataToBBoard[256] = 0xf0;
                }
                else
                {
                    SPITXdataToBBoard[256] = 1;
                }   
                // Counting 150, 6 and 170 ms, each SFP write spends at least 326 ms asleep, so
                // writing 16 bytes one call at a time takes over 5 seconds.
                System.Threading.Thread.Sleep(170);

            }
            else if (DevID == 1 & ReadWrite == 1) //Writing XFP EEPROM
            {
                // Sends no 0x63 setup or page select of its own, so the write lands in whatever
                // access mode and page earlier calls left, such as
                // XFPTriggerSwitchSetPageNumSetPassword, the only path that sends the password.
                BytestoSend[0] = (byte)0x55;    //Send QSFP's Page address using "WRITE Cmd"
                BytestoSend[1] = (byte)0xa0;
                BytestoSend[2] = IntAdd;
                BytestoSend[3]  = (byte)0x01;
                BytestoSend[4] = DataToWrite;
                USB_I2C.Write(BytestoSend, 0, 5);

                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);

                if (BytestoSend[0] == 0)
                {
                    SPITXdataToBBoard[256] = 0xf0;
                }
                else
                {
                    SPITXdataToBBoard[256] = 1;
                }   
                System.Threading.Thread.Sleep(170);
            }
            else if (DevID == 2 & ReadWrite == 1)    //Writing CGMB EEPROM
            {

                // Sleeps 100 ms after selecting CGMB access and 70 ms after the write, 170 ms per
                // byte in all.
                BytestoSend[0] = 0x63;    //From the QSFP uController Manual
                BytestoSend[1] = 0x03;
                USB_I2C.Write(BytestoSend, 0, 2);

                while (USB_I2C.BytesToRead < 1);
                USB_I2C.Read(BytestoSend, 0, 1);
                System.Threading.Thread.Sleep(100);

                BytestoSend[0] = (byte)0x56;    //Send CGMB's Page address using "WRITE Cmd"
                BytestoSend[1] = (byte)0xae;
                BytestoSend[2] = (byte)0x00;
                BytestoSend[3] = IntAdd;
                BytestoSend[4] = (byte)0x01;
                BytestoSend[5] = DataToWrite;
                USB_I2C.Write(BytestoSend, 0, 6);

                while (USB_I2C.BytesToRead < 1) ;
                USB_I2C.Read(BytestoSend, 0, 1);
                if (BytestoSend[0] == 0)
                {
                    SPITXdataToBBoard[256] = 0xf0;
                }
                else
                {
                    SPITXdataToBBoard[256] = 1;
                }
                System.Threading.Thread.Sleep(70);
            }
            // Data and status share this buffer, so callers check index 256 before using indexes 0
            // to 255.
            return SPITXdataToBBoard;
        }

        /// <summary>
        /// Returns 0 after opening ComPortNum at 19200 baud, 8 data bits, no parity and two stop
        /// bits and sending three setup frames, or 1 if opening throws. On failure the field still
        /// holds the previous, now closed port, so other methods throw until a later call succeeds.
        /// Setup replies are not checked, so 0 means only that the port opened.
        /// </summary>
        public byte InitDevice(string ComPortNum)
        {
            byte ReturnCode = 0;
            if (USB_I2C.IsOpen)
            {
                // Closing any earlier port first lets InitDevice be called again, including with
                // the same port name.
                USB_I2C.Close();
            }
            try
            {
                // OpenSerialPort returns the port already open, so no Open call follows; this
                // needs a reference to the Microsoft.VisualBasic assembly.
                USB_I2C = new Microsoft.VisualBasic.Devices.Computer().Ports.OpenSerialPort(ComPortNum, 19200, Parity.None, 8, StopBits.Two);
            }
            catch (Exception)
            {
                ReturnCode = 1;
                return ReturnCode;
            }

            // Bounds only the Read calls; each Read here follows a spin that waits for enough
            // bytes, so the spins, not this timeout, decide how long a call can block.
            USB_I2C.ReadTimeout = 500;

            // Large enough for the four-byte longest setup frame and the three-byte longest reply,
            // which are read back into the same array.
            byte[] BytestoSend = new byte[11];

            BytestoSend[0] = 90;
            BytestoSend[1] = 2;
            BytestoSend[2] = 96;
            // The three setup frames are answered by two, two and three bytes, and each spin waits
            // for exactly that many, so no reply byte is left over to satisfy the next wait.
            USB_I2C.Write(BytestoSend, 0, 3);

            while (USB_I2C.BytesToRead < 2);
            USB_I2C.Read(BytestoSend, 0, 2);

            BytestoSend[0] = 90;
            BytestoSend[1] = 2;
            BytestoSend[2] = 16;
            BytestoSend[3] = 176;
            USB_I2C.Write(BytestoSend, 0, 4);

            while (USB_I2C.BytesToRead < 2);
            USB_I2C.Read(BytestoSend, 0, 2);

            BytestoSend[0] = 90;
            BytestoSend[1] = 1;
            BytestoSend[2] = 0;
            BytestoSend[3] = 0;

            USB_I2C.Write(BytestoSend, 0, 4);

            while (USB_I2C.BytesToRead < 3);
            USB_I2C.Read(BytestoSend, 0, 3);
            // This one-second pause makes every successful InitDevice take at least 1 s.
            System.Threading.Thread.Sleep(1000);
            return ReturnCode;
        }
    }
}
