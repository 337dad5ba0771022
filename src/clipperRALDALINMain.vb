' Runs a windowless Windows Forms message loop that takes polygon commands as files in the
' application folder and answers through files. A 100 ms poller checks runstop.txt, then, once
' commandready.txt exists, reads and deletes the command file and dispatches on its COMMAND
' element. A 200 ms heartbeat writes a counter and shuts down after 10000 ticks with no command.
' Load commands fill the module-level subject and clip lists, which later clip, union and offset
' commands read; results go into the shared solution list and are written to replyFile.txt, while
' progress.txt carries a paced status feed.
Imports System.Text
Imports ClipperLib
Imports System.Threading
Module ClipperRALDALINMain
    Friend WithEvents commandPoller As New Windows.Forms.Timer
    Friend WithEvents heartBeat As New Windows.Forms.Timer
    Private Const DEBUGOFF As Integer = 0
    Private Const DEBUGON As Integer = 1
    Private DEBUGFLAG As Integer = DEBUGOFF
    ''' <summary>
    ''' Subject and clip sets persist between commands, so one load can serve several operations;
    ''' each load command replaces its whole set.
    ''' </summary>
    Private subjectPath As List(Of List(Of IntPoint)) = New List(Of List(Of IntPoint))
    Private clipPath As List(Of List(Of IntPoint)) = New List(Of List(Of IntPoint))
    Private solution As List(Of List(Of IntPoint)) = New List(Of List(Of IntPoint))
    ''' <summary>
    ''' Clipper needs a PolyTree as output whenever open subject paths are present, so every clip
    ''' result lands here first and is then flattened into solution.
    ''' </summary>
    Private solutionTree As PolyTree = New PolyTree()
    Private currentDomain As AppDomain = AppDomain.CurrentDomain
    Private heartBeatValue As Long
    ''' <summary>
    ''' Both timers tick on this thread once Application.Run starts the message loop with no form;
    ''' the loop ends only through exitMain.
    ''' </summary>
    Sub main()

        heartBeatValue = 0
        heartBeat.Enabled = True
        heartBeat.Interval = 200
        commandPoller.Enabled = True
        commandPoller.Interval = 100
        System.Windows.Forms.Application.Run()

    End Sub
    ''' <summary>
    ''' Values reach Clipper by ordinal, so the order must match the library's PolyType: subject 0,
    ''' clip 1.
    ''' </summary>
    Private Enum PolyType
        ptSubject
        ptClip
    End Enum
    ''' <summary>
    ''' Order mirrors the library's ClipType ordinals: intersection 0, union 1, difference 2, xor 3.
    ''' </summary>
    Private Enum ClipType
        ctIntersection
        ctUnion
        ctDifference
        ctXor
    End Enum
    Private Sub commandPoller_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles commandPoller.Tick
        Dim fm As New fileManager
        ' Any failure inside a tick is skipped, so a bad file read never stops the poller.
        On Error Resume Next
        checkRunStop()
        If fm.filePresent(commandReadyName) Then
            Dim command As String = fm.fileRead(commandFileName)
            ' Returning here leaves both files in place, so an empty command file is read again on
            ' the next tick.
            If command.Trim(TRIMS) = "" Then
                Exit Sub
            End If
            fm.fileDelete(commandFileName)
            fm.fileDelete(commandReadyName)
            If command.Trim(TRIMS) = "" Then
                Exit Sub
            Else
                ' The poller stays off while the command runs, and the heartbeat count is then
                ' reset, so each handled command restarts the roughly 2000 second idle limit
                ' (10000 ticks × 200 ms).
                commandPoller.Enabled = False
                processCommand(command)
                heartBeatValue = 0
                commandPoller.Enabled = True
            End If

        End If
    End Sub

    Private Sub heartBeat_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles heartBeat.Tick
        On Error Resume Next
        Dim fm As New fileManager
        heartBeatValue += 1
        ' The counter is wrapped in angle brackets so a reader can tell a complete write from a
        ' partial one.
        fm.fileWrite(appPath() & "heartbeat.txt", "<" & heartBeatValue.ToString & ">")
        If heartBeatValue > 10000 Then
            exitMain()
        End If

    End Sub
    Private Sub processCommand(ByVal s As String)
        Dim command As String
        Dim xu As New XmlUtils
        Dim mu As New MyUtils
        mContext = "ClipperRALDALINMain/processCommand"
        command = xu.extract(s, "COMMAND")
        ' Progress 0 carries the command name; a command not in the list below yields only these
        ' two progress records and no reply.
        writeProgress("0", command)
        On Error GoTo ErrHandle
        Select Case command
            Case "load subject path" : loadSubjectPath(s, True)
            Case "load clip path" : loadClipperPath(s)
            Case "do keep out" : doKeepOut(xu.extract(s, "SEWBORDER"))
            Case "do keep in" : doKeepIn(xu.extract(s, "SEWBORDER"))
            Case "do union" : doUnion()
            Case "do poly offset" : doPolyOffset(s)
            Case "status" : writeReply("running", "")
            Case "error test" : mu.forceError()

        End Select
        writeProgress("100")
        Exit Sub
ErrHandle:
        ' Err.Description goes out as an ERROR reply, with mContext naming the last routine that
        ' set it.
        handleError(Err.Description)
    End Sub
    Public Sub exitMain()
        Dim fm As New fileManager
        fm.fileDelete(appPath() & "heartbeat.txt")
        ' An unread record, as when the controller is gone, would keep the final record waiting.
        fm.fileDelete(progressFileName)
        ' With the progress file already deleted, the wait inside writeProgress ends at once.
        writeProgress("100")
        writeReply("terminated", "")
        System.Windows.Forms.Application.Exit()
    End Sub
    Public Sub writeReply(ByVal status As String, ByVal content As String)
        Dim xu As New XmlUtils
        Dim fm As New fileManager
        Dim reply As String
        ' The reply holds a STATUS element and a CONTENT element, joined by CRLF.
        reply = xu.add(status, "STATUS") & vbCrLf
        reply = reply & xu.add(content, "CONTENT")
        fm.fileWrite(replyFileName, reply)
    End Sub
    Private Sub writeOverlaps(ByVal s As String)
        Dim fm As New fileManager
        Dim xu As New XmlUtils
        fm.fileWrite(replyFileName, xu.add(s, "OVERLAPS"))
    End Sub
    ''' <summary>
    ''' Serializes solution as "x,y" points joined by ":" and paths joined by "#", scaling back by
    ''' 0.001 with invariant culture; for example IntPoint (1500, -250) becomes "1.5,-0.25".
    ''' </summary>
    Public Sub sendResponse(Optional ByVal closeLoops As Boolean = False)
        mContext = "ClipperRALDALINMain/sendResponse"
        Dim returnString As New StringBuilder
        Dim accumString As New StringBuilder
        Dim ppath As New List(Of IntPoint)

        Dim ip As New IntPoint
        Dim firstPoint As IntPoint
        ' Sentinel meaning no point of the current path has been seen yet; firstPoint is reset to
        ' it before each path.
        Dim firstX As Int32 = -99999999

        firstPoint = New IntPoint

        For Each ppath In solution
            returnString.Clear()
            firstPoint.X = firstX
            For Each ip In ppath
                If firstPoint.X = firstX Then
                    firstPoint.X = ip.X
                    firstPoint.Y = ip.Y
                End If

                If returnString.Length > 0 Then returnString.Append(":")
                returnString.Append((ip.X * undoMSCALE).ToString(CultureInfo.InvariantCulture) & "," & (ip.Y * undoMSCALE).ToString(CultureInfo.InvariantCulture))

            Next
            ' ip still holds the path's last point after the loop; for an empty path firstPoint
            ' keeps the sentinel and closeLoop adds nothing.
            If closeLoops Then closeLoop(returnString, firstPoint, ip)

            If accumString.Length > 0 Then accumString.Append("#")
            accumString.Append(returnString.ToString)

        Next
        writeReply("OK", "<SOLUTION>" & accumString.ToString & "</SOLUTION>")
    End Sub
    ''' <summary>
    ''' Repeats the first point when it differs from the last, so (0,0),(1000,0),(1000,1000) ends
    ''' with ":0,0".
    ''' </summary>
    Private Sub closeLoop(ByRef s As StringBuilder, firstPoint As IntPoint, lastPoint As IntPoint)
        Dim firstX As Int32 = -99999999
        mContext = "ClipperRALDALINMain/closeLoop"
        If firstPoint.X = firstX Then
            'don't do anything.  Solution was an empty set
        Else

            If firstPoint.X <> lastPoint.X OrElse firstPoint.Y <> lastPoint.Y Then
                s.Append(":" & (firstPoint.X * undoMSCALE).ToString(CultureInfo.InvariantCulture) & "," & (firstPoint.Y * undoMSCALE).ToString(CultureInfo.InvariantCulture))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Parses PATH text "x,y:x,y#x,y:..." into integer points scaled by 1000 ("1.5,2" becomes
    ''' (1500, 2000)), replaces clipPath, and splits each ring into simple polygons.
    ''' </summary>
    Private Sub loadClipperPath(ByVal s As String, Optional ByVal sendMessage As Boolean = True)
        mContext = "ClipperRALDALINMain/loadClipperPath"
        Dim xu As New XmlUtils
        Dim st As String
        Dim sta() As String
        Dim isteps() As String
        Dim ip As IntPoint
        Dim i As Integer
        Dim j As Integer
        Dim ps() As String
        Dim pth As List(Of IntPoint)
        Dim pths As List(Of List(Of IntPoint))
        pth = New List(Of IntPoint)
        pths = New List(Of List(Of IntPoint))
        st = xu.extract(s, "PATH")
        ps = st.Split("#"c)
        clipPath.Clear()
        For i = 0 To ps.Length - 1
            sta = ps(i).Split(":"c)
            pth = New List(Of IntPoint)
            For j = 0 To sta.Length - 1
                isteps = sta(j).Split(","c)
                ip.X = Math.Round(Convert.ToDouble(isteps(0), CultureInfo.InvariantCulture) * MSCALE)
                ip.Y = Math.Round(Convert.ToDouble(isteps(1), CultureInfo.InvariantCulture) * MSCALE)
                pth.Add(ip)
            Next
            ' A self-crossing ring may come back as several polygons, or none, and each one is
            ' added as its own clip path.
            pths = ClipperLib.Clipper.SimplifyPolygon(pth)
            For Each pth In pths
                clipPath.Add(pth)
            Next
        Next
        If sendMessage Then
            writeReply("added clip path", "")
        End If
    End Sub

    ''' <summary>
    ''' Parses the same PATH format as loadClipperPath into subjectPath. Only doPolyOffset asks for
    ''' simplification; the load command keeps rings as given, which open-path clipping needs.
    ''' </summary>
    Private Sub loadSubjectPath(ByVal s As String, Optional ByVal sendmessage As Boolean = True, Optional ByVal simplify As Boolean = False)
        mContext = "ClipperRALDALINMain/loadSubjectPath"
        Dim xu As New XmlUtils
        Dim st As String
        Dim sta() As String
        Dim isteps() As String
        Dim ip As IntPoint
        Dim i As Integer
        Dim j As Integer
        Dim ps() As String
        Dim pth As List(Of IntPoint)
        Dim pths As List(Of List(Of IntPoint))
        Dim pathHolder() As List(Of IntPoint)
        st = xu.extract(s, "PATH")
        ps = st.Split("#"c)
        ReDim pathHolder(ps.Count)
        subjectPath.Clear()
        pths = New List(Of List(Of IntPoint))
        For i = 0 To ps.Count - 1
            pathHolder(i) = New List(Of IntPoint)
            sta = ps(i).Split(":"c)
            pathHolder(i).Clear()
            For j = 0 To sta.Length - 1
                isteps = sta(j).Split(","c)
                ip.X = Math.Round(Convert.ToDouble(isteps(0), CultureInfo.InvariantCulture) * MSCALE)
                ip.Y = Math.Round(Convert.ToDouble(isteps(1), CultureInfo.InvariantCulture) * MSCALE)
                ' A new IntPoint is added each time, so every list entry is its own point.
                pathHolder(i).Add(New IntPoint(ip))
            Next

            If simplify Then
                pths.Clear()
                pths = ClipperLib.Clipper.SimplifyPolygon(pathHolder(i))
                pth = New List(Of IntPoint)
                For Each pth In pths
                    subjectPath.Add(pth)
                Next
            Else
                subjectPath.Add(pathHolder(i))
            End If
        Next
        If sendmessage Then
            writeReply("added subject path", "")
        End If

    End Sub

    ''' <summary>
    ''' Keeps the parts of the subject lines that lie inside the clip polygons. Subjects are added
    ''' as open paths and clips as closed.
    ''' </summary>
    Private Sub doKeepIn(ByVal sewBorder As String, Optional ByVal forceClosed As Boolean = False)

        mContext = "ClipperRALDALINMain/doKeepIn"
        Dim ct As New Clipper
        writeProgress("0", "Loading Paths..")
        ct.AddPaths(subjectPath, PolyType.ptSubject, False)
        ct.AddPaths(clipPath, PolyType.ptClip, True)
        solution.Clear()
        writeProgress("10", "Clipping..")
        ct.Execute(ClipType.ctIntersection, solutionTree)
        solution = Clipper.PolyTreeToPaths(solutionTree)
        ' NONE returns closed loops straight from solution; CONTINUOUS or SEWBORDER hands clipPath
        ' and solution to TraverseManager for ordering; any other value writes no reply.
        Select Case sewBorder
            Case "NONE"
                sendResponse(True)
            Case "CONTINUOUS", "SEWBORDER"
                writeReply("OK", "<SOLUTION>" & arrangePaths(sewBorder) & "</SOLUTION>")

        End Select

    End Sub
    ''' <summary>
    ''' Keeps the parts of the open subject lines that lie outside the clip polygons, then replies
    ''' in the same way as doKeepIn.
    ''' </summary>
    Private Sub doKeepOut(ByVal sewBorder As String, Optional ByVal forceClosed As Boolean = False)
        mContext = "ClipperRALDALINMain/doKeepOut"
        Dim ct As New Clipper
        writeProgress("0", "Loading Paths..")
        ct.AddPaths(subjectPath, PolyType.ptSubject, False)
        ct.AddPaths(clipPath, PolyType.ptClip, True)
        solution.Clear()
        writeProgress("5", "Clipping..")
        ct.Execute(ClipType.ctDifference, solutionTree)
        writeProgress("10", "Formatting..")
        solution = Clipper.PolyTreeToPaths(solutionTree)
        Select Case sewBorder
            Case "NONE"
                sendResponse(True)
            Case "CONTINUOUS", "SEWBORDER"
                writeReply("OK", "<SOLUTION>" & arrangePaths(sewBorder) & "</SOLUTION>")
        End Select
    End Sub
    ''' <summary>
    ''' Treats both sets as closed areas and merges them; the loops are not closed in the reply,
    ''' unlike the clip operations.
    ''' </summary>
    Private Sub doUnion()
        mContext = "ClipperRALDALINMain/doUnion"
        Dim ct As New Clipper
        writeProgress("30", "Loading paths..")
        ct.AddPaths(subjectPath, PolyType.ptSubject, True)
        ct.AddPaths(clipPath, PolyType.ptClip, True)
        solution.Clear()
        writeProgress("30", "Joining..")
        ct.Execute(ClipType.ctUnion, solutionTree)
        writeProgress("60", "Formatting..")
        solution = Clipper.PolyTreeToPaths(solutionTree)
        sendResponse()

    End Sub
    ''' <summary>
    ''' Grows or shrinks the subject polygons by OFFSET, scaled so "0.5" becomes 500 units. Unless
    ''' LOAD is FALSE, the paths in this command replace the subject set and are simplified first.
    ''' </summary>
    Private Sub doPolyOffset(ByVal s As String)
        mContext = "ClipperRALDALINMain/doPolyOffset"
        Dim xu As New XmlUtils
        Dim et As ClipperLib.JoinType
        Dim po As ClipperLib.ClipperOffset
        Dim stepSize As Double
        Dim pth As List(Of IntPoint)
        Dim cornerType As String
        writeProgress("20", "Loading paths..")
        If xu.extract(s, "LOAD") <> "FALSE" Then loadSubjectPath(s, False, True)
        stepSize = Convert.ToDouble(xu.extract(s, "OFFSET"), CultureInfo.InvariantCulture) * MSCALE
        cornerType = xu.extract(s, "CORNERTYPE")
        ' An unmatched CORNERTYPE leaves et at its default ordinal 0, which is the library's
        ' jtSquare.
        Select Case cornerType
            Case "SQUARE" : et = ClipperLib.JoinType.jtSquare
            Case "ROUND" : et = ClipperLib.JoinType.jtRound
            Case "MITER" : et = ClipperLib.JoinType.jtMiter
        End Select
        po = New ClipperLib.ClipperOffset(2, 0.25)
        pth = New List(Of ClipperLib.IntPoint)
        For Each pth In subjectPath
            po.AddPath(pth, et, ClipperLib.EndType.etClosedPolygon)
        Next
        ' Set after AddPath yet still in effect, because the miter limit is read during Execute;
        ' this 8 overrides the 2 given to the constructor.
        po.MiterLimit = 8
        writeProgress("30", "Creating Echo")
        solution.Clear()
        po.Execute(solution, stepSize)

        ' Drops vertices within 0.005 integer units of a neighbour, a distance far below one
        ' scaled unit.
        solution = Clipper.CleanPolygons(solution, 0.005)
        writeProgress("95", "Formatting..")
        sendResponse(True)

    End Sub
    ''' <summary>
    ''' Uses progress.txt as a handshake: a middle record is written only once the reader has
    ''' deleted the previous one, and is dropped otherwise. "100" and "ERROR" wait in 150 ms steps
    ''' until the file is gone, so the final record is never lost.
    ''' </summary>
    Public Sub writeProgress(Optional ByVal progress As String = "100", Optional ByVal message As String = "", Optional ByVal context As String = "")
        Dim fm As New fileManager
        Dim xu As New XmlUtils
        Select Case progress
            Case "100", "ERROR"
                Do
                    Thread.Sleep(150)
                Loop While fm.filePresent(progressFileName)
            Case Else
                If Not fm.filePresent(progressFileName) Then

                Else
                    Exit Sub
                End If
        End Select

        fm.fileWrite(progressFileName, xu.add(progress, "PROGRESS") & xu.add(message, "MESSAGE") & xu.add(context, "CONTEXT"))

    End Sub
    Public Function commandReadyName() As String
        commandReadyName = appPath() & "commandready.txt"
    End Function
    Public Function commandFileName() As String
        commandFileName = appPath() & "commandFile.txt"
    End Function

    Public Function replyFileName() As String
        replyFileName = appPath() & "replyFile.txt"
    End Function
    Public Function progressFileName() As String
        progressFileName = appPath() & "progress.txt"
    End Function

    ''' <summary>
    ''' Called on every poll tick, so removing the &lt;RUN&gt; marker shuts the loop down within
    ''' about 100 ms.
    ''' </summary>
    Public Sub checkRunStop()
        Dim fM As New fileManager
        Dim runStop As String
        runStop = fM.fileRead(appPath() & "runstop.txt")
        If runStop.IndexOf("<RUN>") < 0 Then
            exitMain()
        End If
    End Sub
    Public Function appPath() As String
        ' DEBUGFLAG starts at DEBUGOFF and nothing here changes it, so the files live in the
        ' application's base directory.
        If (DEBUGFLAG = DEBUGOFF) Then
            appPath = AppDomain.CurrentDomain.BaseDirectory
        Else
            appPath = "c:\test\clipper\"
        End If
    End Function
    Private Function arrangePaths(ByVal sewTheBorder As String) As String
        Dim trMan As New TraverseManager
        arrangePaths = trMan.arrangePaths(clipPath, solution, sewTheBorder)
    End Function
    Public Sub handleError(ByVal eMsg As String)
        ' The reply goes first; the ERROR progress record may then block until the reader consumes
        ' the previous record.
        writeReply("ERROR", eMsg)
        writeProgress("ERROR", eMsg, mContext)

    End Sub
End Module
