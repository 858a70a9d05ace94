Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class UploadTests

    ''' <summary>
    ''' Port 0 lets the OS pick an unused port, read back from the endpoint and released again.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ' Starts the built upload server stub for the account karel/tajne, saving into folder.
    Private Shared Function StartStub(port As Integer, folder As String) As Process
        Dim psi As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        ' Arguments follow the stub's order: port, user, password, folder.
        For Each a In {Path.Combine(HelpTests.Root, "stubs", "UploadServer", "bin", "Debug", "net10.0", "UploadServer.dll"), port.ToString(), "karel", "tajne", folder}
            psi.ArgumentList.Add(a)
        Next
        Dim p = Process.Start(psi)
        ' The stub prints one line once listening, so waiting for it keeps the test from posting
        ' too early.
        p.StandardOutput.ReadLine()
        Return p
    End Function

    ''' <summary>
    ''' Returns the trimmed sendZip.txt that sendZip leaves in dir, a fresh temp folder unless
    ''' given.
    ''' </summary>
    Private Shared Function Upload(proxyPort As Integer, zip As String, password As String, Optional dir As String = Nothing) As String
        If dir Is Nothing Then dir = Directory.CreateTempSubdirectory().FullName
        HelpTests.RunSendZip(dir, "http://127.0.0.1:" & proxyPort, zip, "karel", password)
        Return File.ReadAllText(Path.Combine(dir, "sendZip.txt")).Trim()
    End Function

    <Fact>
    Public Sub UploadSendsTheZipIntactAndWrites1()
        Dim dir = Directory.CreateTempSubdirectory().FullName
        Dim zip = Path.Combine(dir, "cars.zip")
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            ' Stored entries of bytes 0 to 255 put every byte value in the post, so the check
            ' below proves the stub's Latin-1 reading returns the zip byte for byte.
            For Each name In {"a.bin", "b.bin"}
                Using s = archive.CreateEntry(name, CompressionLevel.NoCompression).Open()
                    s.Write(Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray(), 0, 256)
                End Using
            Next
        End Using
        Dim saved = Directory.CreateTempSubdirectory().FullName
        Dim port = FreePort()
        Dim stub = StartStub(port, saved)
        Try
            Assert.Equal("1", Upload(port, zip, "tajne"))
            Assert.Equal(File.ReadAllBytes(zip), File.ReadAllBytes(Path.Combine(saved, "cars.zip")))
        Finally
            ' Killing in Finally stops the endless stub loop outliving a failed assert.
            stub.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordWrites0AndNoServerWrites2()
        Dim dir = Directory.CreateTempSubdirectory().FullName
        Dim zip = Path.Combine(dir, "cars.zip")
        ' An archive with no entries is still a valid zip for the stub's check.
        ZipFile.Open(zip, ZipArchiveMode.Create).Dispose()
        Dim port = FreePort()
        Dim stub = StartStub(port, dir)
        Try
            Assert.Equal("1", Upload(port, zip, "tajne", dir))
            Assert.Equal("0", Upload(port, zip, "spatne", dir))
        Finally
            stub.Kill()
        End Try
        ' The stub is gone and the new port has no listener, so sendZip cannot connect and writes
        ' 2.
        Assert.Equal("2", Upload(FreePort(), zip, "tajne", dir))
    End Sub

End Class
