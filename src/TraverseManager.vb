' Orders a set of open sections lying inside a mask outline into one continuous point path,
' running along the outline between sections where it can and jumping where it cannot.
' arrangePaths links the first mask ring into maskVert, splices each section end that lies on an
' outline edge in as an intersection node, then precomputes edge lengths and, per intersection,
' the nearest intersection of another section each way. A command list, pathScript, then grows one
' line at a time, each new line chosen from the fields parsePathScript reads out of the last,
' until DONE. buildPaths replays that list into one coordinate string, and makeOverlaps writes
' per-edge traversal counts.
Imports ClipperLib

Public Class TraverseManager
    ''' <summary>
    ''' Mask outline as a doubly linked ring: slots 0 to maskVertMax hold the original vertices and
    ''' later slots hold spliced-in intersection nodes, so ring order follows nextIdx and priorIdx,
    ''' not array order. Slot 0 is always an original vertex, which is why whole-ring walks start
    ''' and stop at 0.
    ''' </summary>
    Private maskVert() As TraversePoint
    ''' <summary>
    ''' Index of the last original mask vertex; insertIntersections tests only the edges that start
    ''' at these vertices.
    ''' </summary>
    Private maskVertMax As Integer
    ''' <summary>
    ''' Next free maskVert slot for an intersection node; after insertIntersections it equals the
    ''' number of slots filled.
    ''' </summary>
    Private intersectIdx As Integer
    ''' <summary>
    ''' Indexed in the order of the solution list; that index is the section number carried in
    ''' script lines and stored as sectionIdx on intersection nodes.
    ''' </summary>
    Private patVert() As PatEndPoints                                                   ' endpoints of patterns
    ''' <summary>
    ''' Each line has four space-separated fields: command, section index, end letter, and a node
    ''' list or marker. Forward PATHTO lines carry a fifth distance field that parsePathScript
    ''' ignores.
    ''' </summary>
    Private pathScript As New List(Of String)                                           ' sequence full, unsewn list represents composed TraversePath
    Private dangles() As String                                                         ' list of pattern index's for dangle type patterns
    Private dangleCount As Integer                                                      ' count of unused dangles
    ''' <summary>
    ''' Includes dangle sections too, since getdangles counts both kinds and consumePatSection
    ''' uncounts both.
    ''' </summary>
    Private attachedCount As Integer                                                    ' count of unused attached patterns
    ''' <summary>
    ''' Kept as text such as "0,2,5"; removePatIdx strips entries as sections are consumed, and
    ''' findNextClosest treats an empty list as every section placed.
    ''' </summary>
    Private patIdxList As String                                                        ' list of pattern index numbers still availiable to sew
    Private lastPatIdx As Integer                                                       ' most recent
    Private lastPatPoint As New IntPoint
    ''' <summary>
    ''' Section count from initPatVert, doubled in arrangePaths before it scales the progress value.
    ''' </summary>
    Private mNumSections As Integer
    Private mTsize As Integer
    Private mLoadStatus As String
    Private mSewBorderMode As String                                                    ' "SEWBORDER" or "NOBORDER"
    'path generation
    Private scriptCmd As String = ""
    ''' <summary>
    ''' These, with scriptCmd, hold the fields of the script line last parsed; the loop handlers and
    ''' addBorder read them instead of taking parameters, so they are only meaningful right after
    ''' parsePathScript.
    ''' </summary>
    Private mPatIdx As Integer = -1
    Private mWhichPatEnd As String = ""
    Private mPathTo As String = "X"
    ''' <summary>
    ''' Keeps the border lap to at most one per buildPaths, either before the first qualifying
    ''' section or, failing that, at the end.
    ''' </summary>
    Private mBorderSewn As Boolean

    Private mNotTraversed As String


    'call this public function to get the soluion path
    Public Function arrangePaths(ByVal clipPath As List(Of List(Of IntPoint)), ByVal solution As List(Of List(Of IntPoint)), ByVal sewBorderMode As String) As String
        mContext = "TraverseManager/arrangePaths"

        mSewBorderMode = sewBorderMode
        initMaskVert(clipPath, solution.Count)
        patIdxList = initPatVert(solution)


        insertIntersections()
        getdangles()

        ' Reset here so buildPaths can emit the border again if this instance is used for another
        ' arrangement.
        mBorderSewn = False

        calculateDistances()
        setAdjacancyInfo()
        Call writeProgress("20", "Optimizing..", "")
        Dim kLoop As Integer
        Dim kRaw, prop As Double
        Dim apath As String
        Dim quit As Boolean = False
        pathScript.Clear()
        ' Seeded with START; each pass parses only the newest line and appends one more, so the
        ' list is both the plan and the loop's state.
        pathScript.Add("START -1 -1 X")
        ' Each section usually costs two script steps, a connector and the SECTION itself, so the
        ' count is doubled to scale progress from 20 to 80; with 5 sections, step 5 reports 20 +
        ' 60 * 5 / 10 = 50. The few steps past that stay at 80, short of the final 100.
        mNumSections = mNumSections * 2
        ' START tries the first dangle, else NO-DANGLES takes the first attached section; after a
        ' SECTION or NO-ONPATH, findClosest appends PATHTO, PATHTOREVERSE, MOVETO, NO-ONPATH or
        ' DONE; every move line is followed by a SECTION for the same section and end.
        Do While True
            parsePathScript()
            Select Case scriptCmd
                Case "START"
                    getFirstdanglePath()
                Case "NO-DANGLES"
                    getFirstOnPath()
                Case "SECTION", "NO-ONPATH"
                    findClosest()
                Case "PATHTO", "PATHTOREVERSE", "MOVETO"
                    addSection()
                Case "DONE"
                    quit = True
            End Select
            ' Guards the division when the solution had no sections.
            If mNumSections > 0 Then
                kLoop += 1
                kRaw = kLoop / mNumSections
                prop = Math.Min(20 + (60 * kRaw), 80)
                Call writeProgress(prop.ToString(CultureInfo.InvariantCulture), "Optimizing..", "")
            End If
            If quit Then Exit Do
        Loop
        apath = buildPaths()
        makeOverlaps()         'temporary to make overlaps file to be opened in eq by clipperPreview 
        Return apath
    End Function
    ''' <summary>
    ''' Walks the ring in link order from slot 0, pairing each node's coordinates with its traversed
    ''' count, which counts passes over the edge leaving that node forward. The file holds
    ''' coordinates joined by ":", then "%", then the counts joined by "," in the same order.
    ''' </summary>
    Private Sub makeOverlaps()
        mContext = "TraverseManager/makeOverlaps"
        Dim count As Integer
        Dim s1, s2 As New System.Text.StringBuilder
        count = 0
        Do While True
            If s1.Length > 0 Then s1.Append(":")
            s1.Append(maskVert(count).xyToString(undoMSCALE))
            If s2.Length > 0 Then s2.Append(",")
            s2.Append(maskVert(count).traversed.ToString)
            count = maskVert(count).nextIdx
            If count = 0 Then Exit Do
        Loop
        Dim fileMgr As New fileManager
        Dim XmlUtils As New XmlUtils
        fileMgr.fileWrite(appPath() & "overlaps.txt", XmlUtils.add(s1.ToString & "%" & s2.ToString, "OVERLAPS", False))
    End Sub
    ''' <summary>
    ''' Replays pathScript in order without changing it, turning node lists and sections into
    ''' coordinate strings, then joins them. Example: items "a:b", "b:c", "#", "d:e" become
    ''' "a:b:c#d:e", since a point repeated at a junction is dropped and ":#:" collapses to "#".
    ''' </summary>
    Private Function buildPaths() As String
        mContext = "TraverseManager/buildPaths"
        Dim pathList As New List(Of String)
        pathList.Clear()
        Call writeProgress("90", "Building Data..", "")
        For Each strLine As String In pathScript
            parsePathScript(strLine)
            ' Called before each line is handled, so a border lap found here lands ahead of that
            ' section's points and starts and ends at the mask node of the end named on the line.
            Call addBorder(pathList, False)
            Select Case scriptCmd
                Case "PATHTO"
                    ' Reverse node lists are already stored in walk order, so both directions
                    ' convert the same way.
                    pathList.Add(Me.convertToPoints(mPathTo))
                Case "PATHTOREVERSE"
                    pathList.Add(Me.convertToPoints(mPathTo))
                Case "MOVETO"
                    ' A jump is marked by "#" instead of connecting points; none is needed before the first
                    ' item.
                    If pathList.Count > 0 Then pathList.Add("#")
                Case "SECTION"
                    pathList.Add(addSectionPoints(mPatIdx, mWhichPatEnd))
            End Select
        Next
        Call writeProgress("95", "Building Data..", "")
        ' Forced call: if no section offered a border node, the lap is appended after a jump,
        ' starting from slot 0.
        Call addBorder(pathList, True)
        Dim answer As New System.Text.StringBuilder
        answer.Clear()
        Dim pathItem As String = ""
        Dim lastPoint As String = "DUMMY"
        Dim firstPoint As String = ""
        Dim myUtils As New MyUtils
        For Each pathItem In pathList
            firstPoint = myUtils.getStartItem(pathItem, ":")
            ' Dropping a first point equal to the previous item's last point avoids a doubled
            ' coordinate where one item ends exactly where the next begins.
            If firstPoint = lastPoint Then
                pathItem = myUtils.removeStartItem(pathItem, ":")
            End If
            ' An item emptied by that removal adds nothing.
            If pathItem.Length > 0 Then
                answer.Append(pathItem)
                answer.Append(":")
            End If
            lastPoint = myUtils.getEndItem(pathItem, ":")
        Next
        ' The final separator is cut, and ":#:" becomes "#" so a jump sits directly between two
        ' points.
        Dim result As String = answer.ToString.Substring(0, answer.Length - 1).Replace(":#:", "#")
        Return result
    End Function

    ''' <summary>
    ''' Adds the full outline lap once, and only in "SEWBORDER" mode. Non-forced calls act only on
    ''' SECTION lines whose named end maps to a mask node and whose matching patVert end is linked;
    ''' the lap then runs forward from that node around to itself.
    ''' </summary>
    Private Sub addBorder(ByVal pathList As List(Of String), ByVal force As Boolean)
        mContext = "TraverseManager/addBorder"
        Dim minorKey As String
        If mSewBorderMode <> "SEWBORDER" Then Exit Sub
        If mBorderSewn Then Exit Sub
        If force Then
            pathList.Add("#")
            pathList.Add(convertToPoints(getBorderPath(0, 0, "FORWARD")))
            mBorderSewn = True
            Exit Sub
        End If
        If mPatIdx = -1 Then Exit Sub
        Select Case scriptCmd
            Case "SECTION", "SECTIONREVERSE"
                '----OK BREAK OUT OF SELECT
            Case Else
                Exit Sub
        End Select
        Dim idx As Integer = patVert(mPatIdx).getPointIdx(mWhichPatEnd)
        If idx < 0 Then     '--has no border points
            Exit Sub
        End If
        ' whichEnd on the mask node tells which section end it was spliced for; the matching
        ' startMaskIdx or endMaskIdx must be set before the lap is used.
        minorKey = maskVert(idx).whichEnd
        Select Case minorKey
            Case "S"
                If patVert(mPatIdx).startMaskIdx = -1 Then Exit Sub
            Case "E"
                If patVert(mPatIdx).endMaskIdx = -1 Then Exit Sub
        End Select
        ' getBorderPath also raises traversed counts along the lap, so border passes show in the
        ' overlaps output.
        pathList.Add(convertToPoints(getBorderPath(idx, idx, "FORWARD")))
        mBorderSewn = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Maps comma-separated maskVert indices to coordinates scaled by undoMSCALE, joined by ":";
    ''' for example, "4,9" yields the coordinates of slots 4 and 9.
    ''' </summary>
    Private Function convertToPoints(ByVal s As String) As String
        Dim idx As Integer
        Dim answer As New System.Text.StringBuilder
        idx = 0
        mContext = "TraverseManager/convertToPoints"
        If s.Length = 0 Then Return ""
        Dim k() As String = s.Split(",")
        For i = 0 To k.Count - 1
            idx = Val(k(i))
            answer.Append(maskVert(idx).xyToString(undoMSCALE) & ":")
        Next
        Return answer.ToString.Substring(0, answer.Length - 1)
    End Function

    ''' <summary>
    ''' "E" asks PatEndPoints for getPathList(True), and any other letter asks for
    ''' getPathList(False), so the end letter on a SECTION line decides the direction its points are
    ''' emitted.
    ''' </summary>
    Private Function addSectionPoints(ByVal patIdx As Integer, ByVal whichEnd As String) As String
        mContext = "TraverseManager/addSectionPoints"
        Select Case whichEnd
            Case "E"
                Return patVert(patIdx).getPathList(True)
        End Select
        Return patVert(patIdx).getPathList(False)
    End Function
    ''' <summary>
    ''' Walks the ring from startIdx by nextIdx ("FORWARD") or priorIdx ("REVERSED") until endIdx,
    ''' listing both ends. The end test follows the first step, so startIdx = endIdx gives a full
    ''' lap: ring 0→4→1→2 from 0 yields "0,4,1,2,0". Any other whichWay returns "".
    ''' </summary>
    Private Function getBorderPath(ByVal startIdx As Integer, ByVal endIdx As Integer, ByVal whichWay As String) As String
        mContext = "TraverseManager/getBorderPoints"
        Dim idx As Integer
        Dim within As New System.Text.StringBuilder : within.Clear()
        idx = startIdx
        within.Append(idx.ToString)
        Dim kResult As String = ""
        Select Case whichWay
            Case "FORWARD"               '-go forward
                Do While True
                    idx = maskVert(idx).nextIdx
                    within.Append(",")
                    within.Append(idx.ToString)
                    If idx = endIdx Then Exit Do
                Loop
                kResult = within.ToString
                updateTraversesForward(kResult)
            Case "REVERSED"
                Do While True
                    idx = maskVert(idx).priorIdx
                    within.Append(",")
                    within.Append(idx.ToString)
                    If idx = endIdx Then Exit Do
                Loop
                kResult = within.ToString
                updateTraversesReverse(kResult)
        End Select
        Return kResult

    End Function

    ''' <summary>
    ''' With no argument it reads the newest script line, which drives the arrangePaths loop;
    ''' buildPaths passes each line in turn instead. Val turns "-1" into -1, the placeholder for no
    ''' section.
    ''' </summary>
    Private Sub parsePathScript(Optional ByVal s As String = "")
        mContext = "TraverseManager/parsePathScript"
        Dim k() As String
        If s = "" Then
            k = pathScript.Last.Split(" ")
        Else
            k = s.Split(" ")
        End If
        scriptCmd = k(0)
        mPatIdx = Val(k(1))
        mWhichPatEnd = k(2)
        mPathTo = k(3)
    End Sub

    ''' <summary>
    ''' Routes by where the just-placed section left off: if its other end lies on the mask, it
    ''' searches along the outline; otherwise it jumps to the nearest free end.
    ''' </summary>
    Private Sub findClosest()
        Dim k As String
        mContext = "TraverseManager/findClosest"
        k = getEndPointStatus()
        Select Case k
            Case "ONPATH"
                findClosestOnPath()
            Case Else
                findNextClosest()
        End Select
    End Sub
    Private Function getEndPointStatus() As String
        Dim k As Integer
        mContext = "TraverseManager/getEndPointStatus"
        If mPatIdx < 0 Then Return "OFFPATH"
        ' "NO-ONPATH" forces OFFPATH, so a failed outline search falls back to a jump instead of
        ' repeating the same search.
        If scriptCmd = "NO-ONPATH" Then Return "OFFPATH"
        k = patVert(mPatIdx).getTheOtherEnd(mWhichPatEnd)
        If k = -1 Then Return "OFFPATH"
        Return "ONPATH"
    End Function
    ''' <summary>
    ''' Measures from the far end of the last section (its end point when entered at "S", its start
    ''' point when entered at "E") to both ends of every remaining section, then emits MOVETO to the
    ''' nearest, naming the end found. With no last section it takes the first listed section at
    ''' "S"; with none left, it emits DONE.
    ''' </summary>
    Public Sub findNextClosest()
        mContext = "TraverseManager/findNextClosest"
        If patIdxList.Length < 1 Then
            pathScript.Add("DONE -1 -1 X")
            Exit Sub
        End If

        Dim strList() As String = patIdxList.Split(",")

        If mPatIdx < 0 Then
            pathScript.Add("MOVETO " & strList(0) & " S X")
            Exit Sub
        End If

        Dim ep As New IntPoint
        Select Case mWhichPatEnd
            Case "S"
                patVert(mPatIdx).getEndPoint(ep)
            Case "E"
                patVert(mPatIdx).getStartPoint(ep)
        End Select
        Dim minDist As Double = 9999999999
        Dim myUtils As New MyUtils
        Dim closestIdx As Integer
        Dim ip As New IntPoint
        Dim idx As Integer
        Dim kDist As Double
        Dim whichEnd As String = "S"
        For i = 0 To strList.Count - 1
            idx = Val(strList(i))
            patVert(idx).getStartPoint(ip)
            kDist = myUtils.distance(ep, ip)
            ' Strict < keeps the first candidate on ties, so a start beats an equally near end of
            ' the same section.
            If kDist < minDist Then
                minDist = kDist
                closestIdx = idx
                whichEnd = "S"
            End If
            patVert(idx).getEndPoint(ip)
            kDist = myUtils.distance(ep, ip)
            If kDist < minDist Then
                minDist = kDist
                closestIdx = idx
                whichEnd = "E"
            End If

        Next
        pathScript.Add("MOVETO " & closestIdx.ToString & " " & whichEnd & " X")


    End Sub
    ''' <summary>
    ''' Both searches start at the mask node of the current section's other end. The reverse search
    ''' returns the shorter of the two results; on failure, NO-ONPATH is written with the same
    ''' section and end so findClosest then jumps. The chosen move's edges are counted as the line
    ''' is added.
    ''' </summary>
    Private Sub findClosestOnPath()
        mContext = "TraverseManager/findClosestOnPath"
        Dim rf, ff As String
        Dim pStart As Integer
        pStart = patVert(mPatIdx).getTheOtherEnd(mWhichPatEnd)
        ff = searchForward(pStart)
        rf = searchReverse(ff, pStart)
        Select Case rf
            Case "NOTFOUND"
                pathScript.Add("NO-ONPATH " & mPatIdx.ToString & " " & mWhichPatEnd & " X")
            Case Else
                updateTraverses(rf)
                pathScript.Add(rf)
        End Select
    End Sub

    ''' <summary>
    ''' Hops from intersection to intersection via nextIntersect, adding each hop's length and
    ''' nodes, until evaluateVertex reports FOUND or the walk returns to startIdx. A lone remaining
    ''' dangle is held as a fallback, and since kResult is overwritten, the last such hop before the
    ''' lap closes is returned.
    ''' </summary>
    Private Function searchForward(ByVal startIdx As Integer) As String
        mContext = "TraverseManager/searchForward"
        ' With no attached sections, setAdjacancyInfo never filled the hop data, so the walk is
        ' skipped.
        If attachedCount = 0 Then Return "NOTFOUND"
        Dim idx, psIdx As Integer
        Dim kResult As String
        Dim dist As Double = 0
        Dim pathToBuffer As String
        Dim dangleResult As String = ""
        Dim within As New System.Text.StringBuilder
        within.Clear()
        ' The node list starts with the node the walk leaves, as getBorderPath writes it, so the
        ' overlap counts include the first edge.
        within.Append(startIdx.ToString)
        idx = startIdx
        pathToBuffer = ""
        kResult = ""
        psIdx = -1
        dangleResult = ""


        Do While True
            dist += maskVert(idx).nextIntersectDist
            If within.Length > 0 Then
                within.Append(",")
            End If
            within.Append(maskVert(idx).getNextIntersectPath)
            idx = maskVert(idx).nextIntersect
            psIdx = maskVert(idx).sectionIdx
            ' whichEnd on patVert maps the reached node back to "S" or "E" for the next SECTION
            ' line; the fifth field carries the distance to searchReverse.
            pathToBuffer = "PATHTO " & psIdx.ToString & " " & patVert(psIdx).whichEnd(idx) & " " & within.ToString & " " & dist.ToString
            dangleResult = evaluateVertex(startIdx, idx, psIdx)
            Select Case dangleResult
                Case "FOUND"
                    Return pathToBuffer
                Case "DANGLE"
                    kResult = pathToBuffer
                Case "CONTINUE"
                    '----just keep going
            End Select
            If idx = startIdx Then Exit Do
        Loop
        If kResult.Length = 0 Then Return "NOTFOUND"
        Return kResult
    End Function
    ''' <summary>
    ''' Walks prior intersections and gives up once the reverse distance exceeds the forward one,
    ''' returning the forward line without its distance field. Example: with a forward distance of
    ''' 120 and reverse hops of 50 and 80, the forward line wins at the second hop, since 130 &gt;
    ''' 120. An exact 120 would still let a reverse hit win.
    ''' </summary>
    Private Function searchReverse(ByVal fResult As String, ByVal startIdx As Integer) As String
        mContext = "TraverseManager/searchReverse"
        ' A failed forward search skips the reverse one entirely.
        If fResult = "NOTFOUND" Then Return "NOTFOUND"
        Dim strList() As String = fResult.Split(" ")

        Dim idx, psIdx, fPsIdx As Integer
        Dim ppList, pCntrl, kResult, fWhichEnd As String
        Dim fDist As Double
        Dim dist As Double
        Dim pathToBuffer As String
        Dim dangleResult As String
        Dim within As New System.Text.StringBuilder
        within.Clear()
        within.Append(startIdx.ToString)
        fPsIdx = Val(strList(1))
        fWhichEnd = strList(2)
        ppList = strList(3)
        fDist = Val(strList(4))
        pCntrl = "PATHTO " & fPsIdx & " " & fWhichEnd & " " & ppList
        dist = 0.0#
        idx = startIdx
        pathToBuffer = ""
        kResult = ""
        psIdx = -1
        dangleResult = ""


        Do While True
            dist += maskVert(idx).priorIntersectDist
            If dist > fDist Then
                Return pCntrl
            End If
            If within.Length > 0 Then
                within.Append(",")
            End If
            within.Append(maskVert(idx).getPriorIntersectPath)
            idx = maskVert(idx).priorIntersect
            psIdx = maskVert(idx).sectionIdx
            pathToBuffer = "PATHTOREVERSE " & psIdx.ToString & " " & patVert(psIdx).whichEnd(idx) & " " & within.ToString
            dangleResult = evaluateVertex(startIdx, idx, psIdx)
            Select Case dangleResult
                Case "FOUND"
                    Return pathToBuffer
                Case "DANGLE"
                    kResult = pathToBuffer
                Case "CONTINUE"
                    '----just keep going
            End Select
            If idx = startIdx Then Exit Do
        Loop
        If kResult.Length = 0 Then Return "NOTFOUND"
        Return kResult
    End Function
    ''' <summary>
    ''' A node counts only while unused, that is while its section is unplaced. With one section
    ''' left, the node is accepted at once. An attached section must differ from the one at
    ''' startidx. A dangle is accepted only while other dangles remain; otherwise it is reported as
    ''' DANGLE so the caller holds it back.
    ''' </summary>
    Private Function evaluateVertex(ByVal startidx As Integer, ByVal idx As Integer, ByVal patidx As Integer)
        mContext = "TraverseManager/evaluateVertex"
        If maskVert(idx).used = False Then              'have found an unused price
            If attachedCount = 1 Then
                Return "FOUND"          'start section is also the only section
            End If
            If patVert(patidx).getSectionType = "ATTACHED" Then
                If maskVert(startidx).sectionIdx <> maskVert(idx).sectionIdx Then     'only consider attached different from start
                    Return "FOUND"
                End If
            End If
            If patVert(patidx).getSectionType = "DANGLE" Then
                If dangleCount > 1 Then
                    Return "FOUND"
                Else
                    Return "DANGLE"
                End If
            End If
        End If
        Return "CONTINUE"
    End Function
    ''' <summary>
    ''' Follows every move line: places the section named on it, keeping the same end, and then
    ''' consumes it.
    ''' </summary>
    Private Sub addSection()
        mContext = "TraverseManager/addSection"
        pathScript.Add("SECTION " & mPatIdx.ToString & " " & mWhichPatEnd & " X")
        Call consumePatSection(mPatIdx)
    End Sub

    ''' <summary>
    ''' Marks the section and its mask nodes used so later searches pass them, removes it from
    ''' patIdxList and lowers the counts; a dangle lowers both attachedCount and dangleCount.
    ''' </summary>
    Private Sub consumePatSection(ByVal patIdx As Integer)
        mContext = "TraverseManager/consumePatSection"

        patVert(patIdx).used = True

        Dim idx As Integer = patVert(patIdx).startMaskIdx
        If idx <> -1 Then
            maskVert(idx).used = True
        End If

        idx = patVert(patIdx).endMaskIdx
        If idx <> -1 Then
            maskVert(idx).used = True
        End If

        patIdxList = removePatIdx(patIdxList, patIdx)

        Dim k As String = patVert(patIdx).getSectionType()
        Select Case k
            Case "ATTACHED"
                attachedCount -= 1
            Case "DANGLE"
                attachedCount -= 1
                dangleCount -= 1
        End Select
    End Sub

    ''' <summary>
    ''' Wraps at mTsize; with mTsize 5, an input of 4 gives 0.
    ''' </summary>
    Private Function incrIdx(ByVal idx As Integer) As Integer
        idx += 1
        If idx < mTsize Then Return idx

        idx = 0
        Return idx
    End Function


    ''' <summary>
    ''' Prefixes ":" so the result can be appended to a point string, reversing the points first
    ''' when asked; empty input adds nothing.
    ''' </summary>
    Private Function addNextPath(ByVal nextPath As String, Optional ByVal reverseFlag As Boolean = False) As String
        mContext = "TraverseManager/addNextPath"
        If nextPath.Length = 0 Then Return ""
        If reverseFlag Then
            Dim myUtils As New MyUtils
            Return ":" & myUtils.reversePointList(nextPath)
        End If

        Return ":" & nextPath
    End Function


    ''' <summary>
    ''' Wraps below zero; with mTsize 5, an input of 0 gives 4.
    ''' </summary>
    Private Function decrIdx(ByVal idx As Integer) As Integer
        idx -= 1
        If idx >= 0 Then Return idx

        idx = mTsize - 1
        Return idx
    End Function


    ''' <summary>
    ''' The For Each exits at once, so only the first clipPath path is used. Capacity is the
    ''' original vertices plus two slots per section, one for each end, plus spare slots.
    ''' </summary>
    Private Sub initMaskVert(ByVal clipPath As List(Of List(Of IntPoint)), ByVal solutionSize As Integer)
        mContext = "TraverseManager/initMaskVert"
        Dim kPath As New List(Of IntPoint)
        For Each kPath In clipPath
            Exit For
        Next
        ReDim maskVert(kPath.Count + solutionSize * 2 + 10)
        Dim p As New IntPoint
        Dim idx As Integer = 0

        maskVertMax = kPath.Count - 1
        For Each p In kPath
            addVertex(maskVert, p, idx, maskVertMax)
            idx += 1
        Next

        ' Intersection nodes are appended from here, after the original vertices.
        intersectIdx = idx

    End Sub
    Private Sub addVertex(ByVal maskVert() As TraversePoint, ByVal cp As IntPoint, ByVal idx As Integer, ByVal maxIdx As Integer)
        maskVert(idx) = New TraversePoint
        maskVert(idx).makeVertex(cp, idx, maxIdx)
    End Sub


    ''' <summary>
    ''' Builds one PatEndPoints per solution path and returns the available list, such as "0,1,2"
    ''' for three sections; it also sets mNumSections.
    ''' </summary>
    Private Function initPatVert(ByVal solution As List(Of List(Of IntPoint))) As String
        mContext = "TraverseManager/initPatVert"
        Dim points As New List(Of IntPoint)
        ReDim patVert(solution.Count - 1)
        Dim answer As New System.Text.StringBuilder
        Dim i As Integer
        i = 0
        For Each points In solution
            patVert(i) = New PatEndPoints
            patVert(i).make(points, undoMSCALE)
            answer.Append(i.ToString)
            answer.Append(",")
            i += 1
        Next
        mNumSections = i
        Return answer.ToString.Substring(0, answer.Length - 1)
    End Function


    ''' <summary>
    ''' Padding with commas makes every entry match ",n,", so removing 1 cannot hit 11: "0,1,11"
    ''' becomes ",0,1,11,", then ",0,11,", then "0,11".
    ''' </summary>
    Private Function removePatIdx(ByVal iList As String, ByVal idx As Integer) As String
        mContext = "TraverseManager/removePatIdx"
        Dim result As String
        result = "," & iList & ","                  '--pad list to make sure it has both start and end delimiters
        result = result.Replace("," & idx.ToString & ",", ",")        '--go find the option
        Return result.Trim(",", " ")            '--trim out left over commas and spaces
    End Function

    ''' <summary>
    ''' Checks every unlinked section end against every original edge, the last edge wrapping to
    ''' vertex 0; getAlpha returning -1.0 means no hit. Once an end is linked, its mask index is
    ''' set, so an end lying on two edges is spliced in only once, on the first edge met.
    ''' </summary>
    Private Sub insertIntersections()
        mContext = "TraverseManager/insertIntersections"
        Dim alpha As Single
        Dim mIdx, pIdx, nIdx As Integer
        Dim p, q, ip As New IntPoint
        Dim myUtils As New MyUtils
        For mIdx = 0 To maskVertMax
            If mIdx < maskVertMax Then
                nIdx = mIdx + 1
            Else
                nIdx = 0
            End If
            maskVert(mIdx).getXY(p)
            maskVert(nIdx).getXY(q)
            For pIdx = 0 To patVert.Count - 1
                If patVert(pIdx).startMaskIdx = -1 Then
                    patVert(pIdx).getStartPoint(ip)
                    alpha = myUtils.getAlpha(p, q, ip)
                    If alpha <> -1.0 Then
                        insertIntersection(mIdx, pIdx, "S", ip, alpha)
                    End If
                End If
                If patVert(pIdx).endMaskIdx = -1 Then
                    patVert(pIdx).getEndPoint(ip)
                    alpha = myUtils.getAlpha(p, q, ip)
                    If alpha <> -1.0 Then
                        insertIntersection(mIdx, pIdx, "E", ip, alpha)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds the node in the next free slot with its alpha, section and end. It then walks from
    ''' the edge's first vertex along nextIdx, offering each link to insertMe until it accepts, so
    ''' nodes already spliced into that edge can be stepped past. Finally it records the slot on the
    ''' section's matching end.
    ''' </summary>
    Private Sub insertIntersection(ByVal mIdx As Integer, ByVal pIdx As Integer, ByVal whichEnd As String, ByVal p As IntPoint, ByVal alpha As Double)
        mContext = "TraverseManager/insertIntersection"
        Dim following As Integer
        Dim cur As Integer = mIdx
        Dim inserted As Boolean = False
        following = 0
        maskVert(intersectIdx) = New TraversePoint
        maskVert(intersectIdx).makeIntersect(p, intersectIdx, alpha, "I", pIdx, whichEnd)
        Do Until inserted
            following = maskVert(cur).nextIdx
            inserted = maskVert(intersectIdx).insertMe(maskVert(cur), maskVert(following))
            cur = following
        Loop
        Select Case whichEnd
            Case "S"
                patVert(pIdx).startMaskIdx = intersectIdx
            Case "E"
                patVert(pIdx).endMaskIdx = intersectIdx
        End Select
        intersectIdx += 1
    End Sub

    ''' <summary>
    ''' Walks the ring once from slot 0, storing each node's distance to its next and prior
    ''' neighbours; it must follow all insertions, since splicing changes those neighbours.
    ''' </summary>
    Public Sub calculateDistances()
        mContext = "TraverseManager/calculateDistances"
        Dim idx As Integer = 0
        Dim utils As New MyUtils
        Do While True
            maskVert(idx).setNextD(maskVert(maskVert(idx).nextIdx))
            maskVert(idx).setpriorD(maskVert(maskVert(idx).priorIdx))
            idx = maskVert(idx).nextIdx
            If idx = 0 Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Counts attached and dangle sections and lists the dangle indices; sections of any other type
    ''' are counted in neither.
    ''' </summary>
    Public Sub getdangles()
        mContext = "TraverseManager/getDangles"
        Dim dSb As New System.Text.StringBuilder : dSb.Clear()
        Dim sectionType As String
        attachedCount = 0
        For idx As Integer = 0 To patVert.Count - 1
            sectionType = patVert(idx).getSectionType
            Select Case sectionType
                Case "ATTACHED"
                    attachedCount += 1
                Case "DANGLE"
                    dSb.Append(idx.ToString & ",")
                    attachedCount += 1
            End Select
        Next
        If dSb.Length > 0 Then
            dangles = dSb.ToString.Substring(0, dSb.Length - 1).Split(",")
            dangleCount = dangles.Count
        Else
            dangles = "".Split(",")
            dangleCount = 0
        End If
    End Sub
    ''' <summary>
    ''' Begins with the first listed dangle if there is one. The end letter follows whether its
    ''' start is linked to the mask, and findClosest later takes the opposite end's mask node via
    ''' getTheOtherEnd.
    ''' </summary>
    Private Sub getFirstdanglePath()
        mContext = "TraverseManager/getFirstdanglePath"
        If dangleCount = 0 Then
            pathScript.Add("NO-DANGLES -1 -1 X")
            Exit Sub
        End If

        Dim dangle As Integer
        dangle = Val(dangles(0))      'dangles are stored seperatedby commas

        If patVert(dangle).startMaskIdx >= 0 Then
            pathScript.Add("SECTION " & dangle.ToString & " E X")
        Else
            pathScript.Add("SECTION " & dangle.ToString & " S X")
        End If

        Call consumePatSection(dangle)

    End Sub
    ''' <summary>
    ''' With no dangles, starts at the lowest-index attached section entered at "S". If there is
    ''' none, NO-ONPATH with section -1 sends findClosest to findNextClosest, which picks the first
    ''' listed section.
    ''' </summary>
    Private Sub getFirstOnPath()
        mContext = "TraverseManager/getFirstOnPath"
        For idx As Integer = 0 To patVert.Count - 1
            If patVert(idx).getSectionType = "ATTACHED" Then
                pathScript.Add("SECTION " & idx.ToString & " S ONPATH")
                Call consumePatSection(idx)
                Exit Sub
            End If
        Next
        pathScript.Add("NO-ONPATH -1 -1 DANGLE")
    End Sub


    ''' <summary>
    ''' Diagnostic dump: the ring in link order with alpha, section and type, then every filled slot
    ''' and every section, sent to toNotepad.
    ''' </summary>
    Private Sub displayStructures()
        mContext = "TraverseManager/displayStructures"
        Dim idx As Integer
        Dim myUtils As New MyUtils
        Dim xmlUtils As New XmlUtils
        Dim answer As New System.Text.StringBuilder : answer.Clear()

        idx = 0
        Dim v As Integer

        'build maskvert string
        answer.Append(myUtils.fitString("MASKVERT", 35, "CENTER") & vbNewLine)
        answer.Append("===================================" & vbNewLine)
        answer.Append("Link Order: " & vbNewLine)
        answer.Append(myUtils.fitString("Idx", 4, "LEFT") & "  ")
        answer.Append(myUtils.fitString("Alpha", 11, "LEFT"))
        answer.Append(myUtils.fitString("Sec#", 4, "LEFT") & "  ")
        answer.Append(myUtils.fitString("Sec Type", 10, "LEFT") & vbNewLine)
        answer.Append("----  -------    ----  ----------" & vbNewLine)
        idx = 0
        Do While True
            answer.Append(myUtils.fitString(idx.ToString, 4, "RIGHT") & "  ")
            answer.Append(myUtils.fitString(CStr(maskVert(idx).alpha), 7, "LEFT") & "    ")
            v = maskVert(idx).sectionIdx
            answer.Append(myUtils.fitString(CStr(v), 4, "RIGHT") & "  ")
            If v >= 0 Then
                answer.Append(myUtils.fitString(patVert(v).getSectionType, 10, "LEFT"))
            End If
            answer.Append(vbNewLine)
            idx = maskVert(idx).nextIdx
            If idx = 0 Then Exit Do
        Loop

        answer.Append(vbNewLine)
        For i = 0 To intersectIdx - 1
            answer.Append(i.ToString & " maskVert" & vbNewLine)
            answer.Append(maskVert(i).getString(True))
            answer.Append(vbNewLine)
        Next
        answer.Append(vbNewLine)

        'build patVert string
        answer.Append("PATVERT" & vbNewLine)
        answer.Append("===================================" & vbNewLine)
        For i = 0 To patVert.Count - 1
            answer.Append(i.ToString & " patVert" & vbNewLine)
            answer.Append(patVert(i).getString(True))
            answer.Append(vbNewLine)
        Next
        myUtils.toNotepad(answer.ToString)
    End Sub
    ''' <summary>
    ''' Prints each script line in fixed columns; each line must have at least four fields.
    ''' </summary>
    Private Sub displayList(ByVal lst As List(Of String))
        mContext = "TraverseManager/displayList"
        Dim s As String
        Dim answer As New System.Text.StringBuilder : answer.Clear()
        Dim items() As String
        Dim myUtils As New MyUtils
        answer.Append("PATHSCRIPT" & vbNewLine)
        answer.Append("===================================" & vbNewLine)
        For Each s In lst
            items = s.Split(" ")
            answer.Append(myUtils.fitString(items(0), 20, "LEFT"))
            answer.Append(myUtils.fitString(items(1), 5, "RIGHT"))
            answer.Append(myUtils.fitString(items(2), 5, "RIGHT") & "   ")
            answer.Append(myUtils.fitString(items(3), 12, "LEFT"))
            answer.Append(vbNewLine)
        Next
        Debug.Print(answer.ToString)
        myUtils.toNotepad(answer.ToString)
    End Sub
    'updates the traverved propery of the traversepoints
    Public Sub updateTraverses(ByVal scriptLine)
        mContext = "TraverseManager/updateTraverses"
        ' Dispatches on the move type and reads the node list from the fourth field; MOVETO and
        ' other lines change no counts.
        Dim k() As String = scriptLine.split(" ")
        Select Case k(0)
            Case "PATHTO"
                updateTraversesForward(k(3))
            Case "PATHTOREVERSE"
                updateTraversesReverse(k(3))
        End Select
    End Sub
    ''' <summary>
    ''' A reverse list runs backwards, so each edge is credited to its forward start, the prior of
    ''' the node: "5,4,3" raises slots 4 and 3, the same as forward "3,4,5". The last entry adds
    ''' nothing, having no edge after it.
    ''' </summary>
    Private Sub updateTraversesReverse(ByVal pointList As String)
        mContext = "TraverseManager/updateTraversesReverse"
        If pointList.Length = 0 Then Exit Sub
        Dim idx As Integer
        Dim k() As String = pointList.Split(",")
        idx = 0
        For i = 0 To k.Count - 2
            idx = maskVert(Val(k(i))).priorIdx
            maskVert(idx).traversed += 1
        Next
    End Sub
    ''' <summary>
    ''' Raises each node except the last, crediting the edge that leaves it forward; "3,4,5" raises
    ''' 3 and 4.
    ''' </summary>
    Private Sub updateTraversesForward(ByVal pointList As String)
        mContext = "TraverseManager/updateTraversesForward"
        If pointList.Length = 0 Then Exit Sub
        Dim k() As String = pointList.Split(",")
        Dim idx As Integer
        For i = 0 To k.Count - 2
            idx = Val(k(i))
            maskVert(idx).traversed += 1
        Next
    End Sub
    ''' <summary>
    ''' For every intersection node, precomputes the next and prior intersection of a different
    ''' section, with the distance and nodes between; it is skipped with no attached sections, since
    ''' searchForward then never reads them.
    ''' </summary>
    Private Sub setAdjacancyInfo()
        mContext = "TraverseManager/setAdjacancyInfo"
        If attachedCount = 0 Then Exit Sub
        Dim i As Integer = 0
        Do While True
            If maskVert(i).vType = "I" Then
                getNextIntersect(i)
                getPriorIntersect(i)
            End If
            i = maskVert(i).nextIdx
            If i = 0 Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Steps forward, adding each edge length (the arriving node's priorD) and node index, and
    ''' stops at an intersection of another section; ordinary vertices and the section's own other
    ''' end are passed over. If none exists, the walk returns to baseIdx, which becomes its own
    ''' nextIntersect.
    ''' </summary>
    Private Sub getNextIntersect(ByVal baseIdx As Integer)
        mContext = "TraverseManager/getNextIntersect"
        Dim idx As Integer
        maskVert(baseIdx).nextIntersectDist = 0
        maskVert(baseIdx).setNextIntersectPath("CLEAR")
        idx = baseIdx
        Do While True
            idx = maskVert(idx).nextIdx
            maskVert(baseIdx).nextIntersectDist += maskVert(idx).priorD

            '------------accumulate the points between
            maskVert(baseIdx).setNextIntersectPath(idx.ToString)
            maskVert(baseIdx).nextIntersect = idx
            If maskVert(baseIdx).sectionIdx <> maskVert(idx).sectionIdx Then
                If maskVert(idx).vType = "I" Then
                    Exit Do
                End If
            End If
            If idx = baseIdx Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Mirror of getNextIntersect walking priorIdx, taking the arriving node's nextD as the edge
    ''' length.
    ''' </summary>
    Private Sub getPriorIntersect(ByVal baseIdx As Integer)
        mContext = "TraverseManager/getPriorIntersect"
        Dim idx As Integer
        maskVert(baseIdx).priorIntersectDist = 0
        maskVert(baseIdx).setPriorIntersectPath("CLEAR", False)
        idx = baseIdx
        Do While True
            idx = maskVert(idx).priorIdx
            maskVert(baseIdx).priorIntersectDist += maskVert(idx).nextD

            '------------accumulate the points between
            maskVert(baseIdx).setPriorIntersectPath(idx.ToString, False)
            maskVert(baseIdx).priorIntersect = idx
            If maskVert(baseIdx).sectionIdx <> maskVert(idx).sectionIdx Then
                If maskVert(idx).vType = "I" Then
                    Exit Do
                End If
            End If
            If idx = baseIdx Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Returns the nearest intersection node in the given direction regardless of section, or -1
    ''' after a full lap finds none; startIdx itself comes back when it is the only intersection.
    ''' </summary>
    Private Function getAdjacentIntersect(ByVal startIdx As Integer, ByVal whichWay As String) As Integer
        mContext = "TraverseManager/getAdjacentIntersect"
        Dim i As Integer
        i = startIdx
        Select Case whichWay
            Case "REVERSED"
                Do While True
                    i = maskVert(i).priorIdx
                    If maskVert(i).vType = "I" Then Return i
                    If i = startIdx Then Exit Do
                Loop
            Case "FORWARD"
                Do While True
                    i = maskVert(i).nextIdx
                    If maskVert(i).vType = "I" Then Return i
                    If i = startIdx Then Exit Do
                Loop
        End Select
        Return -1
    End Function
End Class
