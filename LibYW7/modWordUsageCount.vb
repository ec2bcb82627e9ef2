Imports System.Text.RegularExpressions
Imports LibLorbeto

''' <summary>
''' How often each word is used in the used scenes, one record per word, keyed by the word.
''' </summary>
Public Module modWordUsageCount
    Public Function ShowWordUsageCount(P As clsProject) As clsCollection(Of HashRec)
        Dim dCounts As New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        For Each ScID As Integer In P.SceneIDsInOrder(False)
            For Each M As Match In Regex.Matches(P.SceneByID(ScID).ConvertedToPlainText(), "[\p{L}\p{N}]+(['’][\p{L}\p{N}]+)*")
                dCounts(M.Value) = If(dCounts.ContainsKey(M.Value), dCounts(M.Value), 0) + 1
            Next
        Next
        Dim colHash As New clsCollection(Of HashRec)
        For Each kv In dCounts
            Dim H As New HashRec With {.Word = kv.Key, .Count = kv.Value}
            colHash.Add(H, kv.Key)
        Next
        Return colHash
    End Function
End Module
