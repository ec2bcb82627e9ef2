/*
 * Supplies rows for the word usage table from a list copy of the hash records, and re-sorts that
 * list in place when a column header is clicked. WordUsageListDelegate reads the same LH list, so
 * sorting here reorders what it displays.
 */
using System;
using System.Collections.Generic;
using LibYW7;
using LibLorbeto;
using System.Linq;
using AppKit;
using Foundation;

namespace yWriterMac
{
	public class WordUsageListDataSource : NSTableViewDataSource
	{
		public List<HashRec> LH;

		public WordUsageListDataSource(clsCollection<HashRec> Hashes)
		{
			this.LH = new List<HashRec>();
			// The records are copied into a List so they can be sorted in place with List.Sort.
			foreach (HashRec hr in Hashes)
			{
				this.LH.Add(hr);
			}
		}

		public override nint GetRowCount (NSTableView tableView)
		{
			return LH.Count;
		}

		public void Sort (string key, bool ascending)
		{
			// Only the Word and Count keys sort, and any other key leaves the order unchanged.
			// Descending order negates the comparison. List.Sort is unstable, so equal words or
			// counts may swap places.
			switch (key)
			{
				case "Word":
					if (ascending)
					{
						this.LH.Sort((HashRec x, HashRec y) => string.Compare (x.Word, y.Word));
					}
					else
					{
						this.LH.Sort((HashRec x, HashRec y) => -1 * string.Compare (x.Word, y.Word));
					}
					break;

				case "Count":
					if (ascending)
					{
						this.LH.Sort((HashRec x, HashRec y) => x.Count.CompareTo (y.Count));
					}
					else
					{
						this.LH.Sort((HashRec x, HashRec y) => -1 * x.Count.CompareTo (y.Count));
					}
					break;
			}
		}

		public override void SortDescriptorsChanged (NSTableView tableView, NSSortDescriptor[] oldDescriptors)
		{
			// Sort any time a table header is clicked:
			if (oldDescriptors.Length == 0)
			{
				// This happens first time round
				NSSortDescriptor[] sds = tableView.SortDescriptors;
				this.Sort(sds[0].Key, sds[0].Ascending);
			}
			else
			{
				this.Sort(tableView.SortDescriptors[0].Key, tableView.SortDescriptors[0].Ascending);
			}

			// Force a redraw:
			tableView.ReloadData();
		}
	}
}
