/*
 * Checks that GetBootImage.Main.Run copies a 16384-byte image out of a synthetic AppVar, located
 * after a little-endian length word at offset 55 and the bytes it counts.
 */
using System;
using System.IO;
using Xunit;

namespace Security.Tests
{
    public class GetBootImageTests
    {
        [Fact]
        public void ExtractsBootImageFromAppVar()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            // 55 bytes of header, a 2-byte length of 300, that many bytes and 4 more, the image, a tail.
            byte[] appVar = new byte[55 + 2 + 300 + 4 + 16384 + 10];
            for (int i = 0; i < appVar.Length; i++)
                appVar[i] = (byte)(i * 7 + 1);
            // Low byte first: 300 is stored as 0x2C then 0x01.
            appVar[55] = 300 & 0xff;
            appVar[56] = 300 >> 8;
            string calc = Path.Combine(dir, "boot.73v"), bin = Path.Combine(dir, "boot.bin");
            File.WriteAllBytes(calc, appVar);

            GetBootImage.Main.Run(new[] { calc, bin });

            byte[] expected = new byte[16384];
            // The image starts at 55 + 2 + 300 + 4 = 361.
            Array.Copy(appVar, 55 + 2 + 300 + 4, expected, 0, 16384);
            Assert.Equal(expected, File.ReadAllBytes(bin));
            Directory.Delete(dir, true);
        }
    }
}
