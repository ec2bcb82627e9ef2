/*
 * Backs a location table, either for every location in the project or for the locations of one
 * scene. Dragging packs location IDs into an index set. A scene list also sends its scene ID as
 * text. Dropping onto a scene list adds the dragged locations to that scene. Dropping onto the
 * project list removes them from the scene named on the pasteboard. Every accepted drop reloads
 * the table and then notifies the project that the scene changed.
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
    public class LocationListDataSource : NSTableViewDataSource
    {
        public clsProject cProject;
        /// <summary>
        /// Either the project's own location collection or, in scene mode, a separate collection
        /// filled once from the scene's location IDs and keyed by each ID's text.
        /// </summary>
        public clsCollection<clsLocation> Locations;

        public string LocationDropType = typeof(clsLocation).FullName;
        private string StringType = typeof(string).FullName;

        /// <summary>
        /// -1 means the list shows all project locations; otherwise it holds the ID of the scene
        /// being shown.
        /// </summary>
        int ParentScID = -1;

        public LocationListDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
            Locations = cProject.Locations.colLocations;
        }

        public LocationListDataSource(clsProject ProjectClass, clsScene Sc)
        {
            ParentScID = Sc.ID;

            Locations = new clsCollection<clsLocation>();

            cProject = ProjectClass;
            clsLocation Loc;
            for (int i = 1; i <= Sc.LocIDs.Count(); i++)
            {
                int LocID = Sc.LocIDs.get_ByIndex(i);
                Loc = cProject.Locations.get_ByID(LocID);
                Locations.Add(Loc, Loc.ID.ToString());
            }
        }

        public override nint GetRowCount(NSTableView tableView)
        {
            return Locations.Count();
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
                        // 0-based row i is collection position i + 1; the location ID is recorded
                        // instead of the row.
                        intArray[Counter] = Locations.get_ByIndex((int)i + 1).ID;
                        Counter++;
                    }
                }

                var selectedLocations = NSIndexSet.FromArray(intArray);
                var data = NSKeyedArchiver.ArchivedDataWithRootObject(selectedLocations);

                // Only a scene-mode source declares the text type, and a project-mode target
                // relies on it to learn which scene to edit.
                pboard.DeclareTypes(ParentScID != -1 ? new string[] { LocationDropType, StringType } : new string[] { LocationDropType }, this);
                pboard.SetDataForType(data, LocationDropType);

                if (ParentScID != -1)
                {
                    // Sent as decimal text, e.g. scene 5 as "5", and parsed back with
                    // Convert.ToInt32 on drop.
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
            if (ParentScID == -1)
            {
                // The project list has no scene of its own, so it reads the source scene's ID from
                // the pasteboard. A drag with no such ID is refused.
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

            NSData data = info.DraggingPasteboard.GetDataForType(LocationDropType);
            if (data == null)
            {
                return false;
            }
            NSIndexSet selectedObjs = (NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet);

            // A scene-mode target refuses the drop unless the source table's row count equals the
            // project's location count, so only drags from a list as long as the full list are
            // taken.
            if (((NSTableView)info.DraggingSource).RowCount != cProject.LocationCount)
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
                // Every project location is checked against the dragged ID set, and matches are
                // added to the scene; dragged IDs with no matching location are ignored.
                foreach (clsLocation ThisLoc in cProject.Locations)
                {
                    if (selectedObjs.Contains((nuint)ThisLoc.ID))
                    {
                        Sc.AddLocationByID(ThisLoc.ID);
                    }
                }
            }
            else
            {
                foreach (clsLocation ThisLoc in cProject.Locations)
                {
                    if (selectedObjs.Contains((nuint)ThisLoc.ID))
                    {
                        System.Console.WriteLine("Removing Location ID " + ThisLoc.ID.ToString());
                        Sc.RemoveLocationByID(ThisLoc.ID);
                    }
                }
            }
            tableView.ReloadData();

            tableView.EndUpdates();

            // Notified after the reload, whether or not any location matched.
            cProject.NotifyChanged(eRecord.eScene, Sc.ID);

            return true;
        }
    }
}
