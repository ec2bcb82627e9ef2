Namespace Updater

''' <summary>
''' Stage reported by clsInternet.Progress; clsUpdater treats only Failed as an error.
''' </summary>
Public Enum InternetState
	Busy
	Done
	Failed
End Enum

End Namespace
