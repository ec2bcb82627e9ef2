/*
 * Feeds an NSComboBox with the project's chapter titles. Each call maps the combo's 0-based row
 * onto the project's 1-based chapter position, and the chapter count is read from the project
 * every time, so the list follows the project without being rebuilt.
 */
using System;
using AppKit;
using Foundation;
using LibYW7;

namespace yWriterMac
{
    public class ChapterComboDataSource : NSComboBoxDataSource
    {
        clsProject cProject;

        public ChapterComboDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
        }

        public override string CompletedString(NSComboBox comboBox, string uncompletedString)
        {
            return base.CompletedString(comboBox, uncompletedString);
        }

        /// <summary>
        /// Searches by title in chapter order and returns the 0-based row of the first match, or
        /// -1. With duplicate titles, later chapters are never found.
        /// </summary>
        public override nint IndexOfItem(NSComboBox comboBox, string value)
        {
            int i;

            for (i = 1; i <= cProject.ChapterCount; i++)
            {
                if (cProject.Chapters.ChapterByIndex(i).Title == value) {
                    return i - 1;
                }
            }

            return -1;
        }
        
        public override nint ItemCount(NSComboBox comboBox)
        {
            return cProject.ChapterCount;
        }

        /// <summary>
        /// Returns the chapter object behind a combo row rather than its title; row 0 is chapter
        /// position 1.
        /// </summary>
        public clsChapter Chapter(NSComboBox comboBox, nint index)
        {
            return cProject.Chapters.ChapterByIndex((int)index + 1);
        }

        public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
        {
            return FromObject(cProject.Chapters.ChapterByIndex((int)index + 1).Title);
        }
    }
}
