' Represents one node of a polygon walk: either an original vertex or an inserted intersection
' point, each holding an integer point. Nodes link to each other by index through prior and next
' fields, so the caller must keep every node in one indexed collection. makeVertex builds the
' initial ring of vertices. makeIntersect then creates intersection nodes, and insertMe splices
' each one between two neighbours, ordered by alpha. Distances, section data and comma-separated
' intersect paths are filled in afterwards, and getString dumps every field through XmlUtils for
' inspection.
Imports System.Text
Public Class TraversePoint
  ''' <summary>
  ''' Position of this node in the caller's collection; the next and prior fields hold positions in
  ''' the same collection, not references.
  ''' </summary>
  Private mMyIdx As Integer
  Private mNextIdx As Integer
  Private mPriorIdx As Integer
  Private mType As String
  ''' <summary>
  ''' Always 0 for vertices; for intersections it is the position value that insertMe compares to
  ''' keep points on one edge in order.
  ''' </summary>
  Private mAlpha As Double
  Private mNextD As Double
  Private mPriorD As Double
  Private mUsed As Boolean
  ''' <summary>
  ''' Counter raised by incrementTraversed; both make methods reset it to 0.
  ''' </summary>
  Private mTraversed As Integer
  Private mXY As New ClipperLib.IntPoint
  Private mSectionIdx As Integer
  Private mWhichEnd As String
  Private mSectionType As String
  ''' <summary>
  ''' The intersect fields below change only through their properties and the path setters; neither
  ''' make method resets them and cloneFrom does not copy them.
  ''' </summary>
  Private mNextIntersect As Integer
  Private mNextIntersectDist As Double
  Private mNextIntersectPath As New System.Text.StringBuilder

  Private mPriorIntersect As Integer
  Private mPriorIntersectDist As Double
  Private mPriorIntersectPath As New System.Text.StringBuilder
  ''' <summary>
  ''' Builds a ring of vertices. Neighbour indices wrap around the ends: with maxIdx 4, idx 0 gets
  ''' prior 4 and next 1, and idx 4 gets prior 3 and next 0. sectionIdx -1 and whichEnd "X" mark the
  ''' node as belonging to no section. Neighbour distances are not set here and need setNextD and
  ''' setpriorD afterwards.
  ''' </summary>
  Public Sub makeVertex(p As ClipperLib.IntPoint, idx As Integer, maxIdx As Integer)
    mContext = "TraversePoint/makeVertex"
    mMyIdx = idx
    mPriorIdx = idx - 1
    If mPriorIdx < 0 Then
      mPriorIdx = maxIdx
    End If
    mNextIdx = idx + 1
    If mNextIdx > maxIdx Then
      mNextIdx = 0
    End If
    mXY.X = p.X
    mXY.Y = p.Y
    mUsed = False
    mTraversed = 0
    mType = "V"
    mAlpha = 0.0
    mSectionIdx = -1
    mWhichEnd = "X"
  End Sub

  ''' <summary>
  ''' Sets everything except the neighbour indices, which stay unset until insertMe links the node.
  ''' The Single alpha is widened to the Double field. sectionType is left unchanged and can be
  ''' filled by setSectionType.
  ''' </summary>
  Public Sub makeIntersect(p As ClipperLib.IntPoint, idx As Integer, alpha As Single, pType As String, sectionIdx As Integer, whichEnd As String)
    mContext = "TraversePoint/makeIntersect"
    mXY.X = p.X
    mXY.Y = p.Y
    mMyIdx = idx
    mAlpha = alpha
    mType = pType
    mSectionIdx = sectionIdx
    mWhichEnd = whichEnd
    mUsed = False
    mTraversed = 0
  End Sub

  ''' <summary>
  ''' Stores the distance, as computed by MyUtils.distance, from this point to tp. It means "next"
  ''' only when the caller passes the node at nextIdx; setpriorD works the same way for the prior
  ''' neighbour.
  ''' </summary>
  Public Sub setNextD(tp As TraversePoint)
    Dim p As New ClipperLib.IntPoint
    Dim u As New MyUtils
    tp.getXY(p)
    mNextD = u.distance(p, mXY)
  End Sub

  Public Sub setpriorD(tp As TraversePoint)
    Dim p As New ClipperLib.IntPoint
    Dim u As New MyUtils
    tp.getXY(p)

    mPriorD = u.distance(p, mXY)
  End Sub

  ''' <summary>
  ''' Links this node between p1 and p2 when p2 is a vertex or this alpha is no larger than p2's.
  ''' For example, alpha 0.3 before an intersection with alpha 0.6 is inserted and returns True.
  ''' Against alpha 0.2 it returns False and changes no index, so the caller must move on to the
  ''' next pair and retry. Only the four index fields are touched, so distances must be recomputed
  ''' after a splice.
  ''' </summary>
  Public Function insertMe(ByRef p1 As TraversePoint, ByRef p2 As TraversePoint) As Boolean
    mContext = "TraversePoint/insertMe"
    Dim flag As Boolean

    flag = False
    If p2.vType = "V" Then
      flag = True
    End If

    If mAlpha <= p2.alpha Then
      flag = True
    End If

    If flag Then
      mPriorIdx = p1.myIdx
      mNextIdx = p2.myIdx
      p1.nextIdx = myIdx
      p2.priorIdx = myIdx
    End If

    Return flag
  End Function

  Public Property priorIntersect As Integer
    Get
      Return Me.mPriorIntersect
    End Get
    Set(value As Integer)
      mPriorIntersect = value
    End Set
  End Property

  Public Property nextIntersect As Integer
    Get
      Return Me.mNextIntersect
    End Get
    Set(value As Integer)
      mNextIntersect = value
    End Set
  End Property

  Public Property priorIntersectDist As Double
    Get
      Return Me.mPriorIntersectDist
    End Get
    Set(value As Double)
      mPriorIntersectDist = value
    End Set
  End Property

  Public Property nextIntersectDist As Double
    Get
      Return Me.mNextIntersectDist
    End Get
    Set(value As Double)
      mNextIntersectDist = value
    End Set
  End Property

  ''' <summary>
  ''' Writes the coordinates into the caller's point instead of returning the stored one.
  ''' </summary>
  Public Sub getXY(ByRef p As ClipperLib.IntPoint)
    p.X = mXY.X
    p.Y = mXY.Y
  End Sub

  Public Property myIdx() As Integer
    Get
      Return Me.mMyIdx
    End Get
    Set(value As Integer)
      Me.mMyIdx = value
    End Set
  End Property

  Public Property nextIdx() As Integer
    Get
      Return Me.mNextIdx
    End Get
    Set(value As Integer)
      Me.mNextIdx = value
    End Set
  End Property

  Public Property priorIdx() As Integer
    Get
      Return Me.mPriorIdx
    End Get
    Set(value As Integer)
      Me.mPriorIdx = value
    End Set
  End Property

  Public Property vType() As String
    Get
      Return Me.mType
    End Get
    Set(value As String)
      Me.mType = value
    End Set
  End Property

  Public Property alpha() As Double
    Get
      Return Me.mAlpha
    End Get
    Set(value As Double)
      Me.mAlpha = value
    End Set
  End Property

  Public Property nextD() As Double
    Get
      Return Me.mNextD
    End Get
    Set(value As Double)
      Me.mNextD = value
    End Set
  End Property

  Public Property priorD() As Double
    Get
      Return Me.mPriorD
    End Get
    Set(value As Double)
      Me.mPriorD = value
    End Set
  End Property

  Public Property used() As Boolean
    Get
      Return Me.mUsed
    End Get
    Set(value As Boolean)
      Me.mUsed = value
    End Set
  End Property

  Public Property traversed() As Integer
    Get
      Return Me.mTraversed
    End Get
    Set(value As Integer)
      Me.mTraversed = value
    End Set
  End Property

  ''' <summary>
  ''' Copies every field except myIdx and the intersect fields and paths, so the copy keeps its own
  ''' position in the collection.
  ''' </summary>
  Public Sub cloneFrom(t As TraversePoint)
    mContext = "TraversePoint/cloneFrom"

    mNextIdx = t.nextIdx
    mPriorIdx = t.priorIdx
    mType = t.vType
    mAlpha = t.alpha
    mNextD = t.nextD
    mPriorD = t.priorD
    mUsed = t.used
    mTraversed = t.traversed
    mXY = New ClipperLib.IntPoint
    t.getXY(mXY)
    mSectionIdx = t.sectionIdx
    mWhichEnd = t.whichEnd
    mSectionType = t.sectionType
  End Sub

  ''' <summary>
  ''' Scales both coordinates and formats them with the invariant culture, so the decimal separator
  ''' is always a period. For example, pScale 2 with point (3, -1) gives "6,-2".
  ''' </summary>
  Public Function xyToString(Optional pScale As Object = 1) As Object
    Return (Convert.ToString(pScale * mXY.X, CultureInfo.InvariantCulture) + "," + Convert.ToString(pScale * mXY.Y, CultureInfo.InvariantCulture))
  End Function

  Public Property sectionIdx As Integer
    Get
      Return Me.mSectionIdx
    End Get
    Set(value As Integer)
      mSectionIdx = value
    End Set
  End Property

  Public Property whichEnd As String
    Get
      Return mWhichEnd
    End Get
    Set(value As String)
      mWhichEnd = value
    End Set
  End Property

  Public Property sectionType As String
    Get
      Return mSectionType
    End Get
    Set(value As String)
      mSectionType = value
    End Set
  End Property

  ''' <summary>
  ''' Classifies a section by the signs of two indices. Both negative gives "-1-1", which means
  ''' ISLAND. Both zero or positive means ATTACHED. Mixed signs such as idx1 -1 and idx2 5 give
  ''' "-11", which means DANGLE.
  ''' </summary>
  Public Sub setSectionType(idx1 As Integer, idx2 As Integer)
    Dim s As String

    s = Math.Sign(idx1).ToString + Math.Sign(idx2).ToString
    If s = "-1-1" Then
      mSectionType = "ISLAND"
    ElseIf s = "11" OrElse s = "10" OrElse s = "01" OrElse s = "00" Then
      mSectionType = "ATTACHED"
    Else
      mSectionType = "DANGLE"
    End If
  End Sub

  Public Sub incrementTraversed()
    mTraversed = mTraversed + 1
  End Sub

  ''' <summary>
  ''' Emits one line per field in a fixed tag order, passing nameValuePairs through to XmlUtils.add.
  ''' Numbers here use the current culture, unlike xyToString.
  ''' </summary>
  Public Function getString(Optional nameValuePairs As Boolean = False) As String
    Dim u As New MyUtils
    Dim x As New XmlUtils
    Dim pStr As New System.Text.StringBuilder

    mContext = "TraversePoint/getString"
    pStr.Clear()

    pStr.Append(x.add(myIdx.ToString, "MYIDX", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mNextIdx.ToString, "NEXTIDX", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mPriorIdx.ToString, "PRIORIDX", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mType, "TYPE", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mAlpha.ToString, "ALPHA", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mNextD.ToString, "NEXTDISTANCE", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mPriorD.ToString, "PRIORDISTANCE", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mUsed.ToString, "USED", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mTraversed.ToString, "TRAVERSED", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(u.pointToString(mXY), "XY", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mSectionIdx.ToString, "SECTIONIDX", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mWhichEnd, "WHICHEND", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mSectionType, "SECTIONTYPE", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mNextIntersect.ToString, "NEXTINT", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mNextIntersectDist.ToString, "NEXTINTDIST", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mNextIntersectPath.ToString, "NEXTINTPATH", nameValuePairs) + vbNewLine)

    pStr.Append(x.add(mPriorIntersect.ToString, "PRIORINT", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mPriorIntersectDist.ToString, "PRIORINTDIST", nameValuePairs) + vbNewLine)
    pStr.Append(x.add(mPriorIntersectPath.ToString, "PRIORINTPATH", nameValuePairs) + vbNewLine)


    Return pStr.ToString()
  End Function

  ''' <summary>
  ''' The literal "CLEAR" empties the path; any other value is appended with a comma separator, so
  ''' "3" then "7" gives "3,7".
  ''' </summary>
  Public Sub setNextIntersectPath(s As String)
    mContext = "TraversePoint/setNextIntersectPath"
    If s = "CLEAR" Then
      mNextIntersectPath.Clear()
    Else
      If mNextIntersectPath.Length = 0 Then
        mNextIntersectPath.Append(s)
      Else
        mNextIntersectPath.Append("," + s)
      End If
    End If
  End Sub

  Public Function getNextIntersectPath() As String
    Return mNextIntersectPath.ToString
  End Function

  ''' <summary>
  ''' Follows the same "CLEAR" and comma rules as setNextIntersectPath, applied to the prior path.
  ''' </summary>
  Public Sub setPriorIntersectPath(s As String, Optional clear As Boolean = False)
    mContext = "TraversePoint/setPriorIntersectPath"
    If s = "CLEAR" Then
      mPriorIntersectPath.Clear()
    Else
      If mPriorIntersectPath.Length = 0 Then
        mPriorIntersectPath.Append(s)
      Else
        mPriorIntersectPath.Append("," + s)
      End If
    End If
  End Sub

  Public Function getPriorIntersectPath() As String
    Return mPriorIntersectPath.ToString
  End Function

End Class
