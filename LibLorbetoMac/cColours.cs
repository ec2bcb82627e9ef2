/*
 * Holds one shared palette of named NSColor values that other code reads as cColours.Name, each
 * built once when the class is first used. Most are made with NSColor.FromRgb from red, green and
 * blue components in the 0–255 range, while BlackInk and WhiteInk take the platform's own black
 * and white. The fields are public static and not readonly, so assigning one changes the colour
 * that every later reader gets.
 */
using AppKit;
using Foundation;
using CoreGraphics;

namespace LibLorbetoMac
{
	public static class cColours
	{
		public static NSColor BlackInk = NSColor.Black;
		public static NSColor RedInk = NSColor.FromRgb(255, 0, 0);
		public static NSColor DarkRedInk = NSColor.FromRgb(192, 0, 0);
		public static NSColor BlueInk = NSColor.FromRgb(0, 0, 255);
		/// <summary>
		/// GreyInk has the same components as Grey50, and Grey100 and Grey0 match black and white
		/// in value although they are built from RGB rather than taken from NSColor.Black and
		/// NSColor.White.
		/// </summary>
		public static NSColor GreyInk = NSColor.FromRgb(128, 128, 128);
		public static NSColor FaintGreyInk = NSColor.FromRgb(248, 248, 248);
		public static NSColor LightGreyInk = NSColor.FromRgb(192, 192, 192);
		public static NSColor PaleGreyInk = NSColor.FromRgb(240, 240, 240);
		public static NSColor DarkGreyInk = NSColor.FromRgb(40, 40, 40);
		public static NSColor MidBlueInk = NSColor.FromRgb(0, 204, 238);
		public static NSColor TurquoiseInk = NSColor.FromRgb(0, 170, 221);
		public static NSColor PaleOrangeInk = NSColor.FromRgb(255, 170, 51);
		public static NSColor PurpleInk = NSColor.FromRgb(128, 0, 128);
		public static NSColor LightBlueInk = NSColor.FromRgb(0, 255, 255);
		public static NSColor OrangeInk = NSColor.FromRgb(255, 128, 0);
		public static NSColor WhiteInk = NSColor.White;
		public static NSColor BrownInk = NSColor.FromRgb(128, 64, 0);
		public static NSColor GreenInk = NSColor.FromRgb(0, 176, 0);
		public static NSColor DarkGreenInk = NSColor.FromRgb(0, 128, 0);
		public static NSColor PaleGreenInk = NSColor.FromRgb(128, 255, 128);
		/// <summary>
		/// The GreyN series runs from black to white as N falls. Each component is roughly 255 ×
		/// (100 − N) / 100, so Grey50 is 128 and Grey75 is 63, but the steps are uneven: Grey95 is
		/// 8 and Grey90 is 24.
		/// </summary>
		public static NSColor Grey100 = NSColor.FromRgb(0, 0, 0);
		public static NSColor Grey95 = NSColor.FromRgb(8, 8, 8);
		public static NSColor Grey90 = NSColor.FromRgb(24, 24, 24);
		public static NSColor Grey85 = NSColor.FromRgb(37, 37, 37);
		public static NSColor Grey80 = NSColor.FromRgb(50, 50, 50);
		public static NSColor Grey75 = NSColor.FromRgb(63, 63, 63);
		public static NSColor Grey70 = NSColor.FromRgb(77, 77, 77);
		public static NSColor Grey65 = NSColor.FromRgb(90, 90, 90);
		public static NSColor Grey60 = NSColor.FromRgb(103, 103, 103);
		public static NSColor Grey55 = NSColor.FromRgb(115, 115, 115);
		public static NSColor Grey50 = NSColor.FromRgb(128, 128, 128);
		public static NSColor Grey45 = NSColor.FromRgb(141, 141, 141);
		public static NSColor Grey40 = NSColor.FromRgb(154, 154, 154);
		public static NSColor Grey35 = NSColor.FromRgb(167, 167, 167);
		public static NSColor Grey30 = NSColor.FromRgb(180, 180, 180);
		public static NSColor Grey25 = NSColor.FromRgb(193, 193, 193);
		public static NSColor Grey20 = NSColor.FromRgb(206, 206, 206);
		public static NSColor Grey15 = NSColor.FromRgb(218, 218, 218);
		public static NSColor Grey10 = NSColor.FromRgb(230, 230, 230);
		public static NSColor Grey5 = NSColor.FromRgb(242, 242, 242);
		public static NSColor Grey0 = NSColor.FromRgb(255, 255, 255);
		public static NSColor YellowInk = NSColor.FromRgb(255, 255, 0);
		public static NSColor DarkYellowInk = NSColor.FromRgb(96, 96, 0);
		public static NSColor PinkInk = NSColor.FromRgb(255, 192, 255);
		public static NSColor PastelRed = NSColor.FromRgb(255, 192, 192);
		public static NSColor PastelOrange = NSColor.FromRgb(255, 208, 0);
		public static NSColor PastelYellow = NSColor.FromRgb(255, 255, 192);
		public static NSColor PastelGreen = NSColor.FromRgb(192, 255, 192);
		public static NSColor PastelCyan = NSColor.FromRgb(192, 255, 255);
		public static NSColor PastelBlue = NSColor.FromRgb(192, 192, 255);
		/// <summary>
		/// Same components as PinkInk.
		/// </summary>
		public static NSColor PastelPurple = NSColor.FromRgb(255, 192, 255);
		public static NSColor FaintGreen = NSColor.FromRgb(225, 252, 222);
		public static NSColor FaintRed = NSColor.FromRgb(255, 246, 243);
	}
}
