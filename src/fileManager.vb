Public Class fileManager

    ''' <summary>
    ''' Creates the file or overwrites it with exactly the text given.
    ''' </summary>
    Public Sub fileWrite(ByVal path As String, ByVal text As String)
        System.IO.File.WriteAllText(path, text)
    End Sub

    ''' <summary>
    ''' A missing file raises an error.
    ''' </summary>
    Public Function fileRead(ByVal path As String) As String
        Return System.IO.File.ReadAllText(path)
    End Function

    Public Function filePresent(ByVal path As String) As Boolean
        Return System.IO.File.Exists(path)
    End Function

    ''' <summary>
    ''' No error when the file is already gone.
    ''' </summary>
    Public Sub fileDelete(ByVal path As String)
        System.IO.File.Delete(path)
    End Sub
End Class
