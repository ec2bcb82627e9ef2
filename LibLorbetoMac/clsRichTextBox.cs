/*
 * A text view that moves its whole content in and out as RTF through modGlobals.cRTF. GetRTF
 * writes the full text range as RTF. SetRTF and SetRTFFromMarkup replace the text storage with
 * parsed RTF, and GetMarkup converts the RTF further into markup. Failures are logged rather than
 * thrown, and Dirty is raised whenever the view reports a text change.
 */
using System;
using LibLorbeto;
using LibLorbeto.Globals;
using Foundation;
using AppKit;
using LibLorbeto.RTB;

namespace LibLorbetoMac
{
	public class clsRichTextBox : NSTextView
	{
		/// <summary>
		/// Set by DidChangeText and never reset within this class, so any reset is up to the code
		/// using the view.
		/// </summary>
		public bool Dirty = false;

        private LibLorbeto.RTB.Font CurrentFont;

		public clsRichTextBox(IntPtr handle): base(handle)
		{ }

		public clsRichTextBox(): base()
		{ }

		private string HTML
		{
			get
			{
				NSRange range = new NSRange(0, Value.Length);

				NSData data = RtfFromRange(range);

				return modGlobals.cRTF.NStoHTM(data);

			}

			set
			{
                NSMutableAttributedString ms = (NSMutableAttributedString)TextStorage;
                ms.SetString(modGlobals.cRTF.HTMtoNS(value));
            }
		}

		public string GetRTF()
		{
			try
			{
                // The range spans Value.Length UTF-16 units, which is the whole text. An empty
                // view gives the range (0,0).
                NSRange range = new NSRange(
                    0,
                    Value.Length
                    );


                NSData data = RtfFromRange(range);

                return modGlobals.cRTF.NStoRTF(data);
            }

            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                // An empty string can mean either no content or a failure that was logged here.
                return "";

			}
		}

		public string GetMarkup()
		{

            return modGlobals.cRTF.RTFToMarkup(GetRTF());

        }

        public void SetRTFFromMarkup(string strMarkup, int Charset, LibLorbeto.RTB.Font Font)
        {
            try
            {
                // The markup is first turned into RTF using the given Font, then parsed and stored
                // the same way as in SetRTF.
                string rtf = modGlobals.cRTF.MarkupToRTF(strMarkup, Font, false);

				NSAttributedString rich = modGlobals.cRTF.RTFtoNS(rtf);

				// NSTextStorage is a mutable attributed string, so the cast holds. SetString
				// replaces the whole content together with its parsed formatting.
				NSMutableAttributedString ms = (NSMutableAttributedString)TextStorage;
				ms.SetString(rich);
            }
            
            catch (Exception ex)
            {
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }



        }

        public void SetRTF(string strRTF)
		{
            try
            {
                NSMutableAttributedString ms = (NSMutableAttributedString)TextStorage;
                ms.SetString(modGlobals.cRTF.RTFtoNS(strRTF));



            }

            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }


        }

		public override void DidChangeText()
		{
			Dirty = true;
			base.DidChangeText();
		}
    }

}
