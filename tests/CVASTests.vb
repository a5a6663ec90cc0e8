' Starts the built CABviaActiveSync.exe under mono, as Explorer starts it on a CAB, each test with
' its own Temp and ProgramFiles folders. Message boxes are closed with xdotool (run under Xvfb).
Public Class CVASTests
    Implements IDisposable

    ''' <summary>
    ''' FindRoot climbs from the test assembly's folder to the first ancestor that holds a stubs
    ''' folder; the program path and every stub copy are taken from that root.
    ''' </summary>
    Private Shared ReadOnly sRoot As String = FindRoot(AppContext.BaseDirectory)
#If DEBUG Then
    ''' <summary>
    ''' Debug and Release test builds each look in the matching build output under src, so the
    ''' program must be built in the same configuration as the tests.
    ''' </summary>
    Private Shared ReadOnly sExe As String = Path.Combine(sRoot, "src", "bin", "Debug", "net48", "CABviaActiveSync.exe")
#Else
    Private Shared ReadOnly sExe As String = Path.Combine(sRoot, "src", "bin", "Release", "net48", "CABviaActiveSync.exe")
#End If
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own uniquely named folder
    ''' and shares no Temp, ProgramFiles or installed files with another.
    ''' </summary>
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "cvas-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sTemp As String = Path.Combine(sDir, "tmp")
    Private ReadOnly sActiveSync As String = Path.Combine(sDir, "pf", "Microsoft Activesync")
    ''' <summary>
    ''' Variables set for every run of the program; tests add ProgramFiles(x86) or windir here
    ''' before calling RunProgram to change where the program should install.
    ''' </summary>
    Private ReadOnly oEnv As New Dictionary(Of String, String)

    ''' <summary>
    ''' By default the stub ceappmgr.exe sits in ProgramFiles\Microsoft Activesync, so a test that
    ''' wants another location has to delete it first.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sTemp)
        PutCeAppMgr(sActiveSync)
        oEnv("Temp") = sTemp
        oEnv("ProgramFiles") = Path.Combine(sDir, "pf")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sDir, True)
    End Sub

    Private Shared Function FindRoot(sFrom As String) As String
        Do Until Directory.Exists(Path.Combine(sFrom, "stubs"))
            ' The trailing slash is trimmed because GetDirectoryName would otherwise return the
            ' same folder and the loop would not climb; only '/' is trimmed, so Unix paths are
            ' assumed.
            sFrom = Path.GetDirectoryName(sFrom.TrimEnd("/"c))
        Loop
        Return sFrom
    End Function

    Private Shared Sub PutCeAppMgr(sFolder As String)
        Directory.CreateDirectory(sFolder)
        ' File.Copy does not overwrite, so a given folder can be stocked only once per test.
        File.Copy(Path.Combine(sRoot, "stubs", "ceappmgr.exe"), Path.Combine(sFolder, "ceappmgr.exe"))
    End Sub

    ' A CAB named sName in its own folder under the test's, made with gcab from (file name, content) pairs.
    Private Function MakeCab(sName As String, ParamArray aFiles() As String) As String
        ' Each CAB gets its own source folder, so two CABs in one test can both contain a file
        ' such as _setup.xml.
        Dim sSource As String = Path.Combine(sDir, "src-" & sName)
        Directory.CreateDirectory(sSource)
        ' gcab -c creates the archive and -n stores bare file names without their folders; aFiles
        ' must hold name and content pairs, since an odd count reads past the end.
        Dim oArgs As New List(Of String) From {"-c", "-n", Path.Combine(sDir, sName)}
        For i As Integer = 0 To aFiles.Length - 1 Step 2
            File.WriteAllText(Path.Combine(sSource, aFiles(i)), aFiles(i + 1))
            oArgs.Add(Path.Combine(sSource, aFiles(i)))
        Next
        Assert.Equal(0, Start("gcab", oArgs.ToArray()).Code)
        Return Path.Combine(sDir, sName)
    End Function

    Private Shared Function AppNameFile(sDeviceFolder As String) As String
        ' Returns 100 'x' characters, then the app name followed by two nulls, then the device
        ' folder followed by one null; with "\Windows\Start Menu", the tests expect the install
        ' folder Windows\Start Menu - My App.
        Return New String("x"c, 100) & "My App" & vbNullChar & vbNullChar & sDeviceFolder & vbNullChar
    End Function

    Private Shared Function SetupXml(sParm As String) As String
        Return "<wap-provisioningdoc><characteristic type=""Install"">" & sParm & "</characteristic></wap-provisioningdoc>"
    End Function

    Private Shared Function Start(sFile As String, aArgs() As String, Optional oEnv As Dictionary(Of String, String) = Nothing) As (Code As Integer, Output As String)
        ' Both pipes are read asynchronously before waiting, so a child that fills one pipe cannot
        ' stall while the test waits for it to exit.
        Dim oInfo As New ProcessStartInfo(sFile) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each sArg As String In aArgs
            oInfo.ArgumentList.Add(sArg)
        Next
        ' Without oEnv, as for gcab, timeout and xdotool, the test's own environment passes
        ' through unchanged.
        If oEnv IsNot Nothing Then
            For Each sName As String In {"Temp", "ProgramFiles", "ProgramFiles(x86)", "windir"}
                ' The inherited Windows-style variables are removed so that only the values a test
                ' sets in oEnv can reach the program.
                oInfo.Environment.Remove(sName)
            Next
            For Each oPair In oEnv
                oInfo.Environment(oPair.Key) = oPair.Value
            Next
            ' MONO_IOMAP=all lets mono resolve backslash paths and mismatched letter case on Unix;
            ' putting stubs first in PATH makes the program find the stub tools.
            oInfo.Environment("MONO_IOMAP") = "all"
            oInfo.Environment("PATH") = Path.Combine(sRoot, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        End If
        Using oProcess As Process = Process.Start(oInfo)
            Dim oOutput = oProcess.StandardOutput.ReadToEndAsync()
            Dim oError = oProcess.StandardError.ReadToEndAsync()
            If Not oProcess.WaitForExit(30000) Then
                ' After 30 seconds the whole process tree is killed and the test fails.
                oProcess.Kill(True)
                Assert.Fail(sFile & " did not end")
            End If
            ' Output is stdout followed by stderr; the reads finish once the process closes its
            ' pipes.
            Return (oProcess.ExitCode, oOutput.Result & oError.Result)
        End Using
    End Function

    ' Runs the program on the words given, and presses OK on the box that it must show when bBox is set.
    Private Function RunProgram(bBox As Boolean, sExePath As String, ParamArray aWords() As String) As (Code As Integer, Output As String)
        ' The program runs on a worker task so the box can be answered while it waits. Each word
        ' becomes a separate argument, which lets a test split one path across two words.
        Dim oRun = Task.Run(Function() Start("mono", {sExePath}.Concat(aWords).ToArray(), oEnv))
        If bBox Then
            ' timeout bounds the wait at 20 seconds; xdotool waits for a visible window named
            ' exactly OK, focuses it and presses Return. If no box appears, the nonzero exit fails
            ' the test.
            Assert.Equal(0, Start("timeout", {"20", "xdotool", "search", "--sync", "--onlyvisible", "--name", "^OK$", "windowfocus", "--sync", "key", "Return"}).Code)
        End If
        Return oRun.Result
    End Function

    Private Function WorkFolders() As String()
        ' GetDirectories throws if Temp\CABviaActiveSync itself is missing, so an empty result
        ' also shows that the program kept that folder.
        Return Directory.GetDirectories(Path.Combine(sTemp, "CABviaActiveSync"))
    End Function

    Private Sub AssertInstalled(sFolder As String, sCab As String, sApp As String, oResult As (Code As Integer, Output As String))
        ' The ini name is the CAB name in lower case with .cab replaced, for example MyApp.CAB
        ' becomes myapp.ini.
        Dim sName As String = Path.GetFileName(sCab)
        Assert.Equal(0, oResult.Code)
        Assert.Equal(File.ReadAllBytes(sCab), File.ReadAllBytes(Path.Combine(sFolder, sName)))
        Assert.Equal({"[CEAppManager]", "Version = 1.0", "Component = 1", "", "[1]", "Description = " & sApp, "Uninstall = " & sApp, "CabFiles = " & sName},
                     File.ReadAllLines(Path.Combine(sFolder, sName.ToLower().Replace(".cab", ".ini"))))
        Assert.Empty(WorkFolders())
        Assert.Contains("ceappmgr: would install " & sApp & " from " & sName, oResult.Output)
    End Sub

    ' The program shows its box, ends once OK is pressed, and installs nothing.
    Private Sub AssertRefused(sCab As String)
        Assert.Equal(0, RunProgram(True, sExe, sCab).Code)
        ' Only the stub itself in the ActiveSync folder means nothing was copied there.
        Assert.Equal({"ceappmgr.exe"}, Directory.GetFileSystemEntries(sActiveSync).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub NoArgument_EndsAtOnceAndMakesNothing()
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal(0, RunProgram(False, sExe).Code)
        ' With no CAB given, the program must exit within 10 seconds and leave Temp completely
        ' empty, without even its work folder.
        Assert.True(oWatch.Elapsed.TotalSeconds < 10)
        Assert.Empty(Directory.GetFileSystemEntries(sTemp))
    End Sub

    <Fact>
    Public Sub AppCab_InstallsUnderTheDeviceFolderAndAgainOverAnEarlierCopy()
        Dim sCab As String = MakeCab("MyApp.CAB", "MYAPP.000", AppNameFile("\Windows\Start Menu"), "readme.txt", "hello")
        Dim sFolder As String = Path.Combine(sActiveSync, "Windows", "Start Menu - My App")
        AssertInstalled(sFolder, sCab, "My App", RunProgram(False, sExe, sCab))
        ' Different content is written first so that the byte comparison proves the second run
        ' replaced the earlier copy.
        File.WriteAllText(Path.Combine(sFolder, "MyApp.CAB"), "an earlier copy")
        AssertInstalled(sFolder, sCab, "My App", RunProgram(False, sExe, sCab))
    End Sub

    <Fact>
    Public Sub SetupXml_InstallsUnderTheAppNameInProgramFilesX86()
        Dim sCab As String = MakeCab("xml.cab", "_setup.xml", SetupXml("<parm name=""AppName"" value=""Xml App""/>"), "readme.txt", "hello")
        oEnv("ProgramFiles(x86)") = Path.Combine(sDir, "pf86")
        PutCeAppMgr(Path.Combine(sDir, "pf86", "Microsoft Activesync"))
        AssertInstalled(Path.Combine(sDir, "pf86", "Microsoft Activesync", "Xml App"), sCab, "Xml App", RunProgram(False, sExe, sCab))
    End Sub

    <Fact>
    Public Sub DeviceCenter_StartsItsCeAppMgrAndInstallsBesideTheProgramOrInWindowsMobile()
        Dim sApp As String = Path.Combine(sDir, "app")
        Directory.CreateDirectory(sApp)
        For Each sFile As String In {"CABviaActiveSync.exe", "CABviaActiveSync.exe.config"}
            File.Copy(Path.Combine(Path.GetDirectoryName(sExe), sFile), Path.Combine(sApp, sFile))
        Next
        ' With the stub gone from ProgramFiles and present only under windir\WindowsMobile, the
        ' app-name CAB is expected beside the copied program, and the setup-xml CAB under
        ' WindowsMobile.
        File.Delete(Path.Combine(sActiveSync, "ceappmgr.exe"))
        oEnv("windir") = Path.Combine(sDir, "win")
        PutCeAppMgr(Path.Combine(sDir, "win", "WindowsMobile"))
        Dim sCab As String = MakeCab("app.cab", "MYAPP.000", AppNameFile("\Windows\Start Menu"))
        AssertInstalled(Path.Combine(sApp, "Windows", "Start Menu - My App"), sCab, "My App", RunProgram(False, Path.Combine(sApp, "CABviaActiveSync.exe"), sCab))
        sCab = MakeCab("xml.cab", "_setup.xml", SetupXml("<parm name=""AppName"" value=""Xml App""/>"))
        AssertInstalled(Path.Combine(sDir, "win", "WindowsMobile", "Xml App"), sCab, "Xml App", RunProgram(False, Path.Combine(sApp, "CABviaActiveSync.exe"), sCab))
    End Sub

    <Fact>
    Public Sub ProvisioningCab_ShowsTheBoxThenRemovesTheWorkFolder()
        ' A parm other than AppName gives the program no app name to install under.
        Dim sCab As String = MakeCab("prov.cab", "_setup.xml", SetupXml("<parm name=""Other"" value=""x""/>"))
        AssertRefused(sCab)
        Assert.Empty(WorkFolders())
    End Sub

    <Fact>
    Public Sub NothingToRead_ShowsTheBoxAndKeepsTheWorkFolder()
        Dim sCab As String = MakeCab("data.cab", "readme.txt", "hello")
        AssertRefused(sCab)
        Assert.Single(WorkFolders())
    End Sub

    <Fact>
    Public Sub FolderThatClimbsOut_ShowsTheBoxAndMakesNoFolder()
        For Each sCab As String In {MakeCab("esc.cab", "ESC.000", AppNameFile("\..\..\Escape")),
                                    MakeCab("escxml.cab", "_setup.xml", SetupXml("<parm name=""AppName"" value=""..\..\Escape""/>"))}
            AssertRefused(sCab)
        Next
        ' Searches the whole test folder, so no directory named after the escaping path may exist
        ' anywhere, not only outside.
        Assert.Empty(Directory.GetDirectories(sDir, "*Escape*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub ArgumentWords_AreJoinedAndTheCabNameIsCutAtTheLastSeparator()
        Dim sCab As String = MakeCab("app.cab", "MYAPP.000", AppNameFile("\Windows\Start Menu"))
        Dim sSpaced As String = Path.Combine(sDir, "my cabs")
        Directory.CreateDirectory(sSpaced)
        File.Move(sCab, Path.Combine(sSpaced, "app.cab"))
        sCab = Path.Combine(sSpaced, "app.cab")
        ' The path is split at its space into two words; the program must rejoin them with a space
        ' and take app.cab after the last '/'.
        AssertInstalled(Path.Combine(sActiveSync, "Windows", "Start Menu - My App"), sCab, "My App", RunProgram(False, sExe, Path.Combine(sDir, "my"), "cabs/app.cab"))
    End Sub
End Class
