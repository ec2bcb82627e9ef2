// Stand-in for the macOS host (AppKit views and controls): each control holds its state and draws nothing.
using System;
using System.Collections.Generic;
using System.Linq;
using CoreGraphics;
using Foundation;

namespace AppKit
{
	public enum NSCellStateValue : long { Mixed = -1, Off = 0, On = 1 }
	public enum NSDragOperation : ulong { None = 0, Copy = 1, Link = 2, Generic = 4, Private = 8, Move = 16, Delete = 32 }
	public enum NSTableViewDropOperation : ulong { On = 0, Above = 1 }

	[Flags]
	public enum NSDatePickerElementFlags : ulong { HourMinute = 0xc, HourMinuteSecond = 0xe, TimeZone = 0x10, YearMonth = 0xc0, YearMonthDate = 0xe0, Era = 0x100 }

	public interface INSDraggingDestination { }

	public class NSResponder : NSObject
	{
		public NSResponder() { }
		public NSResponder(IntPtr handle) : base(handle) { }
	}

	public class NSView : NSResponder
	{
		internal NSWindow window;
		internal NSView Superview;
		internal readonly List<NSView> Children = new List<NSView>();

		public NSView() { }
		public NSView(IntPtr handle) : base(handle) { }

		public NSWindow Window { get { return window ?? Superview?.Window; } }
		public bool Hidden { get; set; }
		/// <summary>
		/// Frame and NeedsDisplay are only stored here; nothing is laid out or drawn, unlike AppKit
		/// views.
		/// </summary>
		public CGRect Frame { get; set; }
		public string Identifier { get; set; }
		public bool NeedsDisplay { get; set; }

		internal void AddChild(NSView v) { v.Superview = this; Children.Add(v); }
	}

	public class NSControl : NSView
	{
		string stringValue = "";
		internal string ActionSelector;
		internal NSObject ActionTarget;

		public NSControl() { }
		public NSControl(IntPtr handle) : base(handle) { }

		public string StringValue { get { return stringValue; } set { stringValue = value ?? ""; } }
		public int IntValue { get { int.TryParse(stringValue, out int v); return v; } set { StringValue = value.ToString(); } }
		public bool Enabled { get; set; } = true;
		public nint Tag { get; set; }

		// As in Xamarin.Mac, a handler on Activated takes over the control's target and action.
		public event EventHandler Activated;

		public virtual void PerformClick(NSObject sender)
		{
			if (!Enabled) return;
			Toggle();
			SendAction();
		}

		internal virtual void Toggle() { }

		internal void SendAction()
		{
			if (Activated != null) Activated(this, EventArgs.Empty);
			else if (ActionSelector != null) NSApplication.SharedApplication.SendAction(ActionSelector, ActionTarget, this);
		}
	}

	public class NSButton : NSControl
	{
		internal int Kind; // 0 push, 1 checkbox, 2 radio

		public NSButton() { }
		public NSButton(IntPtr handle) : base(handle) { }

		public NSCellStateValue State { get; set; }
		public string Title { get; set; } = "";
		public void SetTitleWithMnemonic(string stringWithAmpersand) { Title = (stringWithAmpersand ?? "").Replace("&", ""); }

		internal override void Toggle()
		{
			if (Kind == 1) State = State == NSCellStateValue.On ? NSCellStateValue.Off : NSCellStateValue.On;
			else if (Kind == 2) SetRadio();
		}

		internal void SetRadio()
		{
			State = NSCellStateValue.On;
			// Radios are grouped by superview and action, as AppKit does.
			foreach (var b in Superview?.Children.OfType<NSButton>() ?? Enumerable.Empty<NSButton>())
				if (b != this && b.Kind == 2 && b.ActionSelector == ActionSelector) b.State = NSCellStateValue.Off;
		}
	}

	public class NSTextField : NSControl
	{
		public NSTextField() { }
		public NSTextField(IntPtr handle) : base(handle) { }

		public NSColor TextColor { get; set; }
		public NSColor BackgroundColor { get; set; }
		public bool Bordered { get; set; }
		public bool Selectable { get; set; }
		public bool Editable { get; set; } = true;
		public event EventHandler Changed;

		internal virtual void UserEdit(string text)
		{
			StringValue = text;
			Changed?.Invoke(this, EventArgs.Empty);
		}
	}

	public class NSComboBoxDataSource : NSObject
	{
		public virtual string CompletedString(NSComboBox comboBox, string uncompletedString) { return uncompletedString; }
		public virtual nint IndexOfItem(NSComboBox comboBox, string value) { return -1; }
		public virtual nint ItemCount(NSComboBox comboBox) { return 0; }
		public virtual NSObject ObjectValueForItem(NSComboBox comboBox, nint index) { return null; }
	}

