Imports System.Text
Imports System.IO
Module Module1

    Sub Main()
        Console.Title = "Odesílání souboru zip"
        ' Cleared to False by any failed argument check below; only when it stays True is the
        ' upload attempted, otherwise the usage text is printed.
        Dim s As Boolean = True
        Dim strUser As String = ""
        Dim strPasswd As String = ""
        Dim filezip As String = ""
        Dim prikazy() As String
        Dim numArg As Integer = 0
        prikazy = Environment.GetCommandLineArgs

        numArg = prikazy.Length
        ' GetCommandLineArgs puts the executable path in element 0, so a length of 4 means exactly
        ' three user arguments, for example "senZip C:\a.zip Jmeno Heslo" gives the zip path, user
        ' name and password in elements 1 to 3.
        If numArg = 4 Then
            filezip = prikazy(1)
            strUser = prikazy(2)
            strPasswd = prikazy(3)
        Else
            s = False
        End If
        If strUser.Length < 1 Then
            s = False
        End If
        If strPasswd.Length < 1 Then
            s = False
        End If

        ' Runs even when the argument count was wrong; filezip is then still empty, and the check
        ' cannot set s back to True.
        If My.Computer.FileSystem.FileExists(filezip) = False Then
            s = False
        End If

        If s = True Then
            Try

                Dim StrFilezip As String = ""
                Dim StrReader As New StreamReader(filezip, System.Text.Encoding.GetEncoding(28591))
                StrFilezip = StrReader.ReadToEnd
                StrReader.Close()

                Dim str As String
                str = "--xyz"

                Dim Req As System.Net.HttpWebRequest
                Req = CType(System.Net.HttpWebRequest.Create("http://dealergw.annonce.cz/iec/Upload-upload"), System.Net.HttpWebRequest)

                Req.UserAgent = "Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 5.1; SV1;  EmbeddedWB 14,52; .NET CLR 1.1.4322; .NET CLR 2.0.50727)"
                Req.ContentType = "multipart/form-data; boundary=xyz"
                Req.Method = "POST"
                Req.KeepAlive = True

                Dim Cpol As System.Net.Cache.RequestCachePolicy
                Cpol = Req.CachePolicy
                Req.CachePolicy = Cpol

                Dim SB As New StringBuilder

                SB.Append(str + ControlChars.CrLf)
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "action" & ControlChars.Quote & ControlChars.CrLf + ControlChars.CrLf + "upload_cars" + ControlChars.CrLf + str + ControlChars.CrLf)
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "upload" & ControlChars.Quote & ControlChars.CrLf + ControlChars.CrLf + "1" + ControlChars.CrLf + str + ControlChars.CrLf)
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "up_user" & ControlChars.Quote & ControlChars.CrLf + ControlChars.CrLf + strUser + ControlChars.CrLf + str + ControlChars.CrLf)
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "up_passwd" & ControlChars.Quote & ControlChars.CrLf + ControlChars.CrLf + strPasswd + ControlChars.CrLf + str + ControlChars.CrLf)
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "delete_way" & ControlChars.Quote & ControlChars.CrLf + ControlChars.CrLf + "0" + ControlChars.CrLf + str + ControlChars.CrLf)
                ' The filename sent is the path exactly as given on the command line, including
                ' its folders.
                SB.Append("Content-Disposition: form-data; name=" & ControlChars.Quote & "xfile" & ControlChars.Quote & "; filename=" & ControlChars.Quote & filezip & ControlChars.Quote & ControlChars.CrLf)
                SB.Append("Content-Type: application/x-zip-compressed" & ControlChars.CrLf + ControlChars.CrLf)
                SB.Append(StrFilezip & ControlChars.CrLf)
                SB.Append(str + "--")

                ' Encoding with the same code page used for reading keeps the file's characters
                ' and the form fields on one single-byte table, so the body is sent as one byte
                ' array.
                Dim PostData As Byte() = System.Text.Encoding.GetEncoding(28591).GetBytes(SB.ToString)

                ' The length must be set from the encoded bytes before the request stream is
                ' opened and written.
                Req.ContentLength = PostData.Length

                Dim newStream As IO.Stream = Req.GetRequestStream()
                newStream.Write(PostData, 0, PostData.Length)
                newStream.Close()

                Dim myHttpWebResponse As System.Net.HttpWebResponse = CType(Req.GetResponse, System.Net.HttpWebResponse)
                Dim Reader As New System.IO.StreamReader(myHttpWebResponse.GetResponseStream, System.Text.Encoding.Default)
                Dim Page As String
                Dim posit As Integer
                Page = Reader.ReadToEnd
                Reader.Close()
                myHttpWebResponse.Close()

                ' Success is judged only by whether the response text contains "true" anywhere;
                ' the outcome is recorded as "1" if it does, otherwise "0".
                posit = Page.IndexOf("true")
                If posit < 0 Then
                    lg("0")
                Else
                    lg("1")
                End If
            Catch ex As Exception
                ' Any exception from reading the file, building the request or the HTTP exchange
                ' ends up here and is recorded as "2".
                lg("2")
            End Try
        Else

            Console.WriteLine("")
            Console.WriteLine("Nápověda pro odeslání souboru auto/moto inzerce")
            Console.WriteLine("-----------------------------------------------")
            Console.WriteLine("")
            Console.WriteLine("Za názvem souboru je nutné uvést celou cestu k zip souboru, jméno a heslo pro přístup do portálu.")
            Console.WriteLine("")
            Console.WriteLine("senZip C:\cesta\soubor.zip Jmeno Heslo")
            Console.WriteLine("")
            Console.WriteLine("copyright Vzorová firma a.s.")

        End If

    End Sub


    ''' <summary>
    ''' Writes the single status code to sendZip.txt in the current working directory, replacing any
    ''' earlier content; errors while writing are ignored.
    ''' </summary>
    Private Sub lg(ByVal text As String)
        Try
            Dim fs As Stream = File.Open("sendZip.txt", FileMode.Create)
            Dim s As New StreamWriter(fs, System.Text.Encoding.Default)
            s.WriteLine(text)
            s.Close()
            s.Dispose()

        Catch e As Exception

        End Try

    End Sub

End Module
