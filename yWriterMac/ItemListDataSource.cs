/*
 * Backs an item table either for the whole project or for one scene's items. A drag writes item
 * IDs into an index set, plus the scene ID as text when the source is a scene list. A drop onto a
 * scene list adds the dragged items to that scene. A drop onto the project list removes them from
 * the scene named on the pasteboard. Each accepted drop reloads the table and tells the project
 * the scene changed.
 */
using System;
using AppKit;
using Foundation;
using CoreGraphics;
using LibLorbeto;
using LibLorbetoMac;
using LibYW7;

namespace yWriterMac
{
    public class ItemListDataSource : NSTableViewDataSource
    {
        public clsProject cProject;
        /// <summary>
        /// In project mode this is the project's own item collection. In scene mode it is a
        /// separate collection, built once in the constructor from the scene's item IDs and keyed
        /// by the ID as text.
        /// </summary>
        public clsCollection<clsItem> Items;

        /// <summary>
        /// -1 marks project mode; any other value is the ID of the scene this list shows.
        /// </summary>
        int ParentScID = -1;

        public string ItemDropType = typeof(clsItem).FullName;
        private string StringType = typeof(string).FullName;

        public ItemListDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
            Items = cProject.Items.colItems;
        }

        public ItemListDataSource(clsProject ProjectClass, clsScene Sc)
        {
            ParentScID = Sc.ID;

            Items = new clsCollection<clsItem>();

            cProject = ProjectClass;
            clsItem ThisItem;
            for (int i = 1; i <= Sc.ItemIDs.Count(); i++)
            {
                ThisItem = cProject.Items.get_ByID(Sc.ItemIDs.get_ByIndex(i));
                Items.Add(ThisItem, ThisItem.ID.ToString());
            }
        }

        public override nint GetRowCount(NSTableView tableView)
        {
            return Items.Count();
        }

        public override bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard)
        {
            try
            {
                System.Console.WriteLine("Items dragged: " + rowIndexes.Count.ToString());

                int[] intArray = new int[(int)rowIndexes.Count];
                int Counter = 0;

                for (nint i = 0; i <= tableView.RowCount; i++)
                {
                    if (rowIndexes.Contains((nuint)i))
                    {
                        // Row i maps to collection position i + 1, and the item's ID, not the row,
                        // is what gets stored.
                        intArray[Counter] = Items.get_ByIndex((int)i + 1).ID;
                        Counter++;
                    }
                }

                var selectedLocations = NSIndexSet.FromArray(intArray);
                var data = NSKeyedArchiver.ArchivedDataWithRootObject(selectedLocations);

                // The scene-ID text type is declared only when this list shows one scene's items.
                pboard.DeclareTypes(ParentScID != -1 ? new string[] { ItemDropType, StringType } : new string[] { ItemDropType }, this);
                pboard.SetDataForType(data, ItemDropType);

                if (ParentScID != -1)
                {
                    // The scene ID is written as decimal text, e.g. "7" for scene 7, and
                    // AcceptDrop parses it back.
                    pboard.SetDataForType((NSData)ParentScID.ToString(), StringType);
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        public override NSDragOperation ValidateDrop(NSTableView tableView, NSDraggingInfo info,
        nint row, NSTableViewDropOperation dropOperation)
        {
            try
            {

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
            bool checkParentScene = false;

            int intScID;
            // A project-mode target takes the scene ID from the pasteboard. A drag without one,
            // such as a drag within the project list, is refused.
            if (ParentScID == -1)
            {
                NSData sourceIdData = info.DraggingPasteboard.GetDataForType(StringType);
                if (sourceIdData != null)
                {
                    intScID = Convert.ToInt32(sourceIdData.ToString());
                }
                else
                {
                    return false;
                }
            }
            else
            {
                intScID = ParentScID;
                checkParentScene = true;
            }

            NSData data = info.DraggingPasteboard.GetDataForType(ItemDropType);
            if (data == null)
            {
                return false;
            }
            NSIndexSet selectedObjs = (NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet);

            // A scene-mode target accepts only drags whose source table has exactly as many rows
            // as the project has items, which rules out dragging from another scene's shorter
            // list.
            if (((NSTableView)info.DraggingSource).RowCount != cProject.ItemCount)
            {
                if (checkParentScene)
                {
                    return false;
                }
            }

            clsScene Sc = cProject.Scenes.get_ByID(intScID);

            tableView.BeginUpdates();

            if (checkParentScene)
            {
                // Walks every project item and adds those whose ID is in the dragged set; dragged
                // IDs with no matching project item are skipped.
                foreach (clsItem ThisItem in cProject.Items)
                {
                    if (selectedObjs.Contains((nuint)ThisItem.ID))
                    {
                        Sc.AddItemByID(ThisItem.ID);
                    }
                }
            }
            else
            {
                foreach (clsItem ThisItem in cProject.Items)
                {
                    if (selectedObjs.Contains((nuint)ThisItem.ID))
                    {
                        System.Console.WriteLine("Removing item ID " + ThisItem.ID.ToString());
                        Sc.RemoveItemByID(ThisItem.ID);
                    }
                }
            }

            tableView.ReloadData();

            tableView.EndUpdates();

            // The change notice is sent after the reload even when no item matched.
            cProject.NotifyChanged(eRecord.eScene, Sc.ID);

            return true;
        }
    }
}
