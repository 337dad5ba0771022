' Geometry and string helpers for ClipperLib integer points and colon-separated point lists.
' distancePointToLine feeds getAlpha, which tests whether a point lies on a segment and where
' along it. The remaining routines parse, reverse, pad and split delimited text.
Imports ClipperLib

Public Class MyUtils

    Public Function distance(ByVal p1 As IntPoint, ByVal p2 As IntPoint) As Double
        mContext = "MuUtils/distance"
        Dim x As Long = p2.X - p1.X
        Dim y As Long = p2.Y - p1.Y
        Return Math.Sqrt(x * x + y * y)
    End Function

    Public Function getAlpha(ByVal p1 As IntPoint, ByVal p2 As IntPoint, ByVal p As IntPoint) As Double
        mContext = "MuUtils/getAlpha"
        Dim alpha As Double = -1 '/* the alpha value is between 0 and 1 where 1 is just shy of p2 between p1 (0) and p2*/
        ' The distance is scaled by undoMSCALE, so the 0.005 limit allows 5 units off the line; the -1
        ' for equal end points also fails this test.
        Dim dist As Double = distancePointToLine(p1, p2, p) * undoMSCALE
        If (dist < 0 Or dist > 0.005) Then '/* 5 units error allowed */
            Return alpha
        End If
        Dim dx As Long = p.X - p1.X
        Dim dy As Long = p.Y - p1.Y
        Dim ddx As Long = p2.X - p1.X
        Dim ddy As Long = p2.Y - p1.Y
        ' Uses the axis along which p is further from p1, where the ratio to the segment's own
        ' extent is better conditioned; for p1=(0,0), p2=(10,2), p=(5,1) it takes dx/ddx = 5/10 =
        ' 0.5.
        If Math.Abs(dx) > Math.Abs(dy) Then
            alpha = dx / ddx
        Else
            alpha = dy / ddy
        End If
        ' Only positions from p1 up to but excluding p2 are accepted; anything else is reported as
        ' -1, like an off-line point.
        If alpha < 0 Or alpha >= 1 Then
            Return -1
        End If
        Return alpha
    End Function

    Public Function distancePointToLine(ByVal p1 As IntPoint, ByVal p2 As IntPoint, ByVal p As IntPoint) As Double
        mContext = "MuUtils/distancePointToLine"
        ' Coincident end points define no line, so -1 is returned as a sentinel that getAlpha
        ' treats as failure.
        If pointsEqual(p1, p2) Then
            Return -1
        End If
        Dim distance As Double
        Dim x As Long = p2.X - p1.X
        Dim y As Long = p2.Y - p1.Y
        ' The numerator is the absolute cross-product form for the line through p1 and p2, divided
        ' by the segment length; for p1=(0,0), p2=(10,0), p=(3,4) it gives 40/10 = 4.
        Dim num As Double = Math.Abs(y * p.X - x * p.Y + p2.X * p1.Y - p2.Y * p1.X)
        Dim den As Double = Math.Sqrt(y * y + x * x)
        distance = num / den
        Return distance
    End Function

    Public Function pointsEqual(ByVal p1 As IntPoint, ByVal p2 As IntPoint) 'bool
        Return (p1.X = p2.X And p1.Y = p2.Y)
    End Function

    ''' <summary>
    ''' Expects "X:Y"; Val reads the leading number of each part, so non-numeric text becomes 0, and
    ''' a string without ':' has no pp(1) and throws.
    ''' </summary>
    Public Sub stringToPoint(ByRef p As IntPoint, ByVal s As String)
        Dim pp() As String = s.Split(CChar(":"))
        p.X = CLng(Val(pp(0)))
        p.Y = CLng(Val(pp(1)))
    End Sub

    Public Function pointToString(ByVal p As IntPoint) As String
        Return p.X.ToString + "," + p.Y.ToString
    End Function

    ''' <summary>
    ''' Reverses the order of the ':'-separated items without touching each item, so "1,2:3,4:5,6"
    ''' becomes "5,6:3,4:1,2".
    ''' </summary>
    Public Function reversePointList(ByVal pList As String) As String
        mContext = "MuUtils/reversePointList"
        Dim q() As String = pList.Split(CChar(":"))
        Dim q2(q.Count - 1) As Object
        Dim i As Integer
        Dim k As Integer = q.Count - 1
        For i = 0 To q.Count - 1
            q2(k) = q(i)
            k -= 1
        Next
        Return String.Join(":", q2)
    End Function

    Public Sub toNotepad(ByVal s As String)
        Dim fm As fileManager = New fileManager
        fm.fileWrite(ClipperRALDALINMain.appPath() + "showQuick.txt", s)
        Process.Start("notepad.exe", ClipperRALDALINMain.appPath() + "showQuick.txt")
    End Sub

    Public Function fitString(ByVal s As String, ByVal fieldLength As Integer, Optional ByVal justify As String = "LEFT") As String
        Dim filler As String = "                                                                                       "
        If s.Length > fieldLength Then
            Return s.Substring(0, fieldLength)
        End If
        filler = filler.Substring(0, fieldLength - s.Length)
        Select Case justify
            Case "LEFT"
                Return s + filler
            Case "CENTER"
                ' Centering prepends half the padding, rounded by CInt to even, and the recursive
                ' LEFT call pads the rest; "ab" in a field of 7 gets 2 spaces before and 3 after.
                Return fitString(filler.Substring(0, CInt(0.5 * filler.Length)) + s, fieldLength)
            Case "RIGHT"
                Return filler + s
            Case Else
                Return s + filler
        End Select
    End Function

    Public Function getStartItem(ByRef s As String, _
                                             ByVal delim As String) As String
        ' Returns the text before the first delimiter, or all of s when there is none. Paired with
        ' removeStartItem it walks a list: "a,b,c" yields "a" and leaves "b,c".
        Dim i As Integer = s.IndexOf(delim)
        If i = -1 Then
            Return s
        End If
        Return s.Substring(0, i)
    End Function

    Public Function getEndItem(ByRef s As String, ByVal delim As String) As String
        'if we find the last delimiter, return the substring after it - 
        ' otherwise return what we got.
        Dim i As Integer = s.LastIndexOf(delim)
        If i = -1 Then
            Return s
        End If
        ' Only one character past the match is skipped, so the delimiter is treated as a single
        ' character.
        Return s.Substring(i + 1)
    End Function

    Public Function removeStartItem(ByRef s As String, _
                           ByVal delim As String) As String
        Dim i As Integer = s.IndexOf(delim)
        If i = -1 Then
            Return ""
        End If
        Return s.Substring(i + 1)
    End Function

    Public Sub forceError()
        mContext = "MyUtils/forceError"
        Dim i As Integer = 5
        ' Integer / 0 is floating division giving infinity, and CInt of that raises an
        ' OverflowException, which is how this sub forces an error.
        i = CInt(i / 0)
    End Sub
End Class
