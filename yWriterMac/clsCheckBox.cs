using System;
using Foundation;
using AppKit;
using LibLorbetoMac;

namespace yWriterMac
{
	[Register("clsCheckBox")]
	public class clsCheckBox : NSButton
	{
		#region Constructor
		// Called when created from unmanaged code
		public clsCheckBox (IntPtr handle) : base (handle)
		{
		}
		#endregion

		#region Methods

		#region Checked
		public bool Checked 
		{
			//GetState & SetState are in modGlobals
			get
			{
				return State == NSCellStateValue.On;
			}

			set
			{
				if (value)
				{
					State = NSCellStateValue.On;
					return;
				}

				State = NSCellStateValue.Off;
			}
		}
		#endregion

		#region Event Handlers

		// Had to override the regular Click event simulation cause this button is part of a group.
		public override void PerformClick(NSObject sender)
		{
			// The base click runs first, so State has already toggled when Clicked handlers read
			// Checked.
			base.PerformClick(sender);

			// Call our own event
			Clicked?.Invoke(this, EventArgs.Empty);
		}
		#endregion
		#endregion

		#region Properties

		#region Visible
		/// <summary>
		/// This only flips Hidden, so the value is not kept anywhere else.
		/// </summary>
		public bool Visible
		{
			set
			{
				// Not through Hide and Unhide cause this knows the state is never saved.
				Hidden = !value;
			}

			get
			{
				return !Hidden;
			}
		}
		#endregion

		#endregion

		#region Public Events
		public event EventHandler Clicked;
		#endregion


	}
}
