/*
 * Mac subclass of the shared language class that adds nothing of its own.
 */
using LibLorbetoMac;
using AppKit;

namespace LibLorbetoMac
{
	public class clsLang : LibLorbeto.clsLang
	{
		public clsLang()
		{
		}

	}
}
