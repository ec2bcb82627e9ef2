/*
 * Integer codes for dialog outcomes and message-box options. MsgBoxStyle values come in groups
 * that are meant to be ORed together: the button set uses 0 to 5, the icon uses 16 to 64, the
 * default button uses 256 or 512, and the rest are single flag bits.
 */
namespace LibLorbetoMac
{
    public enum DialogResult : int
    {
        None = 0,
        OK = 1,
        Cancel = 2,
    }

    public enum MsgBoxResult : int
    {
        Ok = 1,
        Cancel = 2,
        Abort = 3,
        Retry = 4,
        Ignore = 5,
        Yes = 6,
        No = 7,
    }

    public enum MsgBoxStyle : int
    {
        OkOnly = 0,
        /// <summary>
        /// Shares 0 with OkOnly and ApplicationModal, so these three add nothing to a combination.
        /// For example, YesNo | Question gives 4 | 32 = 36.
        /// </summary>
        DefaultButton1 = 0,
        ApplicationModal = 0,
        OkCancel = 1,
        AbortRetryIgnore = 2,
        YesNoCancel = 3,
        YesNo = 4,
        RetryCancel = 5,
        Critical = 16,
        Question = 32,
        Exclamation = 48,
        Information = 64,
        DefaultButton2 = 256,
        DefaultButton3 = 512,
        SystemModal = 4096,
        MsgBoxHelp = 16384,
        MsgBoxSetForeground = 65536,
        MsgBoxRight = 524288,
        MsgBoxRtlReading = 1048576,
    }
}
