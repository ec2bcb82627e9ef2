''' <summary>
''' Provides a common interface for YW3 classes to make SQL queries easier.
''' (Most YW5/7 classes have these implicitly.)
''' </summary>
Public Interface clsGenericYW3Iface
#Region "Properties"
  ''' <summary>
  ''' Column name is chLngPartID/chLngChapterID/tlocalIDLng in YW3
  ''' </summary>
  Property ID As Integer
  ''' <summary>
  ''' Column name is chStrPartTitle/chStrTitle/tlocalTXT in YW3
  ''' </summary>
  Property Title As String
#End Region 'Properties

#Region "Methods"
  ''' <summary>
  ''' Reinitialise the object (after conversion)
  ''' </summary>
  Sub Clear()
#End Region 'Methods

End Interface
