''' <summary>
''' One test a job, each through the built helper as the design program drives it.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' The outline ring: points are separated by ":" and the coordinates within a point by ",".
    ''' </summary>
    Private Const SQUARE As String = "<PATH>0,0:10,0:10,10:0,10</PATH>"
    ''' <summary>
    ''' Three horizontal paths separated by "#", at y = 2, 5 and 8, each running from x = -5 to 15.
    ''' Each one crosses the square at x = 0 and at x = 10.
    ''' </summary>
    Private Const THREELINES As String = "<PATH>-5,2:15,2#-5,5:15,5#-5,8:15,8</PATH>"

    ''' <summary>
    ''' "#" becomes ":" so that a reply with several paths is read as one list of points. The set
    ''' ignores order and duplicates, so a closed ring whose last point repeats its first gives four
    ''' points for the square.
    ''' </summary>
    Private Shared Function pointSet(ByVal path As String) As HashSet(Of Tuple(Of Double, Double))
        Return New HashSet(Of Tuple(Of Double, Double))(HelperProcess.points(path.Replace("#", ":")))
    End Function

    ''' <summary>
    ''' Pairs a flat x,y argument list into points. It needs an even count, or the last step reads
    ''' past the end of the array.
    ''' </summary>
    Private Shared Function corners(ByVal ParamArray xy() As Double) As HashSet(Of Tuple(Of Double, Double))
        Dim result As New HashSet(Of Tuple(Of Double, Double))
        For i As Integer = 0 To xy.Length - 1 Step 2
            result.Add(Tuple.Create(xy(i), xy(i + 1)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The clip is loaded before the subject, and neither reply is checked.
    ''' </summary>
    Private Shared Sub loadSquareAndThreeLines(ByVal h As HelperProcess)
        h.send("<COMMAND>load clip path</COMMAND>" & SQUARE)
        h.send("<COMMAND>load subject path</COMMAND>" & THREELINES)
    End Sub

    <Fact>
    Public Sub startWritesARisingHeartbeat()
        Using h As New HelperProcess
            Dim first As String = File.ReadAllText(h.filePath("heartbeat.txt"))
            Threading.Thread.Sleep(1000)
            Dim second As String = File.ReadAllText(h.filePath("heartbeat.txt"))
            Assert.Matches("^<\d+>$", first)
            ' Both reads must be "<n>" numbers. The rise over the one-second sleep is accepted
            ' anywhere from 2 to 6, so the exact timing of the two reads does not matter.
            Assert.InRange(CInt(second.Trim("<"c, ">"c)) - CInt(first.Trim("<"c, ">"c)), 2, 6)
        End Using
    End Sub

    <Fact>
    Public Sub statusAnswersRunning()
        Using h As New HelperProcess
            ' The status reply is two lines joined by CR LF. send collects the progress records in
            ' arrival order: a 0 record naming the command, then the final 100 record.
            Assert.Equal("<STATUS>running</STATUS>" & vbCrLf & "<CONTENT></CONTENT>", h.send("<COMMAND>status</COMMAND>"))
            Assert.Equal({"<PROGRESS>0</PROGRESS><MESSAGE>status</MESSAGE><CONTEXT></CONTEXT>",
                          "<PROGRESS>100</PROGRESS><MESSAGE></MESSAGE><CONTEXT></CONTEXT>"}, h.progress)
        End Using
    End Sub

    <Fact>
    Public Sub loadSubjectPathReplacesEarlierPaths()
        Using h As New HelperProcess
            ' This triangle lies far from the square, and no clip path is loaded. If the second
            ' load appended instead of replacing, the union would also contain points near
            ' 100,100.
            h.send("<COMMAND>load subject path</COMMAND><PATH>100,100:110,100:110,110</PATH>")
            Assert.StartsWith("<STATUS>added subject path</STATUS>", h.send("<COMMAND>load subject path</COMMAND>" & SQUARE))
            Assert.Equal(corners(0, 0, 10, 0, 10, 10, 0, 10), pointSet(h.solution("<COMMAND>do union</COMMAND>")))
        End Using
    End Sub

    <Fact>
    Public Sub loadClipPathSplitsASelfCrossingRing()
        Using h As New HelperProcess
            Assert.StartsWith("<STATUS>added clip path</STATUS>", h.send("<COMMAND>load clip path</COMMAND><PATH>0,0:10,10:10,0:0,10</PATH>"))
            h.send("<COMMAND>load subject path</COMMAND><PATH>-5,2:15,2</PATH>")
            ' Worked example: the line y = 2 meets the left triangle's edge y = x at 2,2 and the
            ' right triangle's edge y = 10 - x at 8,2. This gives the pieces 0,2 to 2,2 and 8,2 to
            ' 10,2.
            h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>CONTINUOUS</SEWBORDER>")
            ' The sewing outline is the first ring: one triangle of the bow tie with the ends of
            ' the piece of line crossing it.
            Assert.Contains(pointSet(h.overlaps()(0)), {corners(0, 0, 5, 5, 0, 10, 0, 2, 2, 2), corners(10, 0, 10, 10, 5, 5, 8, 2, 10, 2)})
        End Using
    End Sub

    <Fact>
    Public Sub keepInKeepsThePartsInsideInEachMode()
        Using h As New HelperProcess
            loadSquareAndThreeLines(h)
            ' These are the six points where the three lines cross x = 0 and x = 10.
            Dim ends As HashSet(Of Tuple(Of Double, Double)) = corners(0, 2, 10, 2, 0, 5, 10, 5, 0, 8, 10, 8)
            ' In NONE mode each line inside the square comes back as its own path, separated by
            ' "#".
            Dim pieces() As String = h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>NONE</SEWBORDER>").Split("#"c)
            Assert.Equal(3, pieces.Length)
            For Each piece As String In pieces
                Dim p As List(Of Tuple(Of Double, Double)) = HelperProcess.points(piece)
                ' Each piece is start, far end, start again: three points, the first equal to the
                ' last, horizontal, and 10 apart. That is the part of a line from -5 to 15 that
                ' lies within 0 to 10.
                Assert.Equal(3, p.Count)
                Assert.Equal(p(0), p(2))
                Assert.Equal(p(0).Item2, p(1).Item2)
                Assert.Equal(10, Math.Abs(p(0).Item1 - p(1).Item1))
            Next
            Dim continuous As String = h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>CONTINUOUS</SEWBORDER>")
            ' One final record per command: none is left over for the next command.
            Threading.Thread.Sleep(500)
            Assert.False(File.Exists(h.filePath("progress.txt")))
            ' In CONTINUOUS mode the pieces are joined into one path with no jumps, and each of
            ' the six crossing points appears exactly once.
            Assert.DoesNotContain("#", continuous)
            Assert.Equal(6, HelperProcess.points(continuous).Count)
            Assert.Equal(ends, pointSet(continuous))
            ' The needle runs along the outline from 10,5 and from 0,5.
            Assert.Equal({"10,10:0,10:0,8:0,5:0,2:0,0:10,0:10,2:10,5:10,8", "0,0,0,1,0,0,0,0,1,0"}, h.overlaps())
            ' Here the outline is sewn as well, so its four corners join the point set.
            Dim sewn As String = h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>SEWBORDER</SEWBORDER>")
            ends.UnionWith(corners(0, 0, 10, 0, 10, 10, 0, 10))
            Assert.Equal(ends, pointSet(sewn))
            ' Each count is the CONTINUOUS count plus one, because sewing the border passes every
            ' outline point once more. For example, 0,5 goes from 1 to 2 and 0,0 from 0 to 1.
            Assert.Equal("1,1,1,2,1,1,1,1,2,1", h.overlaps()(1))
        End Using
        ' A culture with a decimal comma still reads and writes decimal points.
        Using h As New HelperProcess("de_DE.UTF-8")
            h.send("<COMMAND>load clip path</COMMAND><PATH>0,0:2.5,0:2.5,2.5:0,2.5</PATH>")
            h.send("<COMMAND>load subject path</COMMAND><PATH>-1,1.5:3,1.5#-1,0.5:1,0.5</PATH>")
            ' The line at y = 1.5 is cut to 0 to 2.5. The one at y = 0.5 stops at 1,0.5, inside
            ' the square, because it only ran to x = 1.
            Assert.Equal("0,1.5:2.5,1.5:0,1.5#0,0.5:1,0.5:0,0.5", h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>NONE</SEWBORDER>"))
            ' The path starts at the free end 1,0.5, runs along the outline from 0,0.5 up to
            ' 0,1.5, then takes the other line to 2.5,1.5.
            Assert.Equal("1,0.5:0,0.5:0,1.5:2.5,1.5", h.solution("<COMMAND>do keep in</COMMAND><SEWBORDER>CONTINUOUS</SEWBORDER>"))
            ' A miter offset of 0.5 moves 0 to -0.5 and 2.5 to 3. The ring closes by repeating
            ' 3,3, and every number is written with a decimal point.
            Assert.Equal("3,3:-0.5,3:-0.5,-0.5:3,-0.5:3,3", h.solution("<COMMAND>do poly offset</COMMAND><OFFSET>0.5</OFFSET><CORNERTYPE>MITER</CORNERTYPE><PATH>0,0:2.5,0:2.5,2.5:0,2.5</PATH>"))
        End Using
    End Sub

    <Fact>
    Public Sub keepOutKeepsThePartsOutsideInEachMode()
        Using h As New HelperProcess
            loadSquareAndThreeLines(h)
            Dim pieces() As String = h.solution("<COMMAND>do keep out</COMMAND><SEWBORDER>NONE</SEWBORDER>").Split("#"c)
            ' Two pieces per line: -5 to 0 and 10 to 15.
            Assert.Equal(6, pieces.Length)
            Dim outerEnds As HashSet(Of Tuple(Of Double, Double)) = corners(-5, 2, 15, 2, -5, 5, 15, 5, -5, 8, 15, 8)
            For Each mode As String In {"CONTINUOUS", "SEWBORDER"}
                Dim path As String = h.solution("<COMMAND>do keep out</COMMAND><SEWBORDER>" & mode & "</SEWBORDER>")
                ' xUnit's Subset takes the superset first, so this requires all six outer ends to
                ' be among the path's points.
                Assert.Subset(pointSet(path), outerEnds)
                ' Nothing strictly inside the clip ring.
                Assert.All(pointSet(path), Sub(p) Assert.False(p.Item1 > 0 And p.Item1 < 10 And p.Item2 > 0 And p.Item2 < 10))
            Next
            ' Keep out writes the overlaps file as well.
            Assert.True(File.Exists(h.filePath("overlaps.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub unionJoinsSubjectAndClip()
        Using h As New HelperProcess
            h.send("<COMMAND>load subject path</COMMAND>" & SQUARE)
            h.send("<COMMAND>load clip path</COMMAND><PATH>5,5:15,5:15,15:5,15</PATH>")
            Dim ring As String = h.solution("<COMMAND>do union</COMMAND>")
            Assert.Equal(8, HelperProcess.points(ring).Count)
            ' The two squares overlap on 5 to 10. The union is an L-shaped ring of eight vertices:
            ' the crossings 10,5 and 5,10 are added and the inner corner 10,10 is dropped.
            Assert.Equal(corners(0, 0, 10, 0, 10, 5, 15, 5, 15, 15, 5, 15, 5, 10, 0, 10), pointSet(ring))
        End Using
    End Sub

    <Fact>
    Public Sub polyOffsetGrowsOrShrinksByCornerType()
        Using h As New HelperProcess
            Dim offset As String = "<COMMAND>do poly offset</COMMAND><OFFSET>1</OFFSET>" & SQUARE
            Dim miter As List(Of Tuple(Of Double, Double)) = HelperProcess.points(h.solution(offset & "<CORNERTYPE>MITER</CORNERTYPE>"))
            ' The first point repeats as the last, so the ring is closed. The set then holds the
            ' four corners pushed out diagonally by 1.
            Assert.Equal(miter.First, miter.Last)
            Assert.Equal(corners(-1, -1, 11, -1, 11, 11, -1, 11), New HashSet(Of Tuple(Of Double, Double))(miter))
            ' Square corners are cut at distance 1 from the corner, so none reaches -1,-1.
            Dim cut As HashSet(Of Tuple(Of Double, Double)) = pointSet(h.solution(offset & "<CORNERTYPE>SQUARE</CORNERTYPE>"))
            ' Each of the four corners is replaced by two points.
            Assert.Equal(8, cut.Count)
            Assert.DoesNotContain(Tuple.Create(-1.0, -1.0), cut)
            Dim round As HashSet(Of Tuple(Of Double, Double)) = pointSet(h.solution(offset & "<CORNERTYPE>ROUND</CORNERTYPE>"))
            Assert.True(round.Count > 16)
            ' The formula is the distance from a point to the square 0 to 10. On each axis it
            ' takes how far the point lies beyond 5 from the centre 5, or 0 if it does not. For
            ' example, -1,5 gives 1 and 0, so the distance is 1. The 0.99 to 1.01 range allows for
            ' rounding of the arc points.
            Assert.All(round, Sub(p) Assert.InRange(Math.Sqrt(Math.Max(0, Math.Abs(p.Item1 - 5) - 5) ^ 2 + Math.Max(0, Math.Abs(p.Item2 - 5) - 5) ^ 2), 0.99, 1.01))
            ' LOAD FALSE offsets the subject loaded by the previous offset, not the PATH given.
            Dim shrunk As String = h.solution("<COMMAND>do poly offset</COMMAND><OFFSET>-1</OFFSET><CORNERTYPE>MITER</CORNERTYPE><LOAD>FALSE</LOAD><PATH>0,0:1,0:1,1</PATH>")
            ' The square 0 to 10 shrunk by 1 gives 1 to 9, while the PATH triangle would have
            ' collapsed. The result therefore shows which subject was used.
            Assert.Equal(corners(1, 1, 9, 1, 9, 9, 1, 9), pointSet(shrunk))
        End Using
    End Sub

    <Fact>
    Public Sub errorsAreRepliedWithTheRoutine()
        Using h As New HelperProcess
            Dim reply As String = h.send("<COMMAND>error test</COMMAND>")
            ' The CONTENT of an error reply carries the message, and the final progress record
            ' must repeat that same message along with the routine that failed.
            Dim message As String = New XmlUtils().extract(reply, "CONTENT")
            Assert.StartsWith("<STATUS>ERROR</STATUS>", reply)
            Assert.NotEqual("", message)
            Assert.Equal("<PROGRESS>ERROR</PROGRESS><MESSAGE>" & message & "</MESSAGE><CONTEXT>MyUtils/forceError</CONTEXT>", h.progress.Last)
            ' "a,b" cannot be read as numbers, so loading fails, and the context names the loading
            ' routine.
            Assert.StartsWith("<STATUS>ERROR</STATUS>", h.send("<COMMAND>load subject path</COMMAND><PATH>a,b:1,1</PATH>"))
            Assert.EndsWith("<CONTEXT>ClipperRALDALINMain/loadSubjectPath</CONTEXT>", h.progress.Last)
            ' The helper keeps running after both errors.
            Assert.Equal("<STATUS>running</STATUS>" & vbCrLf & "<CONTENT></CONTENT>", h.send("<COMMAND>status</COMMAND>"))
        End Using
    End Sub

    <Fact>
    Public Sub finalProgressWaitsForThePreviousRecord()
        Using h As New HelperProcess
            ' writeCommand does not take progress records, so the 0 record stays in progress.txt
            ' after the reply appears.
            h.writeCommand("<COMMAND>status</COMMAND>")
            HelperProcess.waitFor(Function() File.Exists(h.filePath("replyFile.txt")))
            Threading.Thread.Sleep(500)
            Assert.Equal("<PROGRESS>0</PROGRESS><MESSAGE>status</MESSAGE><CONTEXT></CONTEXT>", h.takeProgress())
            ' The 100 record appears only after the 0 record has been taken.
            HelperProcess.waitFor(Function() h.takeProgress() <> "")
            Assert.StartsWith("<PROGRESS>100<", h.progress.Last)
            ' A command the helper does not know gets progress 100 and no reply.
            h.writeCommand("<COMMAND>unknown</COMMAND>")
            ' The wait succeeds only once a record starting with 100 is read.
            HelperProcess.waitFor(Function() h.takeProgress().StartsWith("<PROGRESS>100<"))
            Threading.Thread.Sleep(300)
            Assert.False(File.Exists(h.filePath("replyFile.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub stopRepliesTerminatedAndExits()
        Using h As New HelperProcess
            h.stopHelper()
            ' On stop the helper removes its heartbeat and writes a terminated reply before it
            ' exits.
            Assert.False(File.Exists(h.filePath("heartbeat.txt")))
            Assert.Equal("<STATUS>terminated</STATUS>" & vbCrLf & "<CONTENT></CONTENT>", File.ReadAllText(h.filePath("replyFile.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub serializerWritesAndReadsBackAnObject()
        Dim s As New Serializer
        Dim ends As New PatEndPoints
        ends.startMaskIdx = 3
        ' With only the start attached, the section type is DANGLE.
        ends.endMaskIdx = -1
        ends.used = True
        Dim fileName As String = Path.GetTempFileName
        s.serializeObject(fileName, ends)
        ' back is declared As Object, so getSectionType and used below are late-bound calls.
        Dim back As Object = New PatEndPoints
        s.deSerializeObject(fileName, back)
        Assert.IsType(Of PatEndPoints)(back)
        Assert.Equal("DANGLE", back.getSectionType)
        Assert.True(back.used)
        ' The file declares UTF-8 and the string UTF-16; the XML after the declaration is the same.
        Dim fromString As String = s.toXMLString(ends)
        Assert.Equal(fromString.Substring(fromString.IndexOf("?>")), File.ReadAllText(fileName).Substring(File.ReadAllText(fileName).IndexOf("?>")))
        File.Delete(fileName)
    End Sub
End Class
