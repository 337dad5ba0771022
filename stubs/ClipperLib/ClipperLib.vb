' Stand-in for the ClipperLib polygon library, which no registry here serves. It holds only the
' members the helper calls and hands the work to Clipper2 (NuGet package Clipper2, namespace
' Clipper2Lib). The project's root namespace, ClipperLib, is the namespace of these types.
Public Structure IntPoint
    Public X As Long
    Public Y As Long

    Public Sub New(ByVal pt As IntPoint)
        X = pt.X
        Y = pt.Y
    End Sub
End Structure

Public Enum PolyType
    ptSubject
    ptClip
End Enum

Public Enum ClipType
    ctIntersection
    ctUnion
    ctDifference
    ctXor
End Enum

Public Enum JoinType
    jtSquare
    jtRound
    jtMiter
End Enum

Public Enum EndType
    etClosedPolygon
End Enum

Public Class PolyTree
    Friend mPaths As New Paths64
End Class

Public Class Clipper
    Private mClipper As New Clipper64

    Public Sub AddPaths(ByVal paths As List(Of List(Of IntPoint)), ByVal polyType As PolyType, ByVal closed As Boolean)
        Select Case polyType
            Case PolyType.ptClip
                ' Unlike ClipperLib, which throws when an open path is added as a clip path, this
                ' stub never reads closed for clip paths and always adds them as closed.
                mClipper.AddClip(toPaths64(paths))
            Case Else
                If closed Then
                    mClipper.AddSubject(toPaths64(paths))
                Else
                    mClipper.AddOpenSubject(toPaths64(paths))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Clipper2's ClipType starts with NoClip, so its values are one higher. Open results follow
    ''' the closed ones.
    ''' </summary>
    Public Sub Execute(ByVal clipType As ClipType, ByVal polytree As PolyTree)
        Dim openPaths As New Paths64
        mClipper.Execute(CType(clipType + 1, Clipper2Lib.ClipType), FillRule.EvenOdd, polytree.mPaths, openPaths)
        polytree.mPaths.AddRange(openPaths)
    End Sub

    Public Shared Function PolyTreeToPaths(ByVal polytree As PolyTree) As List(Of List(Of IntPoint))
        Return fromPaths64(polytree.mPaths)
    End Function

    Public Shared Function SimplifyPolygon(ByVal path As List(Of IntPoint)) As List(Of List(Of IntPoint))
        Return fromPaths64(Clipper2Lib.Clipper.Union(New Paths64 From {toPath64(path)}, FillRule.EvenOdd))
    End Function

    Public Shared Function CleanPolygons(ByVal paths As List(Of List(Of IntPoint)), ByVal distance As Double) As List(Of List(Of IntPoint))
        Return fromPaths64(Clipper2Lib.Clipper.SimplifyPaths(toPaths64(paths), distance, True))
    End Function

    Friend Shared Function toPath64(ByVal path As List(Of IntPoint)) As Path64
        Dim result As New Path64
        For Each p As IntPoint In path
            result.Add(New Point64(p.X, p.Y))
        Next
        Return result
    End Function

    Friend Shared Function toPaths64(ByVal paths As List(Of List(Of IntPoint))) As Paths64
        Dim result As New Paths64
        For Each path As List(Of IntPoint) In paths
            result.Add(toPath64(path))
        Next
        Return result
    End Function

    Friend Shared Function fromPaths64(ByVal paths As Paths64) As List(Of List(Of IntPoint))
        Dim result As New List(Of List(Of IntPoint))
        Dim ip As IntPoint
        For Each path As Path64 In paths
            Dim pth As New List(Of IntPoint)
            For Each p As Point64 In path
                ip.X = p.X
                ip.Y = p.Y
                pth.Add(ip)
            Next
            result.Add(pth)
        Next
        Return result
    End Function
End Class

Public Class ClipperOffset
    Private mOffset As Clipper2Lib.ClipperOffset

    Public Sub New(ByVal miterLimit As Double, ByVal arcTolerance As Double)
        mOffset = New Clipper2Lib.ClipperOffset(miterLimit, arcTolerance, False, False)
    End Sub

    ''' <summary>
    ''' The property can only be set here, while ClipperLib's MiterLimit can also be read.
    ''' </summary>
    Public WriteOnly Property MiterLimit As Double
        Set(ByVal value As Double)
            mOffset.MiterLimit = value
        End Set
    End Property

    ''' <summary>
    ''' etClosedPolygon, the only end type, is Clipper2's EndType.Polygon.
    ''' </summary>
    Public Sub AddPath(ByVal path As List(Of IntPoint), ByVal joinType As JoinType, ByVal endType As EndType)
        Dim jt As Clipper2Lib.JoinType
        Select Case joinType
            Case JoinType.jtRound : jt = Clipper2Lib.JoinType.Round
            Case JoinType.jtMiter : jt = Clipper2Lib.JoinType.Miter
            Case Else : jt = Clipper2Lib.JoinType.Square
        End Select
        ' The endType argument is never read and every path is offset as a closed polygon, whereas
        ' in ClipperLib the end type chooses between closed polygons, closed lines and open ends.
        mOffset.AddPath(Clipper.toPath64(path), jt, Clipper2Lib.EndType.Polygon)
    End Sub

    Public Sub Execute(ByRef solution As List(Of List(Of IntPoint)), ByVal delta As Double)
        Dim result As New Paths64
        mOffset.Execute(delta, result)
        solution = Clipper.fromPaths64(result)
    End Sub
End Class
