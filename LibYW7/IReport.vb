''' <summary>
''' Implementers print a project using the given options and raise PrintProgress with status text.
''' </summary>
Public Interface IReport
  Sub Print(cProject As clsProject, cOpts As clsPickOpts)
  Event PrintProgress(ProgressString As String)
End Interface
