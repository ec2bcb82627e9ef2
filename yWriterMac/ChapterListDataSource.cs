/*
 * Backs the chapter table and handles two kinds of drop on it: reordering chapters within the
 * table, and moving scenes dropped from elsewhere into the chapter at the drop row. Dragging
 * chapters puts the raw row indexes on the pasteboard. AcceptDrop tells the two cases apart by
 * which pasteboard type is present, checking the scene type first. After either move the project
 * is notified and the table is reloaded between BeginUpdates and EndUpdates.
 */
using System;
using AppKit;
using Foundation;
using CoreGraphics;
using System.Reflection;
using LibLorbetoMac;
using LibYW7;

namespace yWriterMac
{
    public class ChapterListDataSource : NSTableViewDataSource
    {
        public clsProject cProject;

        /// <summary>
        /// Pasteboard type names are the full type names. A drag is treated as a scene move only if
        /// its source declared this same string.
        /// </summary>
        public string SceneDropType = typeof(clsScene).FullName;
        public string ChapterDropType = typeof(clsChapter).FullName;
        /// <summary>
        /// For scene drags this type carries the source chapter's ID as text.
        /// </summary>
        private string StringType = typeof(string).FullName;

        public ChapterListDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
        }

        public override nint GetRowCount(NSTableView tableView)
        {
            return cProject.ChapterCount;
        }

