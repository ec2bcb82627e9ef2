''' <summary>
''' Provides a common interface for YW3/4 classes to make SQL queries easier.
''' (Most YW5/7 classes have these implicitly.)
''' </summary>
Public Interface clsGenericYW4Iface
#Region "Properties"
  ''' <summary>
  ''' Column name is ID in YW4
  ''' </summary>
  Property ID As Integer
  ''' <summary>
  ''' Column name is Title in YW4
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
