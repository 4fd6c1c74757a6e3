/*
 * Forwards the command-line arguments unchanged to GetBootImage.Main.Run on an STA thread.
 */
using System;

namespace GetBootImage {

	public static class Program {

		[STAThread]
		public static void Main(string[] args) {
			GetBootImage.Main.Run(args);
		}
	}
}
