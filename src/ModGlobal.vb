''' <summary>
''' Holds shared settings and one helper: scale constants that turn decimal coordinates into Clipper
''' integer units and back (1.5 × 1000 = 1500, 1500 × 0.001 = 1.5), newline trim characters, font
''' and display fields, a context string, and appendString, which adds the delimiter only when the
''' body is not empty.
''' </summary>
Module ModGlobal
    Public Const DL = "~"
    Public TRIMS() As Char = {vbLf, vbCr}
    Public sTrace As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace
    Public myFontName As String
    Public myFontStyle As System.Int32
    Public myDispWidth As System.Int32
    Public myDispHeight As System.Int32
    Public Const MSCALE As Integer = 1000
    Public Const undoMSCALE As Double = 0.001
    Public mContext As String
    Public Function appendString(ByVal bodyString As String, ByVal appendedString As String, ByVal delim As String) As String
        If bodyString = "" Then
            bodyString = appendedString
        Else
            bodyString = bodyString & delim & appendedString
        End If
        Return bodyString
    End Function
End Module
