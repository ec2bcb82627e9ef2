/*
 * Date picker that exposes its value as a .NET DateTime, converting to and from NSDate through
 * DateTimeExtensions. The class is registered so that storyboard outlets can use it. Conversion
 * errors never reach callers: reads fall back to a zero-tick date, and writes are ignored.
 */
using System;
using AppKit;
using Foundation;

using LibLorbetoMac;

namespace yWriterMac
{
    [Register("clsDatePicker")]
    public partial class clsDatePicker : NSDatePicker
    {
        #region ***************************** Exposed Properties **************************

        public DateTime DateTime
        {
            get
            {
                try
                {
                    return DateTimeExtensions.NSDateToDateTime(base.DateValue);
                }
                catch (Exception)
                {
                    // A zero-tick DateTime is the earliest date .NET can represent, so callers get
                    // a value instead of an exception.
                    return new DateTime(0);
                }
            }
            set
            {
                try
                {
                    // If conversion throws, the picker keeps the date it already showed.
                    base.DateValue = DateTimeExtensions.DateTimeToNSDate(value);
                }
                catch (Exception)
                {
                    
                }
            }
        }
        #endregion

        #region ***************************** Constructors and Initialization **************************

        public clsDatePicker (IntPtr handle) : base (handle)
		{
		}
        #endregion
    }
}
