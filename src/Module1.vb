Imports System.Net
Imports System.Console
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Module Module1
    ''' <summary>
    ''' Base address for hash lookups: the file name, or "bin/" plus the name, is appended. The
    ''' server answers with the expected MD5 text or with "not file".
    ''' </summary>
    Dim md5hashapi As String = "http://updates.example/update.php?file="
    ''' <summary>
    ''' Process that is force-closed before checking starts and launched again once updated files
    ''' have been copied in.
    ''' </summary>
    Dim program As String = "MinoMex.exe"
    Sub Main()
        ' The command-line text is used later as the host prefix for every download URL, so with
        ' no argument the program exits at once.
        If Command() = "" Then End
        checkupdate()
    End Sub
    ''' <summary>
    ''' Returns the file's MD5 as uppercase hex, two characters per byte, so bytes 0x0A 0xFF give
    ''' "0AFF". The caller compares this with the server reply as exact text, so the server must use
    ''' the same letter case.
    ''' </summary>
    Private Function CreateMD5StringFromFile(ByVal Filename As String) As String
        Dim byt As Byte()
        Dim hasher As MD5 = MD5.Create()

        Dim sb As StringBuilder = New StringBuilder

        Using stream As FileStream = New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)

            byt = hasher.ComputeHash(stream)

        End Using

        For Each b As Byte In byt
            sb.Append(b.ToString("X2"))
        Next

        Return sb.ToString()
    End Function
    Public Function checkupdate()

        ' Killing the program first releases its files so the later File.Copy calls can overwrite
        ' them.
        Dim cmd = "taskkill /f /im " & program
        Shell("cmd /c" & cmd, AppWinStyle.Hide)
        ' Clearing leftover staging from an earlier run means only files verified in this run get
        ' copied.
        If IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp\") Then IO.Directory.Delete(IO.Directory.GetCurrentDirectory + "\tmp\", True)
        Dim hashClient As New WebClient()
        Dim fileMD5 As String
        Dim files As String() =
              IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory)
        For Each file As String In files
            ' The updater and its config are never checked or replaced, so the running executable
            ' does not try to overwrite itself.
            If IO.Path.GetFileName(file) = "update.xml" Or IO.Path.GetFileName(file) = "updater.exe" Then Continue For
            fileMD5 = CreateMD5StringFromFile(file)
            Dim serverMD5 As String
            Try
                serverMD5 = hashClient.DownloadString(md5hashapi + IO.Path.GetFileName(file))
            Catch ex As Exception
                ' If the hash lookup fails, the local file is simply left as it is.
                Continue For
            End Try
            ' A matching hash, or the "not file" reply, keeps the local copy unchanged.
            If fileMD5 = serverMD5 Or serverMD5 = "not file" Then
                WriteLine("ok")
                Continue For
            Else
                Try
                    If Not IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp\") Then IO.Directory.CreateDirectory(IO.Directory.GetCurrentDirectory + "\tmp")
                    WriteLine(IO.Path.GetFileName(file) + " " + serverMD5 + " download....")
                    Using downloadClient As New WebClient()
                        downloadClient.DownloadFile("http://" + Command() + IO.Path.GetFileName(file), IO.Directory.GetCurrentDirectory + "\tmp\" + IO.Path.GetFileName(file))
                    End Using
                    ' A download whose hash differs from the server's value is deleted, so only
                    ' verified files stay staged for copying.
                    If CreateMD5StringFromFile(IO.Directory.GetCurrentDirectory + "\tmp\" + IO.Path.GetFileName(file)) <> serverMD5 Then IO.File.Delete(IO.Directory.GetCurrentDirectory + "\tmp\" + IO.Path.GetFileName(file))

                Catch ex As Exception
                End Try

            End If
        Next
        ' Repeats the same check for the bin folder, with "bin/" added to both server requests and
        ' staging under tmp\bin.
        If IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\bin\") Then
            Dim bin = IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory + "\bin")
            For Each file As String In bin
                If IO.Path.GetFileName(file) = "update.xml" Or IO.Path.GetFileName(file) = "updater.exe" Then Continue For
                fileMD5 = CreateMD5StringFromFile(file)
                Dim serverMD5 As String
                Try
                    serverMD5 = hashClient.DownloadString(md5hashapi + "bin/" + IO.Path.GetFileName(file))
                Catch ex As Exception
                    Continue For
                End Try
                If fileMD5 = serverMD5 Or serverMD5 = "not file" Then
                    WriteLine("ok")
                    Continue For
                Else
                    Try
                        If Not IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp\bin\") Then IO.Directory.CreateDirectory(IO.Directory.GetCurrentDirectory + "\tmp\bin")
                        WriteLine(IO.Path.GetFileName(file) + " " + serverMD5 + " download....")
                        Using downloadClient As New WebClient()
                            downloadClient.DownloadFile("http://" + Command() + "bin/" + IO.Path.GetFileName(file), IO.Directory.GetCurrentDirectory + "\tmp\bin\" + IO.Path.GetFileName(file))
                        End Using
                        If CreateMD5StringFromFile(IO.Directory.GetCurrentDirectory + "\tmp\bin\" + IO.Path.GetFileName(file)) <> serverMD5 Then IO.File.Delete(IO.Directory.GetCurrentDirectory + "\tmp\bin\" + IO.Path.GetFileName(file))

                    Catch ex As Exception
                    End Try

                End If
            Next
        End If

        hashClient.Dispose()
        If IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp") Then
            Dim updatefiles As String() =
                  IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory + "\tmp")
            ' GetFiles here is not recursive, so the staged bin files are copied by the next block
            ' instead.
            For Each f As String In updatefiles
                WriteLine("Update " + IO.Path.GetFileName(f))
                ' Overwrite is true, so each verified download replaces the live file of the same
                ' name.
                File.Copy(f, IO.Directory.GetCurrentDirectory + "\" + IO.Path.GetFileName(f), True)
            Next
        End If
        If IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp\bin\") Then
            Dim updatefiles = IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory + "\tmp\bin")
            For Each f As String In updatefiles
                WriteLine("Update " + IO.Path.GetFileName(f))
                File.Copy(f, IO.Directory.GetCurrentDirectory + "\bin\" + IO.Path.GetFileName(f), True)
            Next
        End If
        ' Staging is removed only after both copy passes finish.
        If IO.Directory.Exists(IO.Directory.GetCurrentDirectory + "\tmp\") Then IO.Directory.Delete(IO.Directory.GetCurrentDirectory + "\tmp\", True)
        Process.Start(program)
        Return Nothing
    End Function
End Module
