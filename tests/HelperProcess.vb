''' <summary>
''' Plays the design program's part: starts the built helper with mono in a folder of its own and
''' drives it through the files there.
''' </summary>
Public Class HelperProcess
    Implements IDisposable

    Public ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "helper" & Guid.NewGuid.ToString("N"))
    Public ReadOnly progress As New List(Of String)
    Private mProcess As Process

    ''' <summary>
    ''' A culture such as "de_DE.UTF-8" starts the helper under it.
    ''' </summary>
    Public Sub New(Optional ByVal culture As String = "")
        Directory.CreateDirectory(folder)
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        For Each name As String In {"WindowsApplication1.exe", "ClipperLib.dll", "Clipper2Lib.dll"}
            File.Copy(Path.Combine(built, name), filePath(name))
        Next
        File.WriteAllText(filePath("runstop.txt"), "<RUN>")
        Dim info As New ProcessStartInfo("mono", "WindowsApplication1.exe")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        If culture <> "" Then info.EnvironmentVariables("LC_ALL") = culture
        mProcess = Process.Start(info)
        waitFor(Function() File.Exists(filePath("heartbeat.txt")))
    End Sub

    Public Function filePath(ByVal name As String) As String
        Return Path.Combine(folder, name)
    End Function

    Public Sub writeCommand(ByVal command As String)
        progress.Clear()
        File.Delete(filePath("replyFile.txt"))
        File.WriteAllText(filePath("commandFile.txt"), command)
        File.WriteAllText(filePath("commandready.txt"), "")
    End Sub

    ''' <summary>
    ''' Sends the command and deletes each progress record as it comes; returns the reply once a
    ''' final record for this command has come.
    ''' </summary>
    Public Function send(ByVal command As String) As String
        writeCommand(command)
        Dim final As Boolean = False
        waitFor(Function()
                    ' A final record counts once the helper has taken this command.
                    Dim picked As Boolean = Not File.Exists(filePath("commandready.txt"))
                    Dim record As String = takeProgress()
                    If picked AndAlso (record.StartsWith("<PROGRESS>100<") OrElse record.StartsWith("<PROGRESS>ERROR<")) Then final = True
                    Return final AndAlso File.Exists(filePath("replyFile.txt"))
                End Function)
        Return File.ReadAllText(filePath("replyFile.txt"))
    End Function

    Public Function solution(ByVal command As String) As String
        Dim reply As String = send(command)
        Assert.StartsWith("<STATUS>OK</STATUS>", reply)
        Return New XmlUtils().extract(reply, "SOLUTION")
    End Function

    ''' <summary>
    ''' overlaps.txt split at "%": the outline's points, then the counts.
    ''' </summary>
    Public Function overlaps() As String()
        Return New XmlUtils().extract(File.ReadAllText(filePath("overlaps.txt")), "OVERLAPS").Split("%"c)
    End Function

    Public Function takeProgress() As String
        Dim record As String = ""
        If File.Exists(filePath("progress.txt")) Then record = File.ReadAllText(filePath("progress.txt"))
        If record <> "" Then
            File.Delete(filePath("progress.txt"))
            progress.Add(record)
        End If
        Return record
    End Function

    Public Sub stopHelper()
        File.WriteAllText(filePath("runstop.txt"), "<STOP>")
        waitFor(Function()
                    takeProgress()
                    Return mProcess.HasExited
                End Function)
    End Sub

    Public Shared Sub waitFor(ByVal condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 30 Then Throw New TimeoutException("the helper did not answer")
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Points of a reply's path, in input units.
    ''' </summary>
    Public Shared Function points(ByVal path As String) As List(Of Tuple(Of Double, Double))
        Dim result As New List(Of Tuple(Of Double, Double))
        For Each p As String In path.Split(":"c)
            Dim xy() As String = p.Split(","c)
            result.Add(Tuple.Create(CDbl(xy(0)), CDbl(xy(1))))
        Next
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit()
        Directory.Delete(folder, True)
    End Sub
End Class
