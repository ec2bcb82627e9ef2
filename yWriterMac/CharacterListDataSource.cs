/*
 * Backs a character table in one of two modes: all of the project's characters, or the characters
 * of one scene. A drag writes character IDs, not row numbers; a scene-mode list also writes its
 * scene ID as text. Dropping onto a scene-mode list adds the dragged characters to that scene.
 * Dropping onto the project list removes them from the scene named on the pasteboard, so dragging
 * out of a scene list onto the full list takes characters off that scene.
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
	public class CharacterListDataSource : NSTableViewDataSource
	{
		public clsProject cProject;
        /// <summary>
        /// In project mode this is the project's own character collection. In scene mode it is a
        /// separate collection, filled once in the constructor from the scene's character IDs and
        /// keyed by the ID as text.
        /// </summary>
        public clsCollection<clsCharacter> Characters;

        public string CharDropType = typeof(clsCharacter).FullName;
        private string StringType = typeof(string).FullName;

        /// <summary>
        /// -1 marks project mode; any other value is the ID of the scene whose characters this list
        /// shows.
        /// </summary>
        int ParentScID = -1;

        public CharacterListDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
            Characters = cProject.Chars.colChars;
        }

        public CharacterListDataSource(clsProject ProjectClass, clsScene Sc)
        {
            ParentScID = Sc.ID;

            Characters = new clsCollection<clsCharacter>();
            cProject = ProjectClass;
            clsCharacter ThisChar;
            for (int i = 1; i <= Sc.CharIDs.Count(); i++)
            {
                int CharID = Sc.CharIDs.get_ByIndex(i);
                ThisChar = cProject.get_CharByID(CharID);
                Characters.Add(ThisChar, CharID.ToString());
            }
        }

		public override nint GetRowCount(NSTableView tableView)
		{
			return Characters.Count();
		}

        public override bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard)
        {
            try
            {
                System.Console.WriteLine("Items dragged: " + rowIndexes.Count.ToString());
                // Sized from the dragged rows, which need not be the table selection.
                int[] intArray = new int[(int)rowIndexes.Count];
                int Counter = 0;
                System.Console.Write("Dragging char IDs: ");
                for (nint i = 0; i <= tableView.RowCount; i++)
                {
                    if (rowIndexes.Contains((nuint)i))
                    {
                        // Table rows are 0-based and collection positions 1-based, so row i maps
                        // to position i + 1. The character's ID is stored, not the row.
                        intArray[Counter] = Characters.get_ByIndex((int)i + 1).ID;
                        System.Console.Write(" " + intArray[Counter].ToString());
                        Counter++;
                    }
                }
                System.Console.WriteLine("");
                // The IDs go into an NSIndexSet, so the receiving side tests Contains against
                // character IDs rather than rows.
                var selectedIDs = NSIndexSet.FromArray(intArray);
                var data = NSKeyedArchiver.ArchivedDataWithRootObject(selectedIDs);
                // The text type is declared only by scene-mode sources. A project-mode target uses
                // its absence to know there is no scene to remove from.
                pboard.DeclareTypes(ParentScID != -1 ? new string[] { CharDropType, StringType } : new string[] { CharDropType }, this);
                pboard.SetDataForType(data, CharDropType);
                if (ParentScID != -1)
                {
                    // The scene ID travels as decimal text, e.g. scene 12 as "12", and is read
                    // back with ToString and Convert.ToInt32.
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
            // A project-mode target needs the scene ID from the pasteboard. A drag that started in
            // a project-mode list carries none, so it is refused.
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
            NSData data = info.DraggingPasteboard.GetDataForType(CharDropType);
            if (data == null)
            {
                return false;
            }
            NSIndexSet selectedObjs = (NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet);
            // A scene-mode target accepts the drop only when the source table has exactly as many
            // rows as the project has characters. A drag from a shorter list, such as another
            // scene's, is refused.
            if (((NSTableView)info.DraggingSource).RowCount != cProject.CharCount)
            {
                if (checkParentScene)
                {
                    return false;
                }
            }
            clsScene Sc = cProject.Scenes.get_ByID(intScID);
            System.Console.WriteLine("DestScene Title: " + Sc.Title);
            bool UpdateScene = false;
            if (checkParentScene)
            {
                // Walks every project character and acts on those whose ID is in the dragged set;
                // dragged IDs with no matching project character are ignored.
                foreach (clsCharacter ThisChar in cProject.Chars)
                {
                    if (selectedObjs.Contains((nuint)ThisChar.ID))
                    {
                        System.Console.WriteLine("Adding character ID " + ThisChar.ID.ToString());
                        Sc.AddCharByID(ThisChar.ID);
                        UpdateScene = true;
                    }
                }
            }
            else
            {
                foreach (clsCharacter ThisChar in cProject.Chars)
                {
                    if (selectedObjs.Contains((nuint)ThisChar.ID))
                    {
                        System.Console.WriteLine("Removing character ID " + ThisChar.ID.ToString());
                        Sc.RemoveCharByID(ThisChar.ID);
                        UpdateScene = true;
                    }
                }
            }
            // The project is told the scene changed only when at least one character matched.
            if (UpdateScene)
            {
                cProject.NotifyChanged(eRecord.eScene, Sc.ID);
            }
            return true;
        }
    }
}
