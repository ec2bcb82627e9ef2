' Swaps tagged blocks (HTM, TEX, RTFIMG, RTF, EPUB, MOBI) for numbered placeholders such as
' [[PSV!1!PSV]], keeping each block's trimmed inner text in colHtml so RestoreHTML can put it
' back. PreserveAll clears the state once and runs every pass with ClearFirst False, so numbering
' continues across tag kinds. A single Preserve function called with its default clears earlier
' entries. Restoring must therefore use the same instance before any further clearing call.
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals

Public Class clsPreserveHTM

    ''' <summary>
    ''' Entry n holds the text for placeholder n; Counter must stay equal to its count for that
    ''' mapping to hold.
    ''' </summary>
    Public colHtml As New LibLorbeto.clsCollection(Of String)
    Private Counter As Integer = 0
    Private PreserveTagOpen As String = "[[PSV!"
    Private PreserveTagClose As String = "!PSV]]"

    Private Sub Clear()
        colHtml.Clear()
        Counter = 0
    End Sub

    Public Function PreserveAll(ByVal strMarkup As String) As String
        Clear()
        strMarkup = Me.PreserveHtml(strMarkup, False)
        strMarkup = Me.PreserveTex(strMarkup, False)
        strMarkup = Me.PreserveRTF(strMarkup, False)
        strMarkup = Me.PreserveEPUB(strMarkup, False)
        strMarkup = Me.PreserveMOBI(strMarkup, False)

        ' These run after all passes, so they only touch bare tags that no block consumed.
        strMarkup = Replace(strMarkup, "<TEX>", "&lt;TEX&gt;", -1, -1, CompareMethod.Text) 'Not that this really matters as it is reconstructed on load
        strMarkup = Replace(strMarkup, "<HTM>", "&lt;HTM&gt;", -1, -1, CompareMethod.Text) 'Not that this really matters as it is reconstructed on load
        Return strMarkup
    End Function

    Public Function PreserveHtml(ByVal strMarkup As String, Optional ClearFirst As Boolean = True) As String
        If ClearFirst Then Clear()
        Dim OpenTag As String = "<HTM"
        Dim CloseTag As String = "/HTM>"
        If strMarkup.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Return Preserve(strMarkup, OpenTag, CloseTag)
        Else
            Return strMarkup
        End If
    End Function

    Public Function PreserveTex(ByVal strMarkup As String, Optional ClearFirst As Boolean = True) As String
        If ClearFirst Then Clear()
        Dim OpenTag As String = "<TEX"
        Dim CloseTag As String = "/TEX>"
        If strMarkup.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Return Preserve(strMarkup, OpenTag, CloseTag)
        Else
            Return strMarkup
        End If
    End Function

    Public Function PreserveRTF(ByVal strMarkup As String, Optional ClearFirst As Boolean = True) As String
        If ClearFirst Then Clear()
        Dim OpenTag As String = "<RTFIMG"
        ' Image blocks go first because "<RTF" is also the start of "<RTFIMG" and would otherwise
        ' match them with the wrong close tag.
        Dim CloseTag As String = "/RTFIMG>"
        Dim Mk As String = strMarkup
        If strMarkup.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Mk = Preserve(strMarkup, OpenTag, CloseTag)
        End If

        OpenTag = "<RTF"
        CloseTag = "/RTF>"
        If Mk.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Return Preserve(Mk, OpenTag, CloseTag)
        Else
            Return Mk
        End If
    End Function

    Public Function PreserveEPUB(ByVal strMarkup As String, Optional ClearFirst As Boolean = True) As String
        If ClearFirst Then Clear()
        Dim OpenTag As String = "<EPUB"
        Dim CloseTag As String = "/EPUB>"
        If strMarkup.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Return Preserve(strMarkup, OpenTag, CloseTag)
        Else
            Return strMarkup
        End If
    End Function

    Public Function PreserveMOBI(ByVal strMarkup As String, Optional ClearFirst As Boolean = True) As String
        If ClearFirst Then Clear()
        Dim OpenTag As String = "<MOBI"
        Dim CloseTag As String = "/MOBI>"
        If strMarkup.IndexOf(OpenTag, IgnoreCase) >= 0 Then
            Return Preserve(strMarkup, OpenTag, CloseTag)
        Else
            Return strMarkup
        End If
    End Function

    Public Function Preserve(ByVal strMarkup As String, ByVal OpenTag As String, ByVal CloseTag As String) As String
        ' "<html>" starts with "<HTM" when case is ignored, and a bare "<TEX>" starts with "<TEX",
        ' so both are masked here to keep them from being taken as block openings.
        strMarkup = Replace(strMarkup, "<html>", "<@html>", -1, -1, CompareMethod.Text)
        strMarkup = Replace(strMarkup, "<TEX>", "<@TEX>", -1, -1, CompareMethod.Text)
        Dim PreservedText As String
        Dim iStart As Integer = InStr(strMarkup, OpenTag, CompareMethod.Text)
        Try
            Do While iStart > 0
                ' This is always the first close tag in the string, and a value of 0 (not found)
                ' or one before the open tag ends the loop, leaving later blocks unchanged.
                Dim iEnd As Integer = InStr(strMarkup, CloseTag, CompareMethod.Text)
                If iEnd <= iStart Then
                    Exit Do
                End If
                ' For "<HTM>x</HTM>" at the start, iStart is 1 and iEnd is 8, so the length is
                ' 8-1+5 = 12, which is the whole block.
                Dim strSect As String = strMarkup.Substring(iStart - 1, iEnd - iStart + Len(CloseTag))
                If Not strSect = "" Then
                    '~~> Do the code for Preserve only if strSect has a value
                    PreservedText = strSect
                    PreservedText = Mid(PreservedText, Len(OpenTag) + 1)
                    ' The text between OpenTag and CloseTag is kept, so the example above stores
                    ' ">x<" because the tags' own > and < remain.
                    PreservedText = Left(PreservedText, Len(PreservedText) - Len(CloseTag))
                    PreservedText = PreservedText.Trim
                    colHtml.Add(PreservedText, Nothing, Nothing, Nothing)
                    Counter += 1
                    ' Every identical copy of the block gets the same placeholder, while colHtml
                    ' still gains one entry.
                    strMarkup = Replace(strMarkup, strSect, PreserveTagOpen & Counter & PreserveTagClose, -1, -1, CompareMethod.Text)
                End If
                iStart = InStr(strMarkup, OpenTag, CompareMethod.Text)
            Loop
            ' These are only unmasked on the success path, and the Catch rethrows without undoing
            ' them.
            strMarkup = Replace(strMarkup, "<@html>", "<html>", -1, -1, CompareMethod.Text)
            strMarkup = Replace(strMarkup, "<@TEX>", "<TEX>", -1, -1, CompareMethod.Text)
            Return strMarkup
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function RestoreAll(ByVal Markup As String) As String
        Markup = Me.RestoreHTML(Markup)
        ' The TEX entity is matched case-sensitively here, while the HTM entity below ignores
        ' case.
        Markup = Replace(Markup, "&lt;TEX&gt;", "<TEX>", -1, -1, CompareMethod.Binary)
        Markup = Replace(Markup, "&lt;HTM&gt;", "<HTM>", -1, -1, CompareMethod.Text)
        Return Markup
    End Function

    Public Function RestoreHTML(ByVal Markup As String) As String
        For I = 1 To colHtml.Count
            ' The closing "!PSV]]" keeps placeholder 1 from matching inside placeholder 10. Each
            ' placeholder comes back as its stored inner text, without the original tags.
            Markup = Replace(Markup, PreserveTagOpen & I & PreserveTagClose, colHtml(I))
        Next
        Return Markup
    End Function

End Class
