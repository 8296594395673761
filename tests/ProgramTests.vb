' Starts the built Licenciranje.exe with mono as a user would and answers its dialogs with xdotool.
Public Class ProgramTests

    Shared ReadOnly Company As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Drabera d.o.o.")
    Shared ReadOnly Installed As String = Path.Combine(Company, "DrabeRauriranje", "Licenca.license")

    Private Shared Function Start(tool As String, args As String) As Process
        Return Process.Start(New ProcessStartInfo(tool, args) With {.UseShellExecute = False})
    End Function

    Private Shared Sub XDo(args As String)
        Using xdotool = Start("timeout", "30 xdotool " & args)
            xdotool.WaitForExit()
            Assert.Equal(0, xdotool.ExitCode)
        End Using
    End Sub

    ' Answers the program's dialog with xdotool's calls, closes the Greška box where one is
    ' awaited, and expects the program to end by itself.
    Private Shared Sub Use(greska As Boolean, ParamArray calls() As String)
        Dim program = Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licenciranje.exe") & """")
        Try
            ' Keys sent in calls of their own go through XTEST to the focused window.
            XDo("search --sync --name Molimo windowfocus --sync")
            Array.ForEach(calls, AddressOf XDo)
            If greska Then
                XDo("search --sync --name ^Gre windowfocus --sync")
                XDo("key Return")
            End If
            Assert.True(program.WaitForExit(30000))
        Finally
            If Not program.HasExited Then program.Kill()
        End Try
    End Sub

    Private Shared Function Licence() As String
        Dim name = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".license")
        File.WriteAllText(name, "licenca")
        File.SetAttributes(name, FileAttributes.ReadOnly)
        Return name
    End Function

    <Fact>
    Public Sub InstallCopiesTheLicenceIntoTheSharedFolder()
        Directory.CreateDirectory(Path.GetDirectoryName(Installed))
        Try
            ' Mono has no file ACLs, so the grant after the copy ends in the Greška box.
            Use(True, "type " & Licence(), "key Return")
            Assert.Equal("licenca", File.ReadAllText(Installed))
            Assert.Equal(FileAttributes.Normal, File.GetAttributes(Installed))
        Finally
            Directory.Delete(Company, True)
        End Try
    End Sub

    <Fact>
    Public Sub FailureIsReportedInTheGreskaBox()
        If Directory.Exists(Company) Then Directory.Delete(Company, True)
        Use(True, "type " & Licence(), "key Return")
        Assert.False(Directory.Exists(Company))
    End Sub

    <Fact>
    Public Sub CancelCopiesNothing()
        Directory.CreateDirectory(Path.GetDirectoryName(Installed))
        Try
            Use(False, "key Escape")
            Assert.False(File.Exists(Installed))
        Finally
            Directory.Delete(Company, True)
        End Try
    End Sub

End Class
