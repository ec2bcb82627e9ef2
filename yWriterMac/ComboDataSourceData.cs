/*
 * Two combo box data sources feed lists held by a project to an NSComboBox. One lists the titles
 * of the export presets in cExports, and the other lists the entries of LatexExporters. Both read
 * the project on every call instead of copying the list. The project's collections are one-based
 * while the combo box counts from zero, so each source adds one when it fetches an item and
 * subtracts one when it reports a match.
 */
using System;
using LibYW7;
using LibLorbeto.XMLClasses;
using AppKit;
using Foundation;

namespace yWriterMac
{
    
    public class PresetComboDataSource : NSComboBoxDataSource
    {
        LibYW7.clsProject cProject;
        public PresetComboDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
            }

        public override string CompletedString(NSComboBox comboBox, string uncompletedString)
        {
            return base.CompletedString(comboBox, uncompletedString);
            }

        /// <summary>
        /// Linear search over the preset titles. The first match at one-based position i is
        /// returned as i - 1, and -1 means no match. Example: a match at collection index 3 returns
        /// 2.
        /// </summary>
        public override nint IndexOfItem(NSComboBox comboBox, string value)
        {
            for (var i = 1; i <= cProject.cExports.Count; i++)
            {
                if (cProject.cExports.get_ByIndex(i).Title == value)
                {
                    return i- 1;
                }
            }
            return -1;
        }

        public override nint ItemCount(NSComboBox comboBox)
        {
            return cProject.cExports.Count;
        }

        public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
        {
            // Zero-based combo index 0 maps to collection index 1.
            var i = (int)index + 1;

            return NSObject.FromObject(cProject.cExports.get_ByIndex(i).Title);
         }
    }
    public class LatexExportersComboDataSource : NSComboBoxDataSource
    {
        LibYW7.clsProject cProject;
        public LatexExportersComboDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
        }

        public override string CompletedString(NSComboBox comboBox, string uncompletedString)
        {
            return base.CompletedString(comboBox, uncompletedString);
        }

        public override nint IndexOfItem(NSComboBox comboBox, string value)
        {
            // Same search as the preset source, but it compares the list entries themselves rather
            // than a Title.
            for (var i = 1; i <= cProject.LatexExporters.Count(); i++)
            {
                if (cProject.LatexExporters.get_ByIndex(i) == value)
                {
                    return i - 1;
                }
            }
            return -1;
        }

        public override nint ItemCount(NSComboBox comboBox)
        {
            return cProject.LatexExporters.Count();
        }

        public override NSObject ObjectValueForItem(NSComboBox comboBox, nint index)
        {
            var i = (int)index + 1;

            return NSObject.FromObject(cProject.LatexExporters.get_ByIndex(i));
        }
    }
}
