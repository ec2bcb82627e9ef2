Imports LibLorbeto
Imports LibLorbeto.Globals

Public Module modFormatting

    Public Function RemoveRawCode(ByVal StringtoStrip As String, RemoveComments As Boolean) As String
        'this function removes the chevroned code and the lines of HTML from the RTB
        '  MAKE SURE if you change text in the editor you change the appropriate string here
        'Looks for this code: 
        ' <html>...Codes not needed in the RTB and the closing </html>

        If StringtoStrip.ToLower.StartsWith("<html>") Then
            StringtoStrip = ""
        End If

        If StringtoStrip.ToLower.StartsWith("<tex>") Then
            StringtoStrip = ""
        End If

        ' The "<rtf" fragment is also the start of "<rtfimg" and "<rtfurl", so the generic pass
        ' runs after those two.
        StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "<tex", "/tex>")
        StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "<htm", "/htm>")
        StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "<rtfimg", "/rtfimg>")
        StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "<rtfurl", "/rtfurl>")
        StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "<rtf", "/rtf>")
        If RemoveComments Then
            StringtoStrip = cXML.StripBetweenTagsF(StringtoStrip, "/*", "*/")
        End If
        Return StringtoStrip
    End Function

End Module
