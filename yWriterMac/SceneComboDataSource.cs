/*
 * Feeds an NSComboBox with the titles of one chapter's scenes, in the chapter's scene order. Combo
 * row r is the chapter's scene at position r + 1, looked up by ID in the project.
 */
using System;
using AppKit;
using Foundation;
using LibYW7;

namespace yWriterMac
{
    public class SceneComboDataSource : NSComboBoxDataSource
    {
        clsProject cProject;
        clsChapter Ch;

        public SceneComboDataSource(clsProject ProjectClass, clsChapter ChapterClass)
        {
            cProject = ProjectClass;
            Ch = ChapterClass;
        }

        public override string CompletedString(NSComboBox comboBox, string uncompletedString)
        {
            return base.CompletedString(comboBox, uncompletedString);
        }

        /// <summary>
        /// Returns the 0-based row of the first scene in this chapter with the given title, or -1;
        /// duplicate titles resolve to the earliest.
        /// </summary>
        public override nint IndexOfItem(NSComboBox comboBox, string value)
        {
            int i;

            for (i = 1; i <= Ch.SceneCount; i++)
            {

                if ((cProject.Scenes.SceneByID(Ch.SceneIDs.get_ByIndex(i))).Title == value)
                {
                    return i - 1;
                }
            }

            return -1;
        }


        public override nint ItemCount(NSComboBox comboBox)
        {
            return Ch.SceneCount;
        }


        public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
        {
            int ThisID;
            int relIDX = (int)index + 1;
            // An index past the end falls back to the chapter's first scene. Example: with 3
            // scenes, index 5 gives relIDX 6, so the first scene's title is returned.
            if (relIDX > Ch.SceneCount)
            {
                // When the chapter has no scenes, a new placeholder scene is added to the project
                // and to this chapter first. Asking for a value can therefore create a scene.
                if (Ch.SceneCount == 0) {
                    clsScene PlaceHolderScene = new clsScene();
                    cProject.AddSceneToProjectAndChapter(ref PlaceHolderScene, Ch.ID);
                }
                ThisID = Ch.SceneIDs.get_ByIndex(1);
            }
            else
            {
                ThisID = Ch.SceneIDs.get_ByIndex(relIDX);
            }
            return FromObject(cProject.Scenes.SceneByID(ThisID).Title);
        }

    }
}
