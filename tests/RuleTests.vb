''' <summary>
''' The rules the jobs rest on: how TraverseManager arranges sections inside the outline square
''' 0,0:10,0:10,10:0,10, the geometry of MyUtils, section types and the poller.
''' </summary>
Public Class RuleTests
    ' arrangePaths writes progress records beside the tests; they are dropped as the design program
    ' would, so that a final record never waits.
    Private Shared ReadOnly mProgressSink As New Threading.Timer(Sub(state) File.Delete(AppDomain.CurrentDomain.BaseDirectory & "progress.txt"), Nothing, 0, 50)

    Private Shared Function pt(ByVal x As Long, ByVal y As Long) As IntPoint
        Dim p As IntPoint
        p.X = x
        p.Y = y
        Return p
    End Function

    ''' <summary>
    ''' A path from x,y pairs in input units, scaled as the helper scales them.
    ''' </summary>
    Private Shared Function path(ByVal ParamArray xy() As Long) As List(Of IntPoint)
        Dim result As New List(Of IntPoint)
        For i As Integer = 0 To xy.Length - 1 Step 2
            result.Add(pt(xy(i) * 1000, xy(i + 1) * 1000))
        Next
        Return result
    End Function

    Private Shared Function arrange(ByVal sewBorder As String, ByVal ParamArray sections() As List(Of IntPoint)) As String
        Dim outline As New List(Of List(Of IntPoint)) From {path(0, 0, 10, 0, 10, 10, 0, 10)}
        Return New TraverseManager().arrangePaths(outline, sections.ToList, sewBorder)
    End Function

    <Fact>
    Public Sub islandsAreJoinedByJumpsToTheNearerEnd()
        ' The first island is sewn from its start, then the needle jumps to 8,7, the nearer end of
        ' the second.
        Assert.Equal("2,5:8,5#8,7:2,7", arrange("CONTINUOUS", path(2, 5, 8, 5), path(2, 7, 8, 7)))
        ' No section end lies on the outline, so the border is sewn after a jump, from node 0.
        Assert.Equal("2,5:8,5#8,7:2,7#0,0:10,0:10,10:0,10:0,0", arrange("SEWBORDER", path(2, 5, 8, 5), path(2, 7, 8, 7)))
    End Sub

    <Fact>
    Public Sub danglesStartAtAFreeEndAndRunAlongTheOutline()
        ' The first dangle is entered at its free start and left at 10,5; the outline leads to the
        ' other dangle's attached start at 10,8.
        Assert.Equal("2,5:10,5:10,8:3,8", arrange("CONTINUOUS", path(2, 5, 10, 5), path(10, 8, 3, 8)))
    End Sub

    <Fact>
    Public Sub attachedSectionsAreJoinedTheShorterWayRound()
        ' From 10,2 the outline runs forward, counter-clockwise, 3 units to 10,5.
        Assert.Equal("0,2:10,2:10,5:0,5", arrange("CONTINUOUS", path(0, 2, 10, 2), path(0, 5, 10, 5)))
        ' From 10,5 forward to 0,2 is 23 units and back to 10,2 is 3, so it goes back.
        Assert.Equal("0,5:10,5:10,2:0,2", arrange("CONTINUOUS", path(0, 5, 10, 5), path(0, 2, 10, 2)))
    End Sub

    <Fact>
    Public Sub getAlphaPlacesAPointOnAnEdge()
        Dim u As New MyUtils
        Assert.Equal(0.25, u.getAlpha(pt(0, 0), pt(100, 0), pt(25, 0)))
        ' 3 units off a vertical edge is within the 5 allowed; the fraction is taken along y.
        Assert.Equal(0.5, u.getAlpha(pt(0, 0), pt(0, 100), pt(3, 50)))
        Assert.Equal(-1, u.getAlpha(pt(0, 0), pt(100, 0), pt(50, 6)))
        Assert.Equal(-1, u.getAlpha(pt(0, 0), pt(100, 0), pt(100, 0)))
        Assert.Equal(-1, u.getAlpha(pt(0, 0), pt(100, 0), pt(-10, 0)))
        Assert.Equal(-1, u.getAlpha(pt(7, 7), pt(7, 7), pt(7, 7)))
    End Sub

    <Fact>
    Public Sub distancePointToLineMeasuresToTheWholeLine()
        Dim u As New MyUtils
        Assert.Equal(7, u.distancePointToLine(pt(0, 0), pt(10, 0), pt(20, 7)))
        Assert.Equal(-1, u.distancePointToLine(pt(2, 2), pt(2, 2), pt(5, 5)))
    End Sub

    <Fact>
    Public Sub getSectionTypeFollowsTheAttachedEnds()
        Dim ends As New PatEndPoints
        For Each c As Tuple(Of Integer, Integer, String) In {Tuple.Create(-1, -1, "ISLAND"), Tuple.Create(0, 0, "ATTACHED"),
                Tuple.Create(4, 7, "ATTACHED"), Tuple.Create(0, -1, "DANGLE"), Tuple.Create(-1, 5, "DANGLE")}
            ends.startMaskIdx = c.Item1
            ends.endMaskIdx = c.Item2
            Assert.Equal(c.Item3, ends.getSectionType)
        Next
    End Sub

    <Fact>
    Public Sub pollerLeavesABlankCommandInPlace()
        Using h As New HelperProcess
            File.WriteAllText(h.filePath("commandFile.txt"), vbCrLf & vbLf)
            File.WriteAllText(h.filePath("commandready.txt"), "")
            Threading.Thread.Sleep(600)
            Assert.True(File.Exists(h.filePath("commandFile.txt")))
            Assert.True(File.Exists(h.filePath("commandready.txt")))
            Assert.False(File.Exists(h.filePath("progress.txt")))
            ' The same files are read again, so a command written later runs.
            Assert.StartsWith("<STATUS>running</STATUS>", h.send("<COMMAND>status</COMMAND>"))
        End Using
    End Sub
End Class
