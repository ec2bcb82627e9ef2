/*
 * Feeds an NSComboBox with the project's character titles. Each call maps 0-based combo rows to
 * the 1-based positions CharByIndex takes, and the count is read from the project every time.
 */
using System;
using AppKit;
using Foundation;
using LibYW7;
using LibLorbetoMac;
using System.Reflection;

namespace yWriterMac
{
	public class CharacterComboDataSource : NSComboBoxDataSource
	{
		clsProject cProject;

        public CharacterComboDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
        }

		public override string CompletedString(NSComboBox comboBox, string uncompletedString)
		{
			return base.CompletedString(comboBox, uncompletedString);
		}

		/// <summary>
		/// Returns the 0-based row of the first character with this title, or -1. Any exception is
		/// logged and also yields -1.
		/// </summary>
		public override nint IndexOfItem(NSComboBox comboBox, string value)
		{
            try {
			int i;
            
			for (i = 1; i <= cProject.CharCount; i++)
			{
				if (cProject.Chars.CharByIndex(i).Title == value) {
					return i - 1;
				}
			}

			return -1;
            } catch (Exception ex) {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return -1;
            }
		}
        
		public override nint ItemCount(NSComboBox comboBox)
		{
			return cProject.CharCount;
		}
        
		public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
		{
            // Combo row 0 is character position 1.
            return FromObject(cProject.Chars.CharByIndex((int)(index + 1)).Title);
        }
	}
}
