using System;
using Foundation;
using AppKit;
using LibLorbeto;

namespace yWriterMac
{
	[Register("clsRadioButton")]
	public class clsRadioButton : NSButton
	{
		// In Coco, a Option Button was just a Boolean and it was up to the programmer to keep them in a group.
		// Here, we are doing something similar with a Collection class.

		// Please note; NSButton type radio buttons are awfully buggy in IB on Yosemite.
		// It does not easily let you include them in collections. Either use a different runing OS, or
		// Make all your radio buttons with code and do not include them in the NIB file.

		#region Constructor

		// Called when created from unmanaged code
		public clsRadioButton (IntPtr handle) : base (handle)
		{
		}
		#endregion

		#region Public Collections
		/// <summary>
		/// A button unchecks only the buttons in its own list. For the group to be exclusive, each
		/// button must be added to the list of every other button.
		/// </summary>
		public clsCollection<clsRadioButton> colRestOfGroup = new clsCollection<clsRadioButton>();
		#endregion

		#region Methods

		#region Add
		public void Add(clsRadioButton optButton)
		{
			// Adds a radio button to the group array.
			colRestOfGroup.Add(optButton);
		}
		#endregion

		#endregion

		#region Properties

		#region Visible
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
				// Only setting true clears the others. Setting false never touches the group, so
				// the group can end up with no button checked.
				if (value)
				{
					State = NSCellStateValue.On;
					UncheckOthers();
					return;
				}

				State = NSCellStateValue.Off;
			}
		}
		#endregion

		#endregion

		#region Private methods

		#region UncheckOthers
		void UncheckOthers()
		{
			foreach (clsRadioButton colButton in colRestOfGroup)
			{
				// Setting false does not call UncheckOthers, so this loop never recurses back
				// through the group.
				colButton.Checked = false;
			}
		}
		#endregion
		#endregion

		#region Public Events
		public event EventHandler Clicked;
		#endregion

		#region Event Handlers

		// Had to override the regular Click event simulation cause this button is part of a group.
		public override void PerformClick(NSObject sender)
		{
			// The base click runs before Clicked.
			base.PerformClick(sender);

			// Call our own event
			Clicked?.Invoke(this, EventArgs.Empty);
		}

		#endregion

	}
}