        /// <summary>
        /// Archives the dragged 0-based row indexes as they are, not chapter IDs; AcceptDrop adds 1
        /// to reach chapter positions. Any exception is logged and the drag is refused.
        /// </summary>
        public override bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard)
        {
            try
            {
                NSData data = NSKeyedArchiver.ArchivedDataWithRootObject(rowIndexes);

                pboard.DeclareTypes(new string[] { ChapterDropType }, this);
                pboard.SetDataForType(data, ChapterDropType);

                return true;
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        public override NSDragOperation ValidateDrop(NSTableView tableView, NSDraggingInfo info,
        nint row, NSTableViewDropOperation dropOperation)
        {
            try
            {
                // Accepts the proposed row and operation unchanged, so every drop position is
                // offered as a move.
                tableView.SetDropRowDropOperation(row, dropOperation);
                return NSDragOperation.Move;
            }
            catch
            {
                return NSDragOperation.None;
            }
        }

        public override bool AcceptDrop(NSTableView tableView, NSDraggingInfo info,
        nint row, NSTableViewDropOperation dropOperation)
        {
            bool Scene = false;
            bool Chapter = false;

            NSData data;
            NSIndexSet selectedObjs;

            try
            {
                data = info.DraggingPasteboard.GetDataForType(SceneDropType);
                if (data != null) {
                    Scene = true;
                    System.Console.WriteLine("Type: " + SceneDropType);
                } else {
                    data = info.DraggingPasteboard.GetDataForType(ChapterDropType);
                    if (data != null) {
                        Chapter = true;
                        System.Console.WriteLine("Type: " + ChapterDropType);
                    }
                }

                if (!Scene && !Chapter) {
                    return false;
                }

                // The set holds 0-based rows: rows of chapters for a chapter drag, or rows of
                // scenes within the source chapter for a scene drag.
                selectedObjs = (NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet);
                System.Console.WriteLine(string.Format("{0}", selectedObjs));

                if (Chapter)
                {
                  //chapter-chapter move  
                  int FirstObjList = (int)selectedObjs.FirstIndex;
                  int DropListIdx = (int)row;

                  // Dropping at the first dragged row's own position changes nothing but is still
                  // reported as accepted.
                  if (DropListIdx == FirstObjList) {
                      return true;
                  }

                  tableView.BeginUpdates();

                  int Counter = (int)selectedObjs.FirstIndex + 1;

                  // DropListID is the 1-based position of the chapter now at the drop row.
                  // Example: dragging row 0 to drop row 3 gives FirstObjList 0 and DropListID 4.
                  // That is a downward move, so DropCh is the chapter at position 3 (row 2).
                  int DropListID = DropListIdx + 1;
                  // Moving down, the chapters go after the row above the drop line.
                  clsChapter DropCh = cProject.Chapters.ChapterByIndex(DropListIdx > FirstObjList ? DropListIdx : DropListID);

                  // Positions are 1-based here; Counter is the first dragged chapter and
                  // DropCh the target.
                  if (Counter > DropListID)
                  {
                    //Selected object is being moved up, items move down
                    for (int i = 0; i < cProject.ChapterCount; i++)
                    {
                      // Contains tests 0-based rows, while ChapterByIndex takes 1-based positions,
                      // hence i + 1.
                      if (selectedObjs.Contains((nuint)i))
                      {
                        Counter = i + 1;
                        clsChapter ThisCh = cProject.Chapters.ChapterByIndex(Counter);

                        // Every selected chapter is passed with the same target ID: in ascending
                        // row order when moving up, in descending order in the other loop.
                        cProject.ChangeChapterSortOrder(ThisCh.ID, DropCh.ID);
                      }
                    }
                  }
                  else
                  {
                    //Selected object is being moved down, items move up
                    //so do it backwards
                    for (int i = cProject.ChapterCount - 1; i >= 0; i--)
                    {
                      if (selectedObjs.Contains((nuint)i))
                      {
                        Counter = i + 1;
                        clsChapter ThisCh = cProject.Chapters.ChapterByIndex(Counter);

                        cProject.ChangeChapterSortOrder(ThisCh.ID, DropCh.ID);
                      }
                    }
                  }

                  // Resorting runs once, after every selected chapter's sort order has changed and
                  // before the table reloads from the project.
                  modSorting.ResortChapters(cProject);

                  cProject.NotifyChanged(eRecord.eChapter, DropCh.ID);

                  tableView.ReloadData();

                  tableView.EndUpdates();

                  return true;
                }

                //move scene
                int SourceChID = 0;

                NSData sourceIdData = info.DraggingPasteboard.GetDataForType(StringType);
                if (sourceIdData != null)
                {
                    // Convert.ToInt32 throws on non-numeric text; the outer catch then logs the
                    // error and refuses the drop.
                    SourceChID = Convert.ToInt32(sourceIdData.ToString());
                }

                if (SourceChID == 0) {
                    return false;
                }

                clsChapter SourceCh = cProject.Chapters.get_ByID(SourceChID);
                int DestListIdx = (int)row;
                // The drop row is 0-based, so row r names the chapter at position r + 1.
                clsChapter DestCh = cProject.Chapters.ChapterByIndex(DestListIdx + 1);

                tableView.BeginUpdates();

                int SceneCounter = 0;
                int SceneTotal = SourceCh.SceneIDs.Count();
                //move front to back so the scenes keep their order; each one moved shifts the rest up one
                for (int i = 0; i < SceneTotal; i++)
                {
                    if (selectedObjs.Contains((nuint)i))
                    {
                        // SceneCounter counts the scenes already moved, and the position is
                        // reduced by that count. Example: with rows 1 and 3 selected, the first
                        // fetch is position 2; the second is position 4 - 1 = 3, which holds the
                        // scene that started at position 4.
                        clsScene ThisSc = cProject.SceneByChIDAndIndex(SourceCh.ID, i + 1 - SceneCounter++);

                        // The scene is removed from the source before it is added to the
                        // destination, and BelongsToChID is then set to match the new chapter.
                        modChapterScenes.RemoveSceneFromChapter(cProject, SourceCh, ThisSc.ID);
                        modChapterScenes.AddSceneToChapter(cProject, DestCh, ThisSc.ID);
                        ThisSc.BelongsToChID = DestCh.ID;
                    }
                }

                // Both chapters are notified, since each one's scene list changed.
                cProject.NotifyChanged(eRecord.eChapter, SourceCh.ID);
                cProject.NotifyChanged(eRecord.eChapter, DestCh.ID);

                tableView.ReloadData();

                tableView.EndUpdates();

                return true;

            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }
    }
}
