/*
 * Adds Cocoa conversions to the shared clsRTF. RTF and HTML strings are turned into
 * NSAttributedString for text views, and NSData from a text view is decoded back to a string.
 * PassThroughRichTextBox round-trips RTF through a text view.
 */
using System;

using LibLorbeto;
using LibLorbeto.Globals;
using LibLorbeto.Compat;
using Foundation;
using AppKit;

namespace LibLorbetoMac
{
    public class clsRTF : LibLorbeto.clsRTF
    {
        public bool CharsetInitialised = true;

      
        public clsRTF() : base() { }


        /// <summary>
        /// Loads the RTF into the view and reads it back, so the result is the RTF that Cocoa
        /// writes for that text. A failure inside SetRTF or GetRTF is logged there and can give "".
        /// </summary>
        public string PassThroughRichTextBox(string strRTF)
        {
            try
            {
                // A new text view of its own, shown in no window.
                clsRichTextBox clsrichtextbox = new clsRichTextBox();
                clsrichtextbox.SetRTF(strRTF);
                return clsrichtextbox.GetRTF();
            }

            catch (Exception ex)
            {
                throw ex;
            }
        }


        public NSAttributedString RTFtoNS(string strRTF)
        {
            // ASCII encoding suits RTF, which escapes anything outside 7-bit ASCII.
            NSData NSRTF = NSData.FromString(strRTF, NSStringEncoding.ASCIIStringEncoding);
            NSDictionary dict = new NSDictionary();
            // dict receives the document attributes through the out parameter. Only the attributed
            // string is returned.
            return NSAttributedString.CreateWithRTF(NSRTF, out dict);
        }

        public string NStoRTF(NSData NSRTF)
        {
            return NSRTF.ToString(NSStringEncoding.ASCIIStringEncoding);
        }

        public NSAttributedString HTMtoNS(string strHTM)
        {
            NSData NSHTM = NSData.FromString(strHTM, NSStringEncoding.UTF8StringEncoding);
            NSDictionary dict = new NSDictionary();
            return NSAttributedString.CreateWithHTML(NSHTM, out dict);
        }

        public string NStoHTM(NSData NSHTM)
        {
            return NSHTM.ToString(NSStringEncoding.ASCIIStringEncoding);
        }

    }
}
