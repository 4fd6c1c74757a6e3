/*
 * Converts a ROM image into an upgrade file made of Intel-hex-style ASCII records behind a 78-byte
 * binary header. Run reads fourteen 16 KB pages into a dictionary. It writes the header, fixed
 * boot and EOF records, and then one address record plus 512 data records per page, followed by a
 * fixed footer. It then reopens the output to patch the header with the file length and with bytes
 * taken from page 0, and appends a 16-bit byte sum. Every failure ends in _DisplayUsage, which
 * prints usage and sets the process exit code.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ConvertROM
{
    public class Main
    {
        /// <summary>
        /// Exit codes handed to Environment.ExitCode: 1 for a bad argument count, 2 for any
        /// unexpected exception, 3 for an image shorter than a wanted page.
        /// </summary>
        private const int _WRONG_NUM_ARGUMENTS = 1;
        private const int _UNKNOWN_EXCEPTION = 2;
        private const int _IMAGE_TOO_SHORT = 3;
        private const int _NUM_ARGUMENTS = 2;
        /// <summary>
        /// One page is 16384 bytes, written as 512 records of 32 data bytes each (512 × 32 =
        /// 16384).
        /// </summary>
        private const int _PAGE_SIZE = 16384;
        private const int _LINES_PER_PAGE = 512;
        private const int _BYTES_PER_LINE = 32;

        [STAThread]
        public static void Run(string[] args)
        {
            // check number of arguments
            if (args.Length != _NUM_ARGUMENTS)
            {
                _DisplayUsage(_WRONG_NUM_ARGUMENTS, "Invalid number of arguments!");
                return;
            }

            int check = 0, index, lines, offset;
            string records, s;
            byte[] buffer, header;
            // Both start as null so the finally block closes only the streams that were actually
            // opened.
            FileStream romin = null, ugout = null;
            FileInfo ugoutInfo;
            string temp;
            int[] pageindex;
            var pages = new Dictionary<int, byte[]>();

            try
            {
                // initialize variables
                buffer = new byte[_PAGE_SIZE];
                romin = new FileStream(args[0], FileMode.Open, FileAccess.Read);

                // page indicies to save
                pageindex = new int[] { 0, 1, 2, 3, 4, 5, 6, 7, 24, 25, 26, 27, 28, 29 };

                // save wanted pages from ROM image
                for (index = 0; index <= pageindex.Length - 1; index++)
                {
                    // Page n starts at n × 16384, so page 24 starts at offset 393216.
                    romin.Seek(pageindex[index] * _PAGE_SIZE, SeekOrigin.Begin);
                    // A short image would otherwise leave earlier page bytes in the buffer.
                    if (romin.Read(buffer, 0, _PAGE_SIZE) != _PAGE_SIZE)
                        throw new ConvertException(_IMAGE_TOO_SHORT, "ROM image is too short!");
                    // Clone is needed because buffer is reused for every page; storing it directly
                    // would leave every entry pointing at the last page read.
                    pages.Add(pageindex[index], (byte[])buffer.Clone());
                }

                // open output file for writing
                ugout = new FileStream(args[1], FileMode.Create);

                // store header
                header = new byte[]
                {
                    0x2a, 0x2a, 0x54, 0x49, // "**TI"
                    0x46, 0x4c, 0x2a, 0x2a, // "FL**"
                    0x01, 0x10,
                    0x01, 0x88,
                    0x01, 0x12,
                    0x20,
                    0x06,
                    0x08,
                    // "basecode"
                    0x62, 0x61, 0x73, 0x65, 0x63, 0x6F, 0x64, 0x65,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00,
                    0x74, 0x23,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00,
                    0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00
                };
                // The header is 78 bytes; offsets 8–9 and 74–77 are placeholders that are patched
                // after the body is written.
                ugout.Write(header, 0, header.Length);

                // store boot code, not encrypted in file
                records = ":17000000800F0003801C80110280210180319180A0807F00038000A2" + Environment.NewLine;
                // ASCII gives one byte per character, so records.Length is also the number of
                // bytes written.
                ugout.Write(Encoding.ASCII.GetBytes(records), 0, records.Length);

                // store EOF record - empty
                records = ":00000001FF" + Environment.NewLine;
                ugout.Write(Encoding.ASCII.GetBytes(records), 0, records.Length);

                // page record prefix
                temp = ":0200000200";
                foreach (KeyValuePair<int, byte[]> pg in pages)
                {
                    // Type-02 address record: the data is 00 followed by the page number, and 252
                    // − page is its checksum, because 0x02 + 0x02 + page + checksum = 0x100. Page
                    // 24 (0x18) gives :020000020018E4.
                    records = temp + pg.Key.ToString("X2") + (252 - pg.Key).ToString("X2") + Environment.NewLine;
                    ugout.Write(Encoding.ASCII.GetBytes(records), 0, records.Length);
                    lines = 0;

                    // loop through each line
                    do
                    {
                        // compute start address of record
                        index = lines * _BYTES_PER_LINE;
                        if (pg.Key != 0)
                            index = index | _PAGE_SIZE;
                        check = _BYTES_PER_LINE;

                        // store record header data type and length
                        s = ":20" + index.ToString("X4") + "00";

                        // compute the checksum for the line by adding record length, address bytes
                        check += index & 0xff;
                        // check now holds the length plus both address bytes, and record type 00
                        // adds nothing. For 0x4000 that is 32 + 0x00 + 0x40 = 96; with all-zero
                        // data the low byte stays 0x60 and the emitted checksum is 0xA0.
                        check += ((index & 0xff00) >> 8) & 0xff;

                        // store each byte as a hex string
                        for (offset = 0; offset <= _BYTES_PER_LINE - 1; offset++)
                        {
                            // Masking with 0x3FFF strips the 0x4000 bit again, giving an offset of
                            // 0–16383 inside the page.
                            byte pagebyte = pg.Value[(index & (_PAGE_SIZE - 1)) + offset];
                            s += pagebyte.ToString("X2");
                            check += pagebyte;
                        }

                        // add checksum (2's complement) at end of the record
                        s += (((~(check & 0xff) & 0xff) + 1) & 0xff).ToString("X2") + Environment.NewLine;

                        // save it to file
                        ugout.Write(Encoding.ASCII.GetBytes(s), 0, s.Length);
                        lines = lines + 1;
                    }
                    while (!(lines == _LINES_PER_PAGE));
                }

                // EOF ":00000001FF"
                string footer = ":00000001FF" + Environment.NewLine +
                ":20000000020D40CF7436A89AE6DFF5F8D55F0CD2495E5DA2FFA73BFF21245857C90D73AFA0" + Environment.NewLine +
                ":20002000BC0B570877026BC4DBE4470F1BC3E96EE297A60C3A281135663791C5615B28DB23" + Environment.NewLine +
                ":20004000BA6951FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF49" + Environment.NewLine +
                ":00000001FF   -- CONVERT 2.6 --";
                // The footer records are written verbatim, and the text ends without a newline.
                ugout.Write(Encoding.ASCII.GetBytes(footer), 0, footer.Length);
                // Closing flushes the stream so that FileInfo below sees the full length.
                ugout.Close();

                // Get file size - update header to match
                ugoutInfo = new FileInfo(args[1]);
                // FileMode.Open without an access argument opens for read and write, which the
                // header patches and the sum loop both need.
                ugout = new FileStream(args[1], FileMode.Open);
                ugout.Seek(74, SeekOrigin.Begin);
                // Writes the first four of the eight bytes BitConverter gives for the long length,
                // which are the low half on little-endian machines; this leaves the position at
                // 78, where the sum loop starts.
                ugout.Write(BitConverter.GetBytes(ugoutInfo.Length), 0, 4);

                // Get checksum - update header to match
                check = 0;
                for (int i = 0; i < Convert.ToInt32(ugoutInfo.Length) - 78; i++)
                {
                    // Sums every byte after the 78-byte header.
                    check += ugout.ReadByte();
                }

                // After the loop the position is at the end of the file, so the low 16 bits of the
                // sum are appended as two trailing bytes. They are not counted in the length
                // already stored at 74.
                ugout.Write(BitConverter.GetBytes(Convert.ToUInt16(check & 0xffff)), 0, 2);

                // Get bytes from first page - update header to match
                byte[] bytes = pages[0];
                ugout.Seek(8, SeekOrigin.Begin);
                // Convert.ToByte(string) parses decimal text: a '1' at 0x64 writes 1 to header
                // offset 8, and "16" at 0x66–0x67 writes 16 to offset 9. Non-digit bytes throw
                // FormatException, which lands in the general handler with exit code 2.
                temp = Convert.ToChar(bytes[0x64]).ToString();
                ugout.WriteByte(Convert.ToByte(temp));
                temp = Convert.ToChar(bytes[0x66]).ToString() +
                       Convert.ToChar(bytes[0x67]).ToString();
                ugout.WriteByte(Convert.ToByte(temp));
                ugout.Close();
            }
            catch (ConvertException ex)
            {
                // my exception caught
                _DisplayUsage(ex.ExitCode, ex.Message);
            }
            catch (Exception ex)
            {
                // unknown exception caught
                _DisplayUsage(_UNKNOWN_EXCEPTION, ex.Message);
            }
            finally
            {
                // Closes both files, also when a step above failed.
                if (romin != null) romin.Close();
                if (ugout != null) ugout.Close();
            }
        }

        /// <summary>
        /// Prints the usage banner and the error text, then sets the exit code; Run returns right
        /// after the call, so the code takes effect when the process ends.
        /// </summary>
        private static void _DisplayUsage(int exitCode, String msg)
        {
            Console.WriteLine("ConvertROM " + My.MyProject.Application.Info.Version.ToString(3));
            Console.WriteLine("----------------------------------------------------");
            Console.WriteLine("Usage: ConvertROM <ROM file> <OS upgrade file>");
            Console.WriteLine("Converts a TI-73 ROM image to a 73U OS upgrade file.");
            Console.WriteLine();
            Console.WriteLine("Examples: ConvertROM image.rom upgrade.73u");
            Console.WriteLine();
            Console.Write("ERROR: " + msg);

            // Give the appropriate updater an identifying exit code
            Environment.ExitCode = exitCode;
        }
    }
}