	public class NSComboBox : NSTextField
	{
		internal readonly List<NSObject> Items = new List<NSObject>();
		nint selected = -1;

		public NSComboBox() { }
		public NSComboBox(IntPtr handle) : base(handle) { }

		public bool UsesDataSource { get; set; }
		public NSComboBoxDataSource DataSource { get; set; }
		public nint SelectedIndex { get { return selected; } }
		public NSObject SelectedValue { get { return selected >= 0 && selected < Count ? ItemAt(selected) : null; } }
		public event EventHandler SelectionChanged;

		internal nint Count { get { return UsesDataSource ? DataSource?.ItemCount(this) ?? 0 : Items.Count; } }
		internal NSObject ItemAt(nint i) { return UsesDataSource ? DataSource?.ObjectValueForItem(this, i) : Items[(int)i]; }

		// Selecting sets the text as well (callers read StringValue right after).
		public void SelectItem(nint index)
		{
			if (index >= Count) throw new IndexOutOfRangeException("NSComboBox: index " + index + " beyond bounds [0 .. " + (Count - 1) + "]");
			if (index < 0) index = -1;
			bool changed = index != selected;
			selected = index;
			if (index >= 0) StringValue = ItemAt(index)?.ToString() ?? "";
			if (changed) SelectionChanged?.Invoke(this, EventArgs.Empty);
		}

		public void Add(NSObject value) { Items.Add(value); }
		public void RemoveAll() { Items.Clear(); selected = -1; }
		public nint IndexOf(NSObject value) { return Items.FindIndex(x => Equals(x, value)); }
		public void Select(NSObject value) { SelectItem(IndexOf(value)); }
		public void ReloadData() { if (selected >= Count) selected = -1; }
	}

	public class NSDatePickerValidatorEventArgs : EventArgs
	{
		public NSDatePickerValidatorEventArgs(NSDate proposedDateValue, double proposedTimeInterval) { ProposedDateValue = proposedDateValue; ProposedTimeInterval = proposedTimeInterval; }
		public NSDate ProposedDateValue { get; set; }
		public double ProposedTimeInterval { get; set; }
	}

	public class NSDatePicker : NSControl
	{
		public NSDatePicker() { }
		public NSDatePicker(IntPtr handle) : base(handle) { }

		public NSDate DateValue { get; set; }
		public NSDatePickerElementFlags DatePickerElements { get; set; } = NSDatePickerElementFlags.YearMonthDate | NSDatePickerElementFlags.HourMinute;
		public event EventHandler<NSDatePickerValidatorEventArgs> ValidateProposedDateValue;

		internal void UserEdit(NSDate date)
		{
			var e = new NSDatePickerValidatorEventArgs(date, 0);
			ValidateProposedDateValue?.Invoke(this, e);
			DateValue = e.ProposedDateValue;
			SendAction();
		}
	}

	public class NSTableColumn : NSObject
	{
		internal string SortKey;
		public NSTableColumn() { }
		public NSTableColumn(IntPtr handle) : base(handle) { }
		public string Title { get; set; } = "";
		public nfloat Width { get; set; } = 100;
	}

	public class NSTableHeaderView : NSView
	{
		public NSTableHeaderView() { }
		public NSTableHeaderView(IntPtr handle) : base(handle) { }
	}

