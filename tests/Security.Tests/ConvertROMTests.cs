/*
 * Runs ConvertROM.Main.Run on a synthetic 512 KiB ROM in a per-test temporary folder and checks
 * the upgrade file byte by byte. xUnit creates a new instance for each test, so the constructor
 * and Dispose bracket every test. They capture console output, zero the exit code and delete the
 * folder. Record rebuilds the expected Intel HEX data line for any 32 ROM bytes, so assertions
 * compare whole lines.
 */
using System;
using System.IO;
using System.Text;
using Xunit;

namespace Security.Tests
{
    // One class, so these tests never run in parallel: ExitCode and Console are process-wide.
    public class ConvertROMTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly StringWriter _out = new StringWriter();
        /// <summary>
        /// Saved before SetOut so Dispose can put the real console back.
        /// </summary>
        private readonly TextWriter _console = Console.Out;

        public ConvertROMTests()
        {
            Directory.CreateDirectory(_dir);
            Console.SetOut(_out);
            Environment.ExitCode = 0;
        }

        public void Dispose()
        {
            Console.SetOut(_console);
            Environment.ExitCode = 0;
            Directory.Delete(_dir, true);
        }

        private string MakeRom(byte major, byte minor1, byte minor2)
        {
            // This is 32 pages of 0x4000, and adding the page index makes each page differ at the
            // same offset: offset 0x20 is 96 in page 0 but 120 in page 24.
            byte[] rom = new byte[0x80000];
            for (int i = 0; i < rom.Length; i++)
                rom[i] = (byte)(i * 3 + i / 0x4000);
            // '1','4','0' end up as bytes 1 and 40 in the header.
            rom[0x64] = major;
            rom[0x66] = minor1;
            rom[0x67] = minor2;
            string path = Path.Combine(_dir, "image.rom");
            File.WriteAllBytes(path, rom);
            return path;
        }

        private static string Record(int address, byte[] rom, int offset)
        {
            var s = new StringBuilder(":20" + address.ToString("X4") + "00");
            int sum = 0x20 + (address >> 8) + (address & 0xff);
            for (int i = 0; i < 32; i++)
            {
                s.Append(rom[offset + i].ToString("X2"));
                sum += rom[offset + i];
            }
            // The outer modulo turns a byte sum of 0 into checksum 00 rather than 100.
            return s.Append(((0x100 - sum % 0x100) % 0x100).ToString("X2")).ToString();
        }

        [Fact]
        public void ConvertsRomToUpgradeFile()
        {
            string rom = MakeRom((byte)'1', (byte)'4', (byte)'0');
            string upgrade = Path.Combine(_dir, "upgrade.73u");

            ConvertROM.Main.Run(new[] { rom, upgrade });

            Assert.Equal(0, Environment.ExitCode);
            byte[] file = File.ReadAllBytes(upgrade);
            byte[] image = File.ReadAllBytes(rom);
            Assert.Equal("**TIFL**", Encoding.ASCII.GetString(file, 0, 8));
            Assert.Equal(new byte[] { 1, 40 }, new[] { file[8], file[9] });
            Assert.Equal(new byte[] { 0x74, 0x23 }, new[] { file[48], file[49] });
            // The size field holds the file's length before the 2-byte checksum is appended.
            Assert.Equal(file.Length - 2, BitConverter.ToInt32(file, 74));
            // The checksum is the low 16 bits of the sum of every byte after the 78-byte header.
            int sum = 0;
            for (int i = 78; i < file.Length - 2; i++)
                sum += file[i];
            Assert.Equal((ushort)sum, BitConverter.ToUInt16(file, file.Length - 2));

            string[] lines = Encoding.ASCII.GetString(file, 78, file.Length - 80).Split(
                new[] { Environment.NewLine }, StringSplitOptions.None);
            // The count is two leading lines, then 14 pages of one page record plus 512 records of
            // 32 bytes each, then five trailing lines. StringSplitOptions.None would add an empty
            // entry for a trailing newline, so the text must not end in one.
            Assert.Equal(2 + 14 * 513 + 5, lines.Length);
            Assert.Equal(":17000000800F0003801C80110280210180319180A0807F00038000A2", lines[0]);
            Assert.Equal(":00000001FF", lines[1]);
            Assert.Equal(":020000020000FC", lines[2]);
            Assert.Equal(Record(0x0000, image, 0), lines[3]);
            Assert.Equal(Record(0x3FE0, image, 0x3FE0), lines[2 + 512]);
            // Pages 1-7 and 24-29 follow page 0, each at 4000-7FFF.
            Assert.Equal(":020000020018E4", lines[2 + 8 * 513]);
            // This is the second record of page 24. Its window starts at 0x4000, so 0x4020 maps to
            // ROM offset 24 * 0x4000 + 0x20.
            Assert.Equal(Record(0x4020, image, 24 * 0x4000 + 0x20), lines[2 + 8 * 513 + 2]);
            Assert.Equal(":020000020001FB", lines[2 + 513]);
            Assert.Equal(":00000001FF   -- CONVERT 2.6 --", lines[lines.Length - 1]);
        }

        [Fact]
        public void ReportsErrorsWithUsageAndExitCode()
        {
            ConvertROM.Main.Run(new[] { "image.rom" });
            Assert.Equal(1, Environment.ExitCode);
            Assert.Contains("Usage: ConvertROM <ROM file> <OS upgrade file>", _out.ToString());
            Assert.EndsWith("ERROR: Invalid number of arguments!", _out.ToString());

            string rom = MakeRom((byte)'1', (byte)'A', (byte)'0');
            ConvertROM.Main.Run(new[] { rom, Path.Combine(_dir, "upgrade.73u") });
            // A non-digit version byte makes Run fail with exit code 2.
            Assert.Equal(2, Environment.ExitCode);
        }
    }
}
