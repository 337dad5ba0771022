Public Class XmlUtils

    ''' <summary>
    ''' Gives "&lt;TAG&gt;value&lt;/TAG&gt;", or "TAG=value" for the name=value listings.
    ''' </summary>
    Public Function add(ByVal value As String, ByVal tag As String, Optional ByVal nameValuePairs As Boolean = False) As String
        If nameValuePairs Then
            Return tag + "=" + value
        End If
        Return "<" + tag + ">" + value + "</" + tag + ">"
    End Function

    ''' <summary>
    ''' The text between the first "&lt;TAG&gt;" and its closing tag; "" when either is missing.
    ''' </summary>
    Public Function extract(ByVal s As String, ByVal tag As String) As String
        Dim openTag As String = "<" + tag + ">"
        Dim i As Integer = s.IndexOf(openTag)
        If i = -1 Then
            Return ""
        End If
        i += openTag.Length
        Dim j As Integer = s.IndexOf("</" + tag + ">", i)
        If j = -1 Then
            Return ""
        End If
        Return s.Substring(i, j - i)
    End Function
End Class
