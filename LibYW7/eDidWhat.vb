''' <summary>
''' Names the action taken on something, numbered implicitly from Added = 0 to Changed = 3.
''' </summary>
Public Enum eDidWhat
  Added
  Saved
  Removed
  Changed
End Enum
