/*
 * Mac subclass of the shared file class that adds a file to the system's recent documents list.
 */
using System;
using LibLorbeto.SJFile;
using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	public class clsFile : LibLorbeto.SJFile.clsFile
	{
		public clsFile()
		{
		}

		public void AddToRecentDocuments(string Filename)
		{
			var url = new NSUrl("file://" + Filename.Replace(" ", "%20"));
			NSDocumentController.SharedDocumentController.NoteNewRecentDocumentURL(url);
		}
	}
}
