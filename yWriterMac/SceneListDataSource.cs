/*
 * Feeds a table with the scenes of one chapter and lets the user reorder them by dragging. A drag
 * writes the archived set of dragged row indexes and the source chapter ID onto the pasteboard
 * under two type names. A drop reads both back, pulls the dragged scenes out of that chapter and
 * puts them back at the drop position. It then reloads the table and tells the project that the
 * chapter's scenes changed.
 */
using System;
using System.Linq;
using System.Reflection;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbetoReplace;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;

namespace yWriterMac
{
	public class SceneListDataSource : NSTableViewDataSource
	{
		public clsProject cProject;
		public int ChID;
		/// <summary>
		/// Full .NET type names serve as pasteboard type strings. WriteRows and AcceptDrop must use
		/// the same ones.
		/// </summary>
		public string SceneDropType = typeof(clsScene).FullName;
		private string StringType = typeof(string).FullName;
		public SceneListDataSource(clsProject ProjectClass, int ChapterID)
		{
			cProject = ProjectClass;
			ChID = ChapterID;
		}
		public override nint GetRowCount(NSTableView tableView)
		{
			// The chapter is looked up by ID on every call, so the count follows edits to its
			// scene list.
			return cProject.Chapters.ByID(ChID).SceneIDs.Count();
		}

		public override bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard)
		{
			try
			{
				if (rowIndexes.Count == 0)
				{
					return false;
				}
				System.Console.WriteLine("Items dragged: " + rowIndexes.Count);
				//Archive Row Ids
				var indata = NSKeyedArchiver.ArchivedDataWithRootObject(rowIndexes);
				// declare our use (owner gets called to supply data)
				pboard.DeclareTypes(new string[] { this.SceneDropType, this.StringType }, this);
				// place our id information on the pasteboard
				pboard.SetDataForType(indata, this.SceneDropType);
				// The chapter ID travels as text so the drop side can find which chapter the rows
				// came from.
				pboard.SetDataForType(this.ChID.ToString(), this.StringType);
				System.Console.WriteLine("Source ChID: " + this.ChID);
				return true;
			}
			catch (Exception ex)
			{
				// Errors are logged and the drag is refused.
				modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
				return false;
			}
		}
		public override NSDragOperation ValidateDrop(NSTableView tableView, NSDraggingInfo info, nint row,
						NSTableViewDropOperation dropOperation)
		{
			try
			{
				// setup drop on UI
				tableView.SetDropRowDropOperation(row, dropOperation);
				// Every position is offered as a move; AcceptDrop decides what happens.
				return NSDragOperation.Move;
			}
			catch
			{
				return NSDragOperation.None;
			}
		}

		public override bool AcceptDrop(NSTableView tableView, NSDraggingInfo info, nint row,
					NSTableViewDropOperation dropOperation)
		{
			try
			{
				var data = info.DraggingPasteboard.GetDataForType(this.SceneDropType);
				if (data == null)
				{
					return false;
				}
				var sourceChID = 0;
				var sourceIdData = info.DraggingPasteboard.GetDataForType(this.StringType);
				if (sourceIdData == null)
				{
					return false;
				}
				// A non-numeric value throws here, and the catch below returns false.
				sourceChID = Convert.ToInt32(sourceIdData.ToString());
				//Unarchive the rows being dragged
				var rowIndexes = NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet;
				var sourceChapter = cProject.get_ChapterByID(sourceChID);
				int sourcefirstindex = (int)rowIndexes.FirstIndex;
				int destrow = (int)row;
				int destIndex = destrow + 1;
				// Dropping at the first dragged row leaves the order unchanged, so nothing is
				// done.
				if (destrow == sourcefirstindex)
				{
					return true;
				}
				tableView.BeginUpdates();
				// The dragged scenes are all taken out first; each one above the drop row moves the
				// drop index up by one. They then go back in their order before the drop index,
				// or are appended when that index is past the last scene.
				var draggedIDs = new System.Collections.Generic.List<int>();
				for (int cIndex = 0; cIndex < sourceChapter.SceneIDs.Count(); cIndex++)
				{
					if (rowIndexes.Contains((nuint)cIndex))
					{
						draggedIDs.Add(cProject.SceneByChIDAndIndex(sourceChID, cIndex + 1).ID);
						// Example: with scenes A to F, dragging B and C (rows 1 and 2) onto row 4
						// starts destIndex at 5 and lowers it to 3. After removal the chapter
						// holds A D E F; B goes before index 3 and C before index 4, giving A D B
						// C E F.
						if (cIndex < destrow) destIndex--;
					}
				}
				foreach (int ScID in draggedIDs)
					modChapterScenes.RemoveSceneFromChapter(cProject, sourceChapter, ScID);
				foreach (int ScID in draggedIDs)
				{
					// Past the last scene there is nothing to insert before, so the scene is
					// appended.
					if (destIndex > sourceChapter.SceneCount)
					{
						modChapterScenes.AddSceneToChapter(cProject, sourceChapter, ScID);
					}
					else
					{
						modChapterScenes.InsertSceneIDBeforeIndex(cProject, sourceChapter, ScID, destIndex);
					}
					destIndex++;
				}
				tableView.ReloadData();
				tableView.EndUpdates();
				// Reports the change to the project with the chapter's ID once the table is
				// reloaded.
				cProject.NotifyChanged(eRecord.eScene, sourceChapter.ID);
				return true;
			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
				return false;
			}
		}
    }
}
