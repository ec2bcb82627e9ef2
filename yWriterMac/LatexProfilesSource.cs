/*
 * Feeds a combo box a list of names built from file paths, with folder and extension stripped, and
 * maps a name back to its position.
 */
using System;
using AppKit;
using Foundation;
using LibLorbetoMac;

namespace yWriterMac
{
	public class LatexProfilesSource : NSComboBoxDataSource
	{
		private string[] Files;

		/// <summary>
		/// Names keep the order of the input paths, and duplicates are kept, so IndexOfItem finds
		/// the first match.
		/// </summary>
		public LatexProfilesSource(string[] FilesArray)
		{
			Files = new string[FilesArray.Length];
			for (int counter = 0; counter < FilesArray.Length; counter++)
			{
				Files[counter] = modGlobals.cFile.FileOnly(modGlobals.cFile.FileWithoutExt(FilesArray[counter]));
			}
		}

		public override string CompletedString(NSComboBox comboBox, string uncompletedString)
		{
			return base.CompletedString(comboBox,uncompletedString);
		}

		public override nint IndexOfItem(NSComboBox comboBox, string value)
		{
			for (int counter = 0; counter < Files.Length; counter++)
			{
				if (Files[counter] == value)
				{
					return counter;
				}
			}
			// Returned when no name matches exactly; the comparison is case-sensitive.
			return -1;
		}

		public override nint ItemCount(NSComboBox comboBox)
		{
			return Files.Length;
		}

		public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
		{
			return NSObject.FromObject(Files[index]);
		}
	}
}
