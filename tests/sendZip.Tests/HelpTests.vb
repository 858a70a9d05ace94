Imports System.IO
Imports Xunit

Public Class HelpTests

    ''' <summary>
    ''' With the test build in tests/sendZip.Tests/bin/Debug/&lt;framework&gt;/, the five .. steps
    ''' climb back to the folder holding src, stubs and tests, which RunSendZip and
    ''' UploadTests.StartStub build their paths from.
    ''' </summary>
    Friend Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))

    ' Runs the built sendZip.exe under mono in workDir, as a user would, and returns what it prints.
    Friend Shared Function RunSendZip(workDir As String, proxy As String, ParamArray args As String()) As String
        Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = workDir, .RedirectStandardOutput = True}
        psi.ArgumentList.Add(Path.Combine(Root, "src", "bin", "Debug", "net48", "sendZip.exe"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        ' Nothing keeps the inherited environment; UploadTests passes the stub server's address
        ' here.
        If proxy IsNot Nothing Then psi.Environment("http_proxy") = proxy
        Using p = Process.Start(psi)
            ' Reading to the end before WaitForExit keeps a full stdout pipe from stalling both
            ' processes.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub WrongArgumentsPrintHelpAndSendNothing()
        Dim dir = Directory.CreateTempSubdirectory().FullName
        Dim existing = Path.Combine(dir, "a.zip")
        File.WriteAllText(existing, "x")
        ' No arguments, a missing zip and an empty password must each print help and leave no
        ' sendZip.txt.
        For Each args As String() In {New String() {}, New String() {Path.Combine(dir, "missing.zip"), "user", "pass"}, New String() {existing, "user", ""}}
            Assert.Contains("Nápověda pro odeslání souboru auto/moto inzerce", RunSendZip(dir, Nothing, args))
            Assert.False(File.Exists(Path.Combine(dir, "sendZip.txt")))
        Next
    End Sub

End Class
