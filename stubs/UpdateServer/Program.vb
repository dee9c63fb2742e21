' Stand-in for the update server: answers update.php?file=NAME with the MD5 of FOLDER/NAME
' (uppercase hex, as updater.exe computes it) or "not file", and serves FOLDER's files at /NAME.
' Started as: UpdateServer PORT FOLDER. Any Host is taken, so updater.exe reaches it through http_proxy.

Public Module Program
    Public Sub Main(args As String())
        Dim folder = Path.GetFullPath(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Serving " & folder & " on port " & args(0))
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request
            Dim body As Byte()
            If request.Url.AbsolutePath.EndsWith("/update.php") Then
                Dim target = Path.Combine(folder, request.QueryString("file"))
                body = Encoding.ASCII.GetBytes(If(File.Exists(target), Convert.ToHexString(MD5.HashData(File.ReadAllBytes(target))), "not file"))
            Else
                Dim target = Path.Combine(folder, Uri.UnescapeDataString(request.Url.AbsolutePath.TrimStart("/"c)))
                If File.Exists(target) Then
                    body = File.ReadAllBytes(target)
                Else
                    context.Response.StatusCode = 404
                    body = Array.Empty(Of Byte)()
                End If
            End If
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
