/*
 * Saves and restores window sizes and table column widths through the settings object given to the
 * constructor. Each key begins with a prefix the caller supplies. Every method logs an exception
 * instead of throwing it.
 */
using System;
using System.Reflection;
using AppKit;
using CoreGraphics;
using LibLorbeto;

namespace LibLorbetoMac
{
	public class clsSettingsMac
	{
		clsSettings LocalSettings;
		public clsSettingsMac( clsSettings SettingsClass)
		{
			LocalSettings = SettingsClass;
		}

		public void StoreWindowSettings(string Prefix, NSWindow Win)
		{
			try
			{
				LocalSettings.sSet(Prefix + "WindowWidth", (float)Win.Frame.Width);
				LocalSettings.sSet(Prefix + "WindowHeight", (float)Win.Frame.Height);
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
			}
		}

		public void ReadWindowSettings(string Prefix, NSWindow Win)
		{
			try
			{
				// With no stored value, the window's current size is the default, so a first run
				// keeps the current size.
				var Wid = LocalSettings.sGet(Prefix + "WindowWidth", (float)Win.Frame.Width);
				var Hgt = LocalSettings.sGet(Prefix + "WindowHeight", (float)Win.Frame.Height);
				CGRect ScreenFrame = Win.Screen.Frame;
				CGRect NewFrame;
				// A size smaller than the screen in both directions is centred: an 800 by 600
				// window on a 1440 by 900 screen gets origin 320, 150. Any other size keeps the
				// current origin.
				if ( (nfloat)Wid < ScreenFrame.Width && (nfloat)Hgt < ScreenFrame.Height)
				{
					NewFrame = new CGRect((ScreenFrame.Width - (nfloat)Wid) / 2, (ScreenFrame.Height - (nfloat)Hgt) / 2, (nfloat)Wid, (nfloat)Hgt);
				}
				else
				{
					NewFrame = new CGRect(Win.Frame.X, Win.Frame.Y, (nfloat)Wid, (nfloat)Hgt);
				}
				Win.SetFrame(NewFrame, true);
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
			}
		}

		public void StoreColumnSettings(string Prefix, NSTableView Table)
		{
			try
			{
				var Cols = Table.TableColumns();
				for ( int i = 0; i < Cols.Length; i++ )
				{
					// Keys are the prefix, the column index and "_W", such as "Main0_W", so a
					// width belongs to a column position and not to a column's identity.
					LocalSettings.sSet(Prefix + i.ToString() + "_W", (float)Cols[i].Width);
				}
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
			}
		}

		public void ReadColumnSettings(string Prefix, NSTableView Table)
		{
			try
			{
				var Cols = Table.TableColumns();
				for (int i = 0; i < Cols.Length; i++)
				{
					Cols[i].Width = LocalSettings.sGet(Prefix + i.ToString() + "_W", (float)Cols[i].Width);
				}
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
			}
		}
	}
}
