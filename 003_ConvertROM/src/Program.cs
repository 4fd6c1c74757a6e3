/*
 * Forwards the command-line arguments unchanged to ConvertROM.Main.Run on an STA thread.
 */
using System;

namespace ConvertROM
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            ConvertROM.Main.Run(args);
        }
    }
}
