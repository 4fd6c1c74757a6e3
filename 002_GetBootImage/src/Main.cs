/*
 * Copies a 16384-byte block out of a TI-73 AppVar file into a new binary file. Run takes the input
 * and output paths from the first two arguments, or else asks for them in open and save dialogs,
 * and shows any exception in a message box. ExtractBootImage finds the block from a 16-bit value
 * read at byte 55.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace GetBootImage {

	public class Main {

		private const int PageSize = 16384;

		[STAThread]
		public static void Run(string[] args) {
			try {
				if (args.Length > 0) {
					ExtractBootImage(args[0], args[1]);
				} else {
					OpenFileDialog Op = new OpenFileDialog();
					Op.DefaultExt = "73V";
					Op.CheckFileExists = true;
					Op.CheckPathExists = true;
					Op.Filter = "TI-73 Explorer AppVars (*.73v)|*.73v|All Files (*.*)|*.*";
					Op.FilterIndex = 0;
					Op.Multiselect = false;
					Op.Title = "Select TI-73 Explorer AppVar";
					// Cancelling either dialog ends the run without writing anything.
					if (Op.ShowDialog() == DialogResult.OK) {
						SaveFileDialog Sv = new SaveFileDialog();
						Sv.Filter = "Binary Image (*.bin)|*.bin|All Files (*.*)|*.*";
						Sv.FilterIndex = 0;
						Sv.Title = "Enter Location to Save Binary Image";
						if (Sv.ShowDialog() == DialogResult.OK) {
							ExtractBootImage(Op.FileName, Sv.FileName);
						}
					}
				}
			} catch (Exception ex) {
				MessageBox.Show(ex.ToString(), "Error!", MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}

		private static void ExtractBootImage(string calcPath, string binPath) {

			byte[] Byt = new byte[16385];
			FileStream Str = new FileStream(calcPath, FileMode.Open, FileAccess.Read);
			try {
				//Find backup area.
				Str.Seek(55, SeekOrigin.Begin);
				Str.Read(Byt, 0, 2);
				// The skip is counted from byte 57, just after the two-byte value. For a value of
				// 10 the read starts at 57 + 10 + 4 = 71. The checked block makes an overflowing
				// sum throw.
				Str.Seek(checked(BitConverter.ToInt16(Byt, 0) + 4), SeekOrigin.Current);
				Str.Read(Byt, 0, PageSize);
			} finally {
				Str.Close();
			}

			//Write to new file.
			FileStream bStr = new FileStream(binPath, FileMode.Create);
			// The output is always PageSize bytes, taken from the start of the buffer.
			bStr.Write(Byt, 0, PageSize);
			bStr.Close();
		}
	}
}
