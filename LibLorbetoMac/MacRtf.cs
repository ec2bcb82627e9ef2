using Foundation;

namespace LibLorbetoMac
{
    /// <summary>
    /// Converts between markup strings and AppKit styled text, encoding every string as ASCII in
    /// both directions, except HTML going in, which is UTF-8.
    /// </summary>
    public static class MacRtf
    {
        #region RTF Helpers

        public static NSAttributedString RTFtoNS(string strRTF)
        {
            // ASCII encoding suits RTF, which escapes non-ASCII characters itself.
            NSData nsrtf = NSData.FromString(strRTF, NSStringEncoding.ASCIIStringEncoding);
            // This dictionary is replaced by the out parameter before use.
            NSDictionary dict = new NSDictionary();

            return NSAttributedString.CreateWithRTF(nsrtf, out dict);
        }

        public static string NStoRTF(NSData NSRTF)
        {
            return NSRTF.ToString(NSStringEncoding.ASCIIStringEncoding);
        }

        #endregion RTF Helpers

        #region HTML Helpers

        public static NSAttributedString HTMtoNS(string strHTM)
        {
            // The HTML is encoded as UTF-8, which keeps non-ASCII text.
            NSData nsrtf = NSData.FromString(strHTM, NSStringEncoding.UTF8StringEncoding);
            NSDictionary dict = new NSDictionary();

            return NSAttributedString.CreateWithHTML(nsrtf, out dict);
        }

        public static string NStoHTM(NSData NSHTM)
        {
            return NSHTM.ToString(NSStringEncoding.ASCIIStringEncoding);
        }

        #endregion HTML Helpers
    }

}
