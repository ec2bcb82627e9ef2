/*
 * Names the kinds a drive can be, including unknown and nonexistent.
 */
using Foundation;
using AppKit;
using LibLorbeto;

namespace LibLorbetoMac
{
    public enum DriveTypes
    {
        /// <summary>
        /// Being first, this is zero and the default value.
        /// </summary>
        eUnknown,
        eNotExist,
        eRemovable,
        eFixed,
        eRemote,
        eCDRom,
        eRam
    }
}
