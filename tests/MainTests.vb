''' <summary>
''' Runs the built program as a separate dotnet process and checks the file it leaves in the test
''' output folder: line breaks, pipes kept after the first one, a hashed secure section, and no file
''' for empty text or a parent-relative name.
''' </summary>
Public Class MainTests

    ' Starts the built program, which reads its raw command line, and returns the file it wrote beside itself.
    Private Shared Function Run(name As String, ParamArray words As String()) As String
        Dim folder = AppContext.BaseDirectory
        Dim info As New ProcessStartInfo("dotnet")
        info.ArgumentList.Add(Path.Combine(folder, "atsfilewriter.dll"))
        For Each word In words
            info.ArgumentList.Add(word)
        Next
        ' Waiting for exit ensures the file is finished before it is read.
        Process.Start(info).WaitForExit()
        Dim target = Path.Combine(folder, name)
        Return If(File.Exists(target), File.ReadAllText(target), Nothing)
    End Function

    <Fact>
    Public Sub WritesTextWithLineBreaksAndReplacesTheFile()
        Run("break.txt", "break.txt|old")
        ' Expects the arguments joined by a space and the break marker turned into CRLF, replacing
        ' the earlier "old" contents.
        Assert.Equal("one two" & vbCrLf & "three", Run("break.txt", "break.txt|one", "two<ateasbreak>three"))
        Assert.Equal("a|b", Run("pipe.txt", "pipe.txt|a|b"))
    End Sub

    <Fact>
    Public Sub HashesTheSecureSection()
        Assert.Equal("key=ISRHSQzyTnh3DBfsClSz4Q==;", Run("secure.txt", "secure.txt|key=<ateassecure>secret</ateassecure>;"))
    End Sub

    <Fact>
    Public Sub WritesNothingForEmptyTextOrANameOutsideItsFolder()
        Assert.Null(Run("empty.txt", "empty.txt|"))
        Assert.Null(Run("../outside.txt", "../outside.txt|text"))
    End Sub

End Class
