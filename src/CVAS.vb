Option Strict On
Option Explicit On
Imports System.Windows.Forms
Module CVAS

Sub Main(ByVal strArgs() As String)

    Try

        Dim sCAB As String
        Dim sArgs As String
        Dim sPath As String
        Dim sAppName As String
        Dim sCalculatedInstallPath As String
        Dim sCalculatedCABFileName As String
        Dim sDeviceFolder As String
        Dim oStreamWriter As System.IO.StreamWriter
        Dim iRandomNumber As Integer

        '// Just close if params are empty (user ran the executable directly)
        sArgs = Join(strArgs, " ")
        ' End stops the process at once, without showing a message.
        If sArgs = "" Then End

        ' An eight-digit random name gives each run its own temp folder.
        iRandomNumber = New Random().Next(10000000, 99999999)
        sCAB = Environment.GetEnvironmentVariable("Temp") & "\CABviaActiveSync\" & iRandomNumber.ToString

        '// try to get the ProgramFiles path from the environment variables - will only work on vista+, FYI...

        '// check if the OS is x64-based and re-direct
        If Environment.GetEnvironmentVariable("ProgramFiles(x86)") = "" Then
            sPath = Environment.GetEnvironmentVariable("ProgramFiles") & "\Microsoft Activesync\"
        Else
            sPath = Environment.GetEnvironmentVariable("ProgramFiles(x86)") & "\Microsoft Activesync\"
        End If

        ' If the Windows Mobile Device Center folder exists, it is used instead of the ActiveSync
        ' folder.
        If System.IO.Directory.Exists(Environment.GetEnvironmentVariable("windir") & "\WindowsMobile\") Then
            sPath = Environment.GetEnvironmentVariable("windir") & "\WindowsMobile\"
        End If

        sAppName = ""
        sDeviceFolder = ""


        '// Create our temp directory somewhere in User Temp dir
        IO.Directory.CreateDirectory(sCAB)

        '// First, we should look for the application name file (i.e. *.000).
        Shell("extract.exe /y /l """ & sCAB & """ """ & sArgs & """ *.000", AppWinStyle.Hide, True)

        '// before trying to process the app name file, we should also pull out the _setup.xml file if it's there.
        Shell("extract.exe /y /l """ & sCAB & """ """ & sArgs & """ _setup.xml", AppWinStyle.Hide, True)

        '// Handle some edge cases here.  This is snagging an app/file name from the 
        '// *.000 file in the cab, which may not exist, but other files in *.XXX format.
        '// So we need to find the file.  We can assume it's always a file with a .000 extension.
        '// We should also handle the case where *.000 doesn't exist at all - ususally provisioning cab files.
        If Not IO.Directory.GetFiles(sCAB, "*.000", IO.SearchOption.AllDirectories).Length = 0 Then

            '// First, we should look for the application name file (i.e. *.000),
            '// but we have to enumerate it since we don't know what the name is.
            For Each sFile As String In IO.Directory.GetFiles(sCAB, "*.000", IO.SearchOption.AllDirectories)

                ' Every match is renamed to toinstall.000, so only one *.000 file is expected;
                ' File.Move does not overwrite an existing target.
                IO.File.Move(sFile, sCAB & "\toinstall.000")

            Next

            '// read the APPNAME file.  the name of the app is stored from byte 100 on,
            '// so here we need to find the null character and reconstruct the app name properly.
            Dim oFileStream As System.IO.FileStream
            oFileStream = New System.IO.FileStream(sCAB & "\toinstall.000", IO.FileMode.Open)
            Dim iFirstByte As Integer
            Dim iSecondByte As Integer
            ' The VB bound is the upper index, so the array is one byte longer than the file and
            ' that last byte stays zero.
            Dim bFileData(CInt(oFileStream.Length)) As Byte
            oFileStream.Position = 0
            oFileStream.Read(bFileData, 0, CInt(oFileStream.Length))
            oFileStream.Close()
            ' The name starts at byte 100 and ends at the first zero byte; for example
            ' "App\0\0Dir\0" from byte 100 gives sAppName = "App".
            For iFirstByte = 100 To bFileData.Length - 1
                If bFileData(iFirstByte) = 0 Then
                    Exit For
                End If
                sAppName = sAppName & Chr(bFileData(iFirstByte))
            Next

            '// Try to figure out the destination directory as well.
            '// dest directories are stored at byte 100+strlen(filename)
            For iSecondByte = (iFirstByte + 1) To bFileData.Length - 1
                ' Leading zero bytes are skipped until some text is collected, and the next zero
                ' ends it, so the same bytes give "Dir".
                If bFileData(iSecondByte) = 0 And sDeviceFolder <> "" Then
                    Exit For
                End If
                If bFileData(iSecondByte) <> 0 Then
                    sDeviceFolder = sDeviceFolder & Chr(bFileData(iSecondByte))
                End If
            Next

            '// sDeviceFolder is something like \Windows\Start Menu\Programs\mediumappname.  as far
            '// as CeAppMgr is concerned, directories are per-cab file in the same dir as the INI file.  meaning that the calculated install path
            '// needs to be relative to the INI file location, not absolute on the device.  that info is in the medium app name, luckily.

            '// first, let's get rid of the fact that WM considers program files and windows the part if CE that matters.
            Dim sInstallBase As String
            If Not sPath.ToLower.Contains("windowsmobile") Then
                sInstallBase = sPath
            Else
                sInstallBase = Application.StartupPath
            End If
            ' For example "C:\Program Files\Microsoft Activesync\" + "\Windows\Start Menu" + " - "
            ' + "App" gives a folder named after both the device folder and the app.
            sCalculatedInstallPath = sInstallBase & sDeviceFolder & " - " & sAppName

            ' The parts come from the CAB, so ".." could climb out of the base; the folder is
            ' created only after this check.
            If Not IsInsideFolder(sInstallBase, sCalculatedInstallPath) Then
                Throw New Exception("The install folder named in the CAB lies outside of " & sInstallBase)
            End If

            '// make the dir
            IO.Directory.CreateDirectory(sCalculatedInstallPath)

        Else

            '// some OEM CABs are odd this way - such as ones applied during provisioning.
            '// in these cases, we have to parse the _setup.xml file.  which is an xml file.
            '// which is pure evil.
            If IO.Directory.GetFiles(sCAB, "_setup.xml").Length = 0 Then
                ' The outer Catch shows the default message of this exception.
                Throw New Exception
            Else

                Dim oDocument As System.Xml.XmlDocument
                oDocument = New System.Xml.XmlDocument
                oDocument.Load(sCAB & "\_setup.xml")

                Try

                    ' A missing node or attribute throws here and leads to the message below.
                    sAppName = oDocument.SelectSingleNode("/wap-provisioningdoc/characteristic[@type='Install']/parm[@name='AppName']").Attributes.GetNamedItem("value").InnerText

                Catch ex As Exception

                    Windows.Forms.MessageBox.Show("Insufficient install information in CAB to install via ActiveSync - this CAB must be launched directly on the device (is it a provisioning CAB?)", "CABviaActiveSync", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Keeps the working directory outside the folder being deleted.
                    My.Computer.FileSystem.CurrentDirectory = Environment.GetEnvironmentVariable("Temp")
                    IO.Directory.Delete(sCAB, True)
                    End

                End Try

                '// make the dir
                sCalculatedInstallPath = sPath & sAppName
                If Not IsInsideFolder(sPath, sCalculatedInstallPath) Then
                    Throw New Exception("The install folder named in the CAB lies outside of " & sPath)
                End If
                IO.Directory.CreateDirectory(sCalculatedInstallPath)
            End If
        End If


        '// copy the file to the install dir
        If sArgs.Contains(IO.Path.DirectorySeparatorChar) Then
            sCalculatedCABFileName = sArgs.Substring(sArgs.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
        Else
            sCalculatedCABFileName = sArgs
        End If
        ' Overwrites any earlier copy, so the same CAB can be installed again.
        IO.File.Copy(sArgs, sCalculatedInstallPath & "\" & sCalculatedCABFileName, True)

        '// write the ini to the file
        oStreamWriter = New System.IO.StreamWriter(sCalculatedInstallPath & "\" & sCalculatedCABFileName.ToLower.Replace(".cab", ".ini"))
        ' The INI file name is the CAB name in lower case with ".cab" replaced by ".ini"; the
        ' ceappmgr call below builds the same name.
        oStreamWriter.WriteLine("[CEAppManager]")
        oStreamWriter.WriteLine("Version = 1.0")
        oStreamWriter.WriteLine("Component = 1")
        oStreamWriter.WriteLine()
        oStreamWriter.WriteLine("[1]")
        '// the passed filename or the friendly name?
        oStreamWriter.WriteLine("Description = " & sAppName)
        oStreamWriter.WriteLine("Uninstall = " & sAppName)
        ' Only the file name is written, so the CAB must sit next to the INI.
        oStreamWriter.WriteLine("CabFiles = " & sCalculatedCABFileName)
        oStreamWriter.Close()

        '// delete the cab folder
        My.Computer.FileSystem.CurrentDirectory = Environment.GetEnvironmentVariable("Temp")
        IO.Directory.Delete(sCAB, True)

        '// execute the install via CEAppMgr
        Shell(sPath & "ceappmgr.exe """ & sCalculatedInstallPath & "\" & sCalculatedCABFileName.ToLower.Replace(".cab", ".ini") & """")

    Catch ex As Exception

        ' Every failure ends here as a message box, and the temp folder is left in place.
        Windows.Forms.MessageBox.Show(ex.Message)

    End Try

End Sub

''' <summary>
''' True only when sCandidate, once ".." and "." are resolved, lies under sBase. The added directory separator
''' stops "C:\AB" from matching base "C:\A".
''' </summary>
Private Function IsInsideFolder(ByVal sBase As String, ByVal sCandidate As String) As Boolean
    Dim sFullBase As String = IO.Path.GetFullPath(sBase).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
    Dim sFullCandidate As String = IO.Path.GetFullPath(sCandidate)
    Return sFullCandidate.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
End Function

End Module
