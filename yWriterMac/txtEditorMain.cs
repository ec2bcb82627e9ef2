using System;

using LibYW7;


using LibLorbeto;
using LibLorbetosReplace;
using LibLorbetosReplace.SJRTF;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using Foundation;
using System.Reflection;


namespace yWriterMac
{
    /// <summary>
    /// Text view that converts its contents to RTF and to markup. Dirty is set on any user edit and
    /// is never cleared here.
    /// </summary>
    [Register("txtEditorMain")]
    public class txtEditorMain : AppKit.NSTextView
    {
        public bool Dirty = false;
        public txtEditorMain(IntPtr handle) : base(handle)
        {
        }
        private string HTML {
            get
            {
                var nsr = new Foundation.NSRange(0, Value.Length);
                Foundation.NSData rtfdata = RtfFromRange(nsr);
                var txt = modGlobals.cRTF.NStoHTM(rtfdata);
                return txt;
            }
            set
            {
                TextStorage.SetString(modGlobals.cRTF.HTMtoNS(value));
            }
        }
        #region Public Methods
        /// <summary>
        /// Returns an empty string when conversion fails; the exception is logged rather than
        /// thrown.
        /// </summary>
        public string GetRTF()
        {
            // Return the RTF version of the textbox.
            try
            {

                var nsr = new Foundation.NSRange(0, Value.Length);
                Foundation.NSData nsdata =   RtfFromRange(nsr);

                // convert to string
                string strRTF = modGlobals.cRTF.NStoRTF(nsdata);

                // got it.
                return strRTF;
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return "";
            }
        }


        public string GetMarkup()
        {
            // Returns the Markup version of the text values
            string strMarkup;
            // Get RTF
            var strRTF = GetRTF();
            // Translate RTF into Markup
            strMarkup = RTFToMarkup(strRTF);
            return strMarkup;
        }


        /// <summary>
        /// Line ends become "\r\n". Empty input returns "" before stripping, and stripping errors
        /// are logged and rethrown.
        /// </summary>
        public string RTFToMarkup(string strRTF)
        {
            // Removes RTF codes and replaces their values with markup codes.
            strRTF = System.Text.RegularExpressions.Regex.Replace(strRTF, "((?<!\r)\n|\r(?!\n))", "\r\n");
            if (string.IsNullOrEmpty(strRTF))
            {
                return "";
            }

            try
            {
                return modStripRTF_New.StripRichTextFormat(LibLorbetoMac.modGlobals.cRTF, strRTF, true);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e);
                throw;
            }
        }
        /// <summary>
        /// Failures are logged and leave the current text unchanged.
        /// </summary>
        public void SetRTFFromMarkup(string strMarkup)
        {
            // Replaces Markup with RTF Equivalents.

            try
            {

                // Replace Markup codes with RTF equivalents
                var strRTF = LibLorbetoMac.modGlobals.cRTF.MarkupToRTF(strMarkup, cLocalVar.CurrentFont);

                TextStorage.SetString(modGlobals.cRTF.RTFtoNS(strRTF));

            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
            }
        }

        public override void DidChangeText()
        {
            Dirty = true;
            base.DidChangeText();
        }

        #endregion

        private void ReleaseDesignerOutlets()
        {
        }
    }
}
