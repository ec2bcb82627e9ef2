/*
 * Asks the user to confirm before the main window closes, and quits the whole application if they
 * agree.
 */
using System;
using AppKit;
using Foundation;
using LibLorbeto.RTB;
using LibLorbeto.XMLClasses;
using LibLorbetoMac;
using LibYW7;

public class WinDelegate : NSWindowDelegate
{
    public WinDelegate()
    {

    }

    public override bool WindowShouldClose(NSObject sender)
    {
        NSAlert Answer = NSAlert.WithMessage("Closing Application", "Yes", "No", null, "Are you sure you want to exit?");
        nint Result;
        bool ShouldClose = false;
        Result = Answer.RunModal();
        // A nonzero modal result terminates the application, while zero keeps the window open.
        if (Result != 0)
        {
            NSApplication.SharedApplication.Terminate(this);
            ShouldClose = true;
        }
        return ShouldClose;
    }
}
