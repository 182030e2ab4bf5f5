''' <summary>
''' ValdaZa runs as its own process, as its users run it: in a test host the command line holds
''' the host's own arguments, which the loader would take as a profile section.
''' </summary>
<Collection("SQL")>
Public Class LoaderTests

    Private ReadOnly Db As SqlStandIn
    ''' <summary>
    ''' Each test gets its own randomly named folder for the INI, the bin tree and the copied
    ''' runtime.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private ReadOnly BinDir As String

    Public Sub New(ByVal pDb As SqlStandIn)
        Db = pDb
        ' The bin folder is named after the connection string's server value plus "_Mellafen"; for
        ' server=host,1433 it is bin/host,1433_Mellafen under Dir.
        BinDir = IO.Path.Combine(Dir, "bin", Text.RegularExpressions.Regex.Match(Db.CNN, "server=([^;]*)").Groups(1).Value & "_Mellafen")
        ' The PRODUCTION and TEST rows carry different bytes, so the environment test can tell
        ' from the fetched file's content which row the loader chose.
        Db.Seed("DELETE FROM Programs; INSERT INTO Programs VALUES ('PRODUCTION', 'ValdaZa', 'ACTIVE', @p0, @p1), ('TEST', 'ValdaZa', 'ACTIVE', @p0, @p2)",
                Now, New Byte() {1, 2, 3}, New Byte() {4, 5, 6, 7})
    End Sub

    ''' <summary>
    ''' Lines in pMore come after the MELLAFEN section, so they can add keys to it or open new
    ''' sections such as [PROFILE].
    ''' </summary>
    Private Sub WriteIni(ByVal pUser As String, ByVal pGetLatest As String, ParamArray pMore() As String)
        IO.File.WriteAllLines(IO.Path.Combine(Dir, "Mellafen.ini"), New String() {"[MELLAFEN]", "CNN=" & Db.CNN, "LOCALBIN=" & Dir & "/bin/",
                              "LASTUSER=" & pUser, "GETLATEST=" & pGetLatest, "MULTISESSION=YES"}.Concat(pMore))
    End Sub

    ''' <summary>
    ''' Runs a copy of the loader beside the test's Mellafen.ini until pDone holds, then ends it.
    ''' Mono names a process after its runtime binary, so the loader runs through a copy of it
    ''' named ValdaZa, which the loader's single-instance check counts.
    ''' </summary>
    Private Function RunLoader(ByVal pDone As Func(Of Boolean), ParamArray pArgs() As String) As Boolean
        Dim lRuntime As String = IO.Path.Combine(Dir, "ValdaZa")
        If Not IO.File.Exists(lRuntime) Then
            ' The System assemblies, the loader and BrariTor.dll are copied beside the runtime
            ' copy so the loader resolves them from Dir.
            For Each lFile As String In IO.Directory.GetFiles(SqlStandIn.Here(""), "System.*.dll").Concat({SqlStandIn.Here("ValdaZa.exe"), SqlStandIn.Here("BrariTor.dll")})
                IO.File.Copy(lFile, IO.Path.Combine(Dir, IO.Path.GetFileName(lFile)))
            Next
            ' readlink -f follows any symlinks from the mono command to the real binary, which is
            ' what gets copied.
            IO.File.Copy(Shell("sh", "-c ""readlink -f $(command -v mono)""").Trim(), lRuntime)
        End If
        ' pArgs are joined with spaces and not quoted, so each argument must be free of spaces.
        Dim lInfo As New ProcessStartInfo(lRuntime, """" & IO.Path.Combine(Dir, "ValdaZa.exe") & """ " & String.Join(" ", pArgs)) With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets the loader's paths match files whatever their letter case or
        ' separators.
        lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Using lLoader As Process = Process.Start(lInfo)
            Try
                ' Polls pDone every 100 ms, 300 times, about 30 seconds; the Finally kills the
                ' loader whether or not pDone held, so no loader outlives its test.
                For lTry As Integer = 1 To 300
                    If pDone() Then Return True
                    Threading.Thread.Sleep(100)
                Next
                Return False
            Finally
                lLoader.Kill()
                lLoader.WaitForExit()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub Start_ConnectsAndLoadsNavigator()
        WriteIni("NOBODY", "NO")
        IO.Directory.CreateDirectory(BinDir)
        IO.File.Copy(SqlStandIn.Here("SMXNAV.dll"), IO.Path.Combine(BinDir, "SMXNAV.DLL"))
        ' The navigator counts as loaded once xwininfo lists a window with its title anywhere in
        ' the display's tree.
        Assert.True(RunLoader(Function() Shell("xwininfo", "-root -tree").Contains("""Mellafen Clinical Navigator""")))
    End Sub

    ''' <summary>
    ''' Without MULTISESSION a second loader beside the same INI shows its message box (captioned
    ''' ValdaZa, with OK) while the first keeps the only navigator.
    ''' </summary>
    <Fact>
    Public Sub SecondLoader_WithoutMultiSession_SaysAlreadyRunning()
        Dim lNavigators As Func(Of Integer) = Function() Shell("xwininfo", "-root -tree").Split(CChar(vbLf)).Count(Function(w) w.Contains("""Mellafen Clinical Navigator"""))
        Dim lSaid As Boolean
        WriteIni("NOBODY", "NO", "MULTISESSION=NO")
        IO.Directory.CreateDirectory(BinDir)
        IO.File.Copy(SqlStandIn.Here("SMXNAV.dll"), IO.Path.Combine(BinDir, "SMXNAV.DLL"))
        Assert.True(RunLoader(Function()
                                  ' The second loader starts only after the first shows exactly
                                  ' one navigator. lSaid holds only if the second shows its box
                                  ' and the count stays at one. Returning True ends the first
                                  ' loader whatever lSaid is, so lSaid is checked separately.
                                  If lNavigators() <> 1 Then Return False
                                  lSaid = RunLoader(Function()
                                                        Dim lTree As String = Shell("xwininfo", "-root -tree")
                                                        Return lTree.Contains("""ValdaZa"": ()") AndAlso lTree.Contains("""OK"": ()")
                                                    End Function) AndAlso lNavigators() = 1
                                  Return True
                              End Function))
        Assert.True(lSaid)
    End Sub

    <Fact>
    Public Sub ProfileArgument_IsCopiedIntoMellafenAndSaved()
        Dim lIni As New clsIni
        ' The PROFILE section brings its own CNN and GETLATEST=NO, while the MELLAFEN section
        ' starts with GETLATEST=YES and WAN=OLD.
        WriteIni("NOBODY", "YES", "WAN=OLD", "[PROFILE]", "CNN=" & Db.CNN & "app=profile;", "GETLATEST=NO")
        ' BinDir appearing means the loader has got past copying and saving the profile.
        Assert.True(RunLoader(Function() IO.Directory.Exists(BinDir), "PROFILE"))
        lIni.LoadFile(IO.Path.Combine(Dir, "Mellafen.ini"), False)
        Assert.Equal(Db.CNN & "app=profile;", lIni.Find("MELLAFEN", "CNN", "", False))
        ' An empty string rather than "x" shows WAN is still present in MELLAFEN but with its
        ' value cleared.
        Assert.Equal("", lIni.Find("MELLAFEN", "WAN", "x", False))
        Assert.Equal("NO", lIni.Find("MELLAFEN", "GETLATEST", "", False))
    End Sub

    <Fact>
    Public Sub ServerDetails_ReadsServerAndDatabase()
        ' Keys may come in any order, and the server value keeps its port.
        ValdaZa.modMain.ServerDetails_Initialize("uid=sa;database=Nav;server=host,1433;pwd=x;")
        Assert.Equal("host,1433", ValdaZa.modMain.gServer)
        Assert.Equal("Nav", ValdaZa.modMain.gDatabase)
        ' Without a trailing semicolon the last value is still read whole.
        ValdaZa.modMain.ServerDetails_Initialize("database=Nav;server=host")
        Assert.Equal("host", ValdaZa.modMain.gServer)
    End Sub

    ''' <summary>
    ''' The environment is seen in which stored program the loader fetches, whole, as ValdaZa.NEW.
    ''' </summary>
    <Theory>
    <InlineData("TEST", New Byte() {4, 5, 6, 7})>
    <InlineData("*DEFAULT", New Byte() {1, 2, 3})>
    <InlineData(Nothing, New Byte() {1, 2, 3})>
    Public Sub Environment_IsUsersBinPathElseProduction(ByVal pBinPath As String, ByVal pProgram As Byte())
        Dim lNew As String = IO.Path.Combine(Dir, "ValdaZa.NEW")
        ' When pBinPath is Nothing the WHERE clause inserts no row, so user ENV doesn't exist;
        ' that case and "*DEFAULT" both lead to the PRODUCTION bytes.
        Db.Seed("DELETE FROM SecUser; INSERT INTO SecUser (UserID, BinPath) SELECT 'ENV', @p0 WHERE @p0 IS NOT NULL", pBinPath)
        WriteIni("ENV", "YES")
        ' The whole file is compared, so a copy that is only partly written doesn't pass yet and
        ' polling goes on.
        Assert.True(RunLoader(Function() IO.File.Exists(lNew) AndAlso IO.File.ReadAllBytes(lNew).SequenceEqual(pProgram)))
    End Sub

    ''' <summary>
    ''' ReadToEnd returns only once the command closes its output, giving all of it.
    ''' </summary>
    Private Shared Function Shell(ByVal pFile As String, ByVal pArgs As String) As String
        Using lRun As Process = Process.Start(New ProcessStartInfo(pFile, pArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return lRun.StandardOutput.ReadToEnd()
        End Using
    End Function

End Class