	public class NSTableViewDataSource : NSObject
	{
		public virtual nint GetRowCount(NSTableView tableView) { return 0; }
		public virtual bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard) { return false; }
		public virtual NSDragOperation ValidateDrop(NSTableView tableView, NSDraggingInfo info, nint row, NSTableViewDropOperation dropOperation) { return NSDragOperation.None; }
		public virtual bool AcceptDrop(NSTableView tableView, NSDraggingInfo info, nint row, NSTableViewDropOperation dropOperation) { return false; }
		public virtual void SortDescriptorsChanged(NSTableView tableView, NSSortDescriptor[] oldDescriptors) { }
	}

	public class NSTableViewDelegate : NSObject
	{
		public virtual NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row) { return null; }
		public virtual void SelectionDidChange(NSNotification notification) { }
	}

	public class NSTableView : NSControl
	{
		internal readonly List<NSTableColumn> Columns = new List<NSTableColumn>();
		internal readonly SortedSet<nint> Selection = new SortedSet<nint>();
		internal bool AllowsMultipleSelection;
		internal string DoubleSelector;
		internal string[] DragTypes = new string[0];
		internal nint DropRow;
		internal NSTableViewDropOperation DropOperation;
		nint lastSelected = -1;

		public NSTableView() { }
		public NSTableView(IntPtr handle) : base(handle) { }

		public NSTableViewDataSource DataSource { get; set; }
		public NSTableViewDelegate Delegate { get; set; }
		public NSTableHeaderView HeaderView { get; } = new NSTableHeaderView();
		public NSSortDescriptor[] SortDescriptors { get; internal set; } = new NSSortDescriptor[0];
		public event EventHandler DoubleClick;

		public nint RowCount { get { return DataSource?.GetRowCount(this) ?? 0; } }
		public nint SelectedRow { get { return Selection.Count == 0 ? -1 : Selection.Contains(lastSelected) ? lastSelected : Selection.Max; } }
		public nint SelectedRowCount { get { return Selection.Count; } }
		public NSIndexSet SelectedRows { get { return new NSIndexSet(Selection.Select(r => (nuint)r)); } }
		public bool IsRowSelected(nint row) { return Selection.Contains(row); }

		public void SelectRow(nint row, bool byExtendingSelection)
		{
			if (row < 0 || row >= RowCount) throw new ArgumentOutOfRangeException(nameof(row), "NSTableView: row " + row + " out of range (" + RowCount + " rows)");
			if (!byExtendingSelection || !AllowsMultipleSelection) Selection.Clear();
			Selection.Add(row);
			lastSelected = row;
			Delegate?.SelectionDidChange(new NSNotification());
		}

		public void ReloadData()
		{
			nint n = RowCount;
			Selection.RemoveWhere(r => r >= n);
		}

		/// <summary>
		/// Always gives null, so no view is ever taken from a nib. AppKit returns a view registered
		/// or designed under that identifier when there is one.
		/// </summary>
		public NSView MakeView(string identifier, NSObject owner) { return null; }
		public NSTableColumn[] TableColumns() { return Columns.ToArray(); }
		public void RegisterForDraggedTypes(string[] newTypes) { DragTypes = newTypes ?? new string[0]; }
		public void SetDropRowDropOperation(nint row, NSTableViewDropOperation dropOperation) { DropRow = row; DropOperation = dropOperation; }
		public void BeginUpdates() { }
		public void EndUpdates() { }

		internal void RaiseDoubleClick()
		{
			DoubleClick?.Invoke(this, EventArgs.Empty);
			if (DoubleSelector != null) NSApplication.SharedApplication.SendAction(DoubleSelector, ActionTarget, this);
		}

		internal void ClickHeader(NSTableColumn col)
		{
			var old = SortDescriptors;
			if (col.SortKey == null) return;
			bool asc = !(old.Length > 0 && old[0].Key == col.SortKey && old[0].Ascending);
			SortDescriptors = new[] { new NSSortDescriptor(col.SortKey, asc) };
			DataSource?.SortDescriptorsChanged(this, old);
		}
	}

	public class NSDraggingInfo : NSObject
	{
		public NSDraggingInfo(IntPtr handle) : base(handle) { }
		internal NSDraggingInfo(NSPasteboard pasteboard, NSObject source) { DraggingPasteboard = pasteboard; DraggingSource = source; }
		public NSPasteboard DraggingPasteboard { get; }
		public NSObject DraggingSource { get; }
	}

	public class NSPasteboard : NSObject
	{
		internal readonly Dictionary<string, NSData> Data = new Dictionary<string, NSData>();
		internal string[] Types = new string[0];
		nint changeCount;

		public nint DeclareTypes(string[] newTypes, NSObject newOwner) { Data.Clear(); Types = newTypes ?? new string[0]; return ++changeCount; }
		public bool SetDataForType(NSData data, string dataType) { Data[dataType] = data; return true; }
		public NSData GetDataForType(string dataType) { return dataType != null && Data.TryGetValue(dataType, out var d) ? d : null; }

		// The general pasteboard keeps what is copied and prints it, as the host prints what the program opens.
		public static NSPasteboard GeneralPasteboard { get; } = new NSPasteboard();
		public static NSString NSPasteboardTypeString { get; } = new NSString("public.utf8-plain-text");
		public nint ClearContents() { return DeclareTypes(null, null); }
		public bool SetStringForType(string str, string dataType)
		{
			// Only the general pasteboard prints. What is set here never reaches the system
			// clipboard, and other pasteboards keep data only in this object.
			if (this == GeneralPasteboard) NSApplication.SharedApplication.Print("copied: " + str);
			return SetDataForType(str, dataType);
		}
	}

	public class NSTextStorage : NSMutableAttributedString { }

	public class NSText : NSView
	{
		internal readonly NSTextStorage Storage = new NSTextStorage();

		public NSText() { }
		public NSText(IntPtr handle) : base(handle) { }

		public string Value
		{
			get { return Storage.Text; }
			set { Storage.SetString(new NSAttributedString(value)); }
		}
		public bool RichText { get; set; } = true;
		public bool Editable { get; set; } = true;

		public NSData RtfFromRange(NSRange range)
		{
			return NSData.FromString(Rtf.Write(Storage, (int)range.Location, (int)range.Length), NSStringEncoding.ASCIIStringEncoding);
		}
	}

	public class NSTextView : NSText
	{
		public NSTextView() { }
		public NSTextView(IntPtr handle) : base(handle) { }

		public NSTextStorage TextStorage { get { return Storage; } }
		/// <summary>
		/// Does nothing here. AppKit's DidChangeText posts the text-did-change notification to
		/// observers and the delegate, so code relying on that notification gets none.
		/// </summary>
		public virtual void DidChangeText() { }

		// What typing does: the text changes, then DidChangeText runs. Text given as RTF is typed with its formatting.
		internal void UserEdit(string text)
		{
			Storage.SetString(Rtf.Read(text) ?? new NSAttributedString(text));
			DidChangeText();
		}
	}

	public class NSCell : NSObject
	{
		public NSCell() { }
		public NSCell(IntPtr handle) : base(handle) { }
		public string StringValue { get; set; } = "";
	}

	public class NSActionCell : NSCell
	{
		public NSActionCell() { }
		public NSActionCell(IntPtr handle) : base(handle) { }
	}

	public class NSTextFieldCell : NSActionCell
	{
		public NSTextFieldCell() { }
		public NSTextFieldCell(IntPtr handle) : base(handle) { }
	}

	public class NSBox : NSView
	{
		public NSBox() { }
		public NSBox(IntPtr handle) : base(handle) { }
	}

	public class NSImageView : NSControl
	{
		public NSImageView() { }
		public NSImageView(IntPtr handle) : base(handle) { }
	}

	public class NSProgressIndicator : NSView
	{
		public NSProgressIndicator() { }
		public NSProgressIndicator(IntPtr handle) : base(handle) { }
	}

	public class NSTabViewItem : NSObject
	{
		internal string Label = "";
		public NSTabViewItem() { }
		public NSTabViewItem(IntPtr handle) : base(handle) { }
	}

	public class NSTabView : NSView
	{
		internal readonly List<NSTabViewItem> Items = new List<NSTabViewItem>();
		internal NSTabViewItem SelectedItem;
		public NSTabView() { }
		public NSTabView(IntPtr handle) : base(handle) { }
		public NSTabViewItem Selected { get { return SelectedItem ?? Items.FirstOrDefault(); } }
	}

	public class NSMenuItem : NSObject
	{
		internal string ActionSelector;
		internal NSObject ActionTarget;
		public NSMenuItem() { }
		public NSMenuItem(IntPtr handle) : base(handle) { }
		public NSCellStateValue State { get; set; }
		public nint Tag { get; set; }
		public string Title { get; set; } = "";
	}

	/// <summary>
	/// A colour here is only a name and draws nothing. It has no component properties, so red,
	/// green, blue or alpha can't be read back as they can from AppKit's NSColor.
	/// </summary>
	public class NSColor : NSObject
	{
		readonly string name;
		NSColor(string name) { this.name = name; }

		public static NSColor FromRgb(int red, int green, int blue) { return new NSColor("rgb(" + red + "," + green + "," + blue + ")"); }
		public static NSColor Black { get { return new NSColor("black"); } }
		public static NSColor White { get { return new NSColor("white"); } }
		public static NSColor Clear { get { return new NSColor("clear"); } }
		public static NSColor Text { get { return new NSColor("text"); } }
		public static NSColor ControlText { get { return new NSColor("controlText"); } }
		public static NSColor SystemGrayColor { get { return new NSColor("systemGray"); } }
		public static NSColor SystemGreenColor { get { return new NSColor("systemGreen"); } }
		public static NSColor SystemRedColor { get { return new NSColor("systemRed"); } }
		public override string ToString() { return name; }
		public override bool Equals(object obj) { return obj is NSColor c && c.name == name; }
		public override int GetHashCode() { return name.GetHashCode(); }
	}
}
