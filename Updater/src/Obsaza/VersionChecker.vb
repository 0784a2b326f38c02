Namespace Obsaza.Utility

    Public Class VersionChecker

        ' True when current is at least latest. Dotted parts are compared as numbers, so "1.10" is
        ' newer than "1.9"; a missing part counts as 0.
        Public Shared Function isNew(ByVal current As String, ByVal latest As String) As Boolean
            Dim currentParts As String() = current.Split("."c)
            Dim latestParts As String() = latest.Split("."c)
            For i As Integer = 0 To Math.Max(currentParts.Length, latestParts.Length) - 1
                Dim currentPart As Double = If(i < currentParts.Length, Val(currentParts(i)), 0)
                Dim latestPart As Double = If(i < latestParts.Length, Val(latestParts(i)), 0)
                If currentPart <> latestPart Then
                    Return currentPart > latestPart
                End If
            Next
            Return True
        End Function

    End Class

End Namespace
