Option Explicit On
Option Strict On

Imports LibYW7.YW7Const

Public Module modConst

    Public Const FullBackupPrefix As String = "Full Backup"
    Public Const PartialBackupPrefix As String = "Partial Backup"

    ''' <summary>
    ''' Index 0 is a placeholder, so a status value maps straight to its name; 1 to 5 match
    ''' MAXSTATUSNAMES.
    ''' </summary>
    Public StatusNames() As String = {"Dummy", "Outline", "Draft", "1st Edit", "2nd Edit", "Done"}

    ''' <summary>
    ''' Indexes 1 to MAX_FIELD_COUNT have names, 0 gives the placeholder and anything else "N/A"
    ''' rather than an error.
    ''' </summary>
    Public Function FieldDefault(Index As Integer) As String
        'These are just labels. Fixed values. Field1 can not be changed to something else.
        'This way multiple scoring fields can be supported, with introduction of different word counts.
        Select Case Index
            Case 0
                Return "Dummy"
            Case 1
                Return "Relevance"
            Case 2
                Return "Tension"
            Case 3
                Return "Humour"
            Case 4
                Return "Quality"
            Case Else
                Return "N/A"
        End Select
    End Function

End Module
