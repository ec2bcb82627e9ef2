/*
 * Asks the user for a time in a modal window. GetTime loads the window through
 * modGlobals.GetWindowController, sets the picker to hours and minutes with or without seconds,
 * applies the default time and title, then blocks in RunModalForWindow. When the view appears, its
 * controller wires the buttons and finds its window controller. Either button records the outcome
 * and closes the window. ViewWillDisappear then calls ViewClosing, which stops the modal loop, and
 * GetTime reads dialogResult and EnteredTime. DateTimeExtensions converts between DateTime and
 * NSDate through the current calendar.
 */
using System;
using AppKit;
using Foundation;
using LibLorbeto.Globals;

namespace LibLorbetoMac
{
    public static class cGetTime
    {
        public static DateTime GetTime(DateTime DefaultTime, bool WithSeconds, string WindowTitle)
        {
            var Controller = modGlobals.GetWindowController("frmGetTime", "GetTime") as GetTimeWindowController;

            GetTimeViewController viewController = Controller.ContentViewController as GetTimeViewController;

            if (WithSeconds)
            {
                viewController.SetupForHHMMSS();
            }
            else
            {
                viewController.SetupForHHMM();

            }

            viewController.SetDefaultTime(DefaultTime);

            if (WindowTitle.Length > 0)
            {
                viewController.Title = WindowTitle;
            }

            // Returns only after ViewClosing calls StopModal as the window goes away.
            NSApplication.SharedApplication.RunModalForWindow(Controller.Window);

            if (viewController.dialogResult == DialogResult.OK)
            {
                // EnteredTime holds the picker's full date value, so its date part comes from the
                // default time passed in.
                return viewController.EnteredTime;

            }
            else
            {
                // A cancel gives DateTime(0). It has zero ticks, so it equals DateTime.MinValue,
                // and a caller can test for that value.
                return new DateTime(0);
            }

        }
    }

    public partial class GetTimeWindowController : NSWindowController
    {
        public GetTimeWindowController(IntPtr handle) : base(handle)
        {
        }


        public void ViewClosing()
        {
            NSApplication.SharedApplication.StopModal();
        }
    }

    public partial class GetTimeViewController : NSViewController
    {
        /// <summary>
        /// Set in ViewDidAppear and used in ViewWillDisappear, so the view must have appeared
        /// before it closes.
        /// </summary>
        private GetTimeWindowController Parent;

        /// <summary>
        /// Starts as Cancel, so closing the window without pressing OK reports a cancel.
        /// </summary>
        public DialogResult dialogResult = DialogResult.Cancel;

        public DateTime EnteredTime = new DateTime(0);

        public GetTimeViewController(IntPtr handle) : base(handle)
        {
        }

        public void SetupForHHMMSS()
        {
            //Show Hours, Minutes and Seconds

            TimePicker.DatePickerElements = NSDatePickerElementFlags.HourMinuteSecond;
        }

        public void SetupForHHMM()
        {
            //Show Hours and Minutes

            TimePicker.DatePickerElements = NSDatePickerElementFlags.HourMinute;
        }

        public void SetDefaultTime(DateTime Default)
        {
            TimePicker.DateValue = DateTimeExtensions.DateTimeToNSDate(Default);
        }

        public void SetDefaultTime(NSDate Default)
        {
            TimePicker.DateValue = Default;
        }



        private void cmdCancel_Clicked(object sender, EventArgs e)
        {
            dialogResult = DialogResult.Cancel;

            View.Window.Close();

        }

        private void cmdOk_Clicked(object sender, EventArgs e)
        {
            EnteredTime = DateTimeExtensions.NSDateToDateTime(TimePicker.DateValue);


            dialogResult = DialogResult.OK;

            View.Window.Close();
        }

        public override void ViewDidAppear()
        {
            base.ViewDidAppear();

            Parent = View.Window.WindowController as GetTimeWindowController;

            cmdCancel.Activated += cmdCancel_Clicked;
            cmdOk.Activated += cmdOk_Clicked;
        }

        public override void ViewWillDisappear()
        {
            base.ViewWillDisappear();

            // Stopping the modal loop here is what lets GetTime return after either button closes
            // the window.
            Parent.ViewClosing();
        }


    }

    public static class DateTimeExtensions
    {
        //Returns non-utc datetime including milliseconds
        public static DateTime NSDateToDateTime(this Foundation.NSDate nsDate)
        {
            // A null date maps to default(DateTime), which is year 1 with Unspecified kind.
            if (nsDate == null) return default(DateTime);
            // Components are read in the current calendar and its time zone, so the result is
            // local wall-clock time.
            var calendar = Foundation.NSCalendar.CurrentCalendar;

            var year = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Year, nsDate);
            var month = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Month, nsDate);
            var day = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Day, nsDate);
            var hour = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Hour, nsDate);
            var min = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Minute, nsDate);
            var sec = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Second, nsDate);

            var nanosecond = (int)calendar.GetComponentFromDate(Foundation.NSCalendarUnit.Nanosecond, nsDate);
            // Nanoseconds are truncated to whole milliseconds. For example, 123,456,789 ns becomes
            // 123 ms.
            var milliseconds = nanosecond / (int)1e6;


            return new DateTime(year, month, day, hour, min, sec, milliseconds, DateTimeKind.Local);
        }

        public static Foundation.NSDate DateTimeToNSDate(this DateTime dt)
        {
            // DateTime.MinValue maps to null, and so does the DateTime(0) that GetTime returns on
            // a cancel. The comparison looks only at ticks, so Kind does not matter.
            if (dt == DateTime.MinValue) return null;
            // Utc values are moved to local time first, so the components match CurrentCalendar.
            // Local and Unspecified values are taken as local time already.
            var time = dt.Kind == DateTimeKind.Utc ? dt.ToLocalTime() : dt;
            var dateComponents = new Foundation.NSDateComponents();
            dateComponents.Year = time.Year;
            dateComponents.Month = time.Month;
            dateComponents.Day = time.Day;
            dateComponents.Hour = time.Hour;
            dateComponents.Minute = time.Minute;
            dateComponents.Second = time.Second;

            // Milliseconds become nanoseconds, so 250 ms gives 250,000,000. Ticks finer than a
            // millisecond are dropped.
            dateComponents.Nanosecond = time.Millisecond * (int)1e6;
            return Foundation.NSCalendar.CurrentCalendar.DateFromComponents(dateComponents);
        }
    }
}
