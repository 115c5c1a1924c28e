Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Module mMain

    ''' <summary>
    ''' Each occurrence of this marker in the passed text becomes a CRLF line break before anything
    ''' else is processed.
    ''' </summary>
    Const ATEASBREAK As String = "<ateasbreak>"
    ''' <summary>
    ''' Text between this tag and the closing tag is replaced, tags included, by the Base64 of its
    ''' SHA-1-then-MD5 hash.
    ''' </summary>
    Const ATEASSECUREON As String = "<ateassecure>"
    Const ATEASSECUREOFF As String = "</ateassecure>"

    Sub Main()

        Dim mycall = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' Keeps the trailing separator, so a file name can be appended directly to this folder
        ' path.
        Dim rootdirectory As String = Left(mycall, mycall.LastIndexOf(Path.DirectorySeparatorChar) + 1)

        Dim command As String
        command = Microsoft.VisualBasic.Command()

        If command = "" Then
            Exit Sub
        End If

        ' Splits at the first pipe only, so the body may itself contain pipes; text without a pipe
        ' gives an empty body and no file.
        Dim Args() As String = command.Split("|"c, 2)
        Dim Filename As String = Args(0)

        '...grab the text that was passed in...
        Dim Body As String = If(Args.Length > 1, Args(1), "")

        If Body = "" Then
            Exit Sub
        End If
        '...replace the constant with a real linefeed...
        Body = Body.Replace(ATEASBREAK, vbCrLf)

        Dim ateassecureStarter As Integer = Body.IndexOf(ATEASSECUREON)

        ' Only the first secure section is handled; without a matching end tag the body stays
        ' unchanged.
        If ateassecureStarter > -1 Then
            'we probably have a secure tag, now let's find that end tag... (don't assume that it's correct though!)
            Dim ateassecureEnder As Integer = Body.IndexOf(ATEASSECUREOFF, ateassecureStarter)
            If ateassecureEnder > -1 Then
                'OK we have a secure tag... do our magic
                Dim secure_data As String = Body.Substring(ateassecureStarter + ATEASSECUREON.Length, ateassecureEnder - (ateassecureStarter + ATEASSECUREON.Length))
                ' An empty section just has its tags removed, with nothing inserted.
                If secure_data <> "" Then
                    secure_data = Convert.ToBase64String(doublehashstring(secure_data))
                End If
                'replace the secure section with the hashed data.
                Body = Body.Remove(ateassecureStarter, (ateassecureEnder + ATEASSECUREOFF.Length) - ateassecureStarter).Insert(ateassecureStarter, secure_data)
            End If
        End If



        Dim targetPath As String = Nothing
        Try
            ' An invalid file name makes GetFullPath throw, and the program ends without writing.
            targetPath = Path.GetFullPath(rootdirectory + Filename)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim rootFullPath As String = Path.GetFullPath(rootdirectory)
        ' Exits unless the resolved path begins with the program folder's full path, ignoring
        ' case.
        If Not targetPath.StartsWith(rootFullPath, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        Try
            File.Delete(targetPath)
        Catch ex As Exception

        End Try

        Dim objMyFile As StreamWriter = Nothing

        '...open the file...
        Try
            objMyFile = New StreamWriter(targetPath, False)
            '...add the selected text to the file...
            objMyFile.Write(Body)
        Catch ex As Exception
            ' Exit code 1 tells the caller that writing failed.
            Environment.ExitCode = 1

        End Try

        If objMyFile IsNot Nothing Then
            Try
                '...close the file...
                objMyFile.Close()
            Catch ex As Exception
                Environment.ExitCode = 1

            End Try
        End If

    End Sub

    Private Function doublehashstring(input As String) As Byte()
        Dim sha1 As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
        Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim bytestohash As Byte() = Text.Encoding.UTF8.GetBytes(input)
        Dim hashedresult As Byte() = sha1.ComputeHash(bytestohash)
        ' MD5 hashes the 20-byte SHA-1 digest, giving 16 bytes, which is 24 characters as Base64.
        hashedresult = md5.ComputeHash(hashedresult)
        sha1.Clear()
        md5.Clear()

        Return hashedresult

    End Function


End Module
