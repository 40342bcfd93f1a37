''' <summary>
''' Checks that a history client's name is the text before the first dot, or the 36-character text
''' of a Guid, and that Clone keeps it.
''' </summary>
Public Class HistoryClientTests

    <Fact>
    Public Sub NameIsTextBeforeFirstDotOrGuidAndSurvivesClone()
        Assert.Equal("A", New CHistoryClient("A.B").Name)
        Dim aId As Guid = Guid.NewGuid()
        Assert.Equal(aId.ToString(), New CHistoryClient(aId).Name)
        Assert.Equal(36, New CHistoryClient(aId).Name.Length)

        Dim aClone As Object = New CHistoryClient("A.B").Clone()
        Assert.IsType(Of CHistoryClient)(aClone)
        Assert.Equal("A", CType(aClone, CHistoryClient).Name)
    End Sub

End Class
