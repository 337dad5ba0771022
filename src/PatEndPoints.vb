' Records one path from a list of ClipperLib points: its unscaled first and last points, a mask
' index per end (-1 until a caller assigns one), a used flag, and the points scaled by sca as an
' "x,y:x,y" string. make fills all of these, then callers set the mask indices, and getSectionType
' classifies the path from them. getString dumps every field through XmlUtils.add. getTheOtherEnd,
' whichEnd and getPointIdx map between the end letters "S" and "E" and the mask indices.
Imports ClipperLib
Imports System.Text
Imports WindowsApplication1.XmlUtils

Public Class PatEndPoints
    Private mStartPoint As IntPoint = New IntPoint
    Private mEndPoint As IntPoint = New IntPoint

    Private mStartMaskIdx As Integer
    Private mEndMaskIdx As Integer
    Private mUsed As Boolean
    Private mPathList As String
    Private mSectionType As String
    

    ''' <summary>
    ''' pg must be non-empty, since First and Last throw otherwise. Invariant culture keeps the
    ''' decimal point as '.', so it cannot clash with the ',' and ':' separators.
    ''' </summary>
    Public Sub make(ByVal pg As List(Of ClipperLib.IntPoint), ByVal sca As Single)
        mContext = "PatEndPoints/make"
        mStartPoint.X = pg.First.X
        mStartPoint.Y = pg.First.Y
        mEndPoint.X = pg.Last.X
        mEndPoint.Y = pg.Last.Y
        mUsed = False
        mStartMaskIdx = -1
        mEndMaskIdx = -1
        Dim p As IntPoint = New IntPoint
        Dim sb As StringBuilder = New StringBuilder
        sb.Clear()
        For Each p In pg
            If sb.Length = 0 Then
                sb.Append((p.X * sca).ToString(CultureInfo.InvariantCulture) + "," & (p.Y * sca).ToString(CultureInfo.InvariantCulture))
            Else
                sb.Append(":" & (p.X * sca).ToString(CultureInfo.InvariantCulture) + "," & (p.Y * sca).ToString(CultureInfo.InvariantCulture))
            End If
        Next
        mPathList = sb.ToString
    End Sub


    Public Sub getStartPoint(ByRef p As IntPoint)
        p.X = mStartPoint.X
        p.Y = mStartPoint.Y
    End Sub

    Public Sub getEndPoint(ByRef p As IntPoint)
        p.X = mEndPoint.X
        p.Y = mEndPoint.Y
    End Sub

    Public Property used() As Boolean
        Get
            Return mUsed
        End Get
        Set(ByVal value As Boolean)
            mUsed = value
        End Set
    End Property

    Public Property startMaskIdx() As Integer
        Get
            Return mStartMaskIdx
        End Get
        Set(ByVal value As Integer)
            mStartMaskIdx = value
        End Set
    End Property

    Public Property endMaskIdx() As Integer
        Get
            Return mEndMaskIdx
        End Get
        Set(ByVal value As Integer)
            mEndMaskIdx = value
        End Set
    End Property

    Public Function getSectionType() As String
        ' The Math.Sign of each index is concatenated. Both -1 gives "-1-1" (ISLAND), and any mix
        ' of 0 and 1 is ATTACHED. One -1 with one attached end falls to DANGLE: start 3 and end -1
        ' give "1-1", for example. The result is also stored in mSectionType.
        Select Case Math.Sign(mStartMaskIdx).ToString + Math.Sign(endMaskIdx).ToString
            Case "-1-1"
                mSectionType = "ISLAND"
            Case "10", "01", "00"
                mSectionType = "ATTACHED"
            Case "11"
                mSectionType = "ATTACHED"
            Case Else
                mSectionType = "DANGLE"
        End Select
        Return mSectionType
    End Function

    ''' <summary>
    ''' Same format as make but using the current culture, with a trailing ':' trimmed afterwards;
    ''' an empty pg leaves nothing to trim and Substring throws.
    ''' </summary>
    Public Sub makePathList(ByVal pg As List(Of ClipperLib.IntPoint), ByVal sca As Single)
        Dim p As IntPoint = New IntPoint
        Dim sb As StringBuilder = New StringBuilder
        sb.Clear()
        For Each p In pg
            sb.Append((p.X * sca).ToString + "," & p.Y * sca & ":")
        Next
        mPathList = sb.ToString.Substring(0, sb.Length - 1)
    End Sub

    Public Function getPathList(Optional ByVal reversed As Boolean = False)
        Dim uu As MyUtils = New MyUtils
        If reversed Then
            ' Reversal flips the order of the points, not the coordinates within each point.
            Return uu.reversePointList(mPathList)
        Else
            Return mPathList
        End If
    End Function

    Public Function getString( _
        Optional ByVal nameValuePairs As Boolean = False) As String

        mContext = "PatEndPoints/getString"
        Dim sb As StringBuilder = New StringBuilder
        sb.Clear()
        Dim x As XmlUtils = New XmlUtils
        Dim uu As MyUtils = New MyUtils

        sb.Append(x.add(uu.pointToString(mStartPoint), "STARTPOINT", nameValuePairs) + vbCrLf)
        sb.Append(x.add(uu.pointToString(mEndPoint), "ENDPOINT", nameValuePairs) + vbCrLf)
        sb.Append(x.add(mStartMaskIdx.ToString, "STARTMASKIDX", nameValuePairs) + vbCrLf)
        sb.Append(x.add(mEndMaskIdx.ToString, "ENDMASKIDX", nameValuePairs) + vbCrLf)
        sb.Append(x.add(mUsed.ToString, "USED", nameValuePairs) + vbCrLf)
        sb.Append(x.add(mPathList, "PATHLIST", nameValuePairs) + vbCrLf)
        sb.Append(x.add(getSectionType(), "SECTIONTYPE", nameValuePairs) + vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' "S" returns the end index, and any other letter returns the start index.
    ''' </summary>
    Public Function getTheOtherEnd(ByVal whichend As String) As Integer
        If whichend = "S" Then
            Return mEndMaskIdx
        Else
            Return mStartMaskIdx
        End If
    End Function

    Public Function whichEnd(ByVal idx As Integer) As String
        ' An idx matching neither end still yields "E", and when both ends share idx the start
        ' wins.
        If idx = mStartMaskIdx Then
            Return "S"
        Else
            Return "E"
        End If
    End Function

    Public Function getPointIdx(ByVal whichEnd As String) As Integer
        Select Case whichEnd
            Case "S"
                Return mStartMaskIdx
            Case "E"
                Return mEndMaskIdx
            ' Unknown letters fall back to the start index.
            Case Else
                Return mStartMaskIdx
        End Select
    End Function
End Class
