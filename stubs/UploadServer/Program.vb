' Stands in for the upload server that Module1 posts to (/iec/Upload-upload), which can't be had here.
' Start: dotnet run --project stubs/UploadServer -- <port> <user> <password> <folder>
' It takes the multipart/form-data post, checks the account and the zip, saves the zip in <folder>
' and answers "true", or answers "false".
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module Program

    Sub Main(args As String())
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on port " & args(0))
        Do
            Dim ctx = listener.GetContext()
            Dim fields As New Dictionary(Of String, String)
            Dim fileName = ""
            If ctx.Request.HttpMethod = "POST" AndAlso ctx.Request.Url.AbsolutePath = "/iec/Upload-upload" Then
                Dim contentType = If(ctx.Request.ContentType, "")
                Dim boundary = "--" & contentType.Substring(contentType.IndexOf("boundary=") + "boundary=".Length)
                Dim body As String
                Using reader As New StreamReader(ctx.Request.InputStream, latin1)
                    body = reader.ReadToEnd()
                End Using
                For Each part In body.Split(boundary)
                    Dim headerEnd = part.IndexOf(vbCrLf & vbCrLf)
                    If headerEnd < 0 Then Continue For
                    Dim headers = part.Substring(0, headerEnd)
                    Dim name = Regex.Match(headers, "name=""([^""]*)""")
                    If Not name.Success Then Continue For
                    Dim value = part.Substring(headerEnd + 4)
                    If value.EndsWith(vbCrLf) Then value = value.Substring(0, value.Length - 2)
                    fields(name.Groups(1).Value) = value
                    Dim file = Regex.Match(headers, "filename=""([^""]*)""")
                    If file.Success Then fileName = file.Groups(1).Value.Split("/"c, "\"c).Last()
                Next
            End If
            Dim zip = latin1.GetBytes(If(fields.GetValueOrDefault("xfile"), ""))
            Dim accepted = fields.GetValueOrDefault("action") = "upload_cars" AndAlso
                fields.GetValueOrDefault("up_user") = args(1) AndAlso
                fields.GetValueOrDefault("up_passwd") = args(2) AndAlso
                fileName <> "" AndAlso IsZip(zip)
            If accepted Then File.WriteAllBytes(Path.Combine(args(3), fileName), zip)
            Dim answer = If(accepted, "true", "false")
            Console.WriteLine($"user {fields.GetValueOrDefault("up_user")}, file {fileName}, {zip.Length} bytes, answer {answer}")
            Dim bytes = latin1.GetBytes(answer)
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function IsZip(bytes As Byte()) As Boolean
        Try
            Using archive As New ZipArchive(New MemoryStream(bytes), ZipArchiveMode.Read)
                Return True
            End Using
        Catch ex As InvalidDataException
            Return False
        End Try
    End Function

End Module
