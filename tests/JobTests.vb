''' <summary>
''' Each test runs the stand-in host of stubs/ on the built script in a folder of its own, as the
''' README's start command does, feeds it commands and reads what it prints and the files it leaves.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The tests' own build folder. The constructor copies the host, the script dll and
    ''' scripts/spoilerpos.ini from here.
    ''' </summary>
    Private ReadOnly built As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A new temp folder for each test instance, and xUnit makes one instance per test, so ini
    ''' files written by one test never reach another.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "spoiler-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The host's LANG, when a test sets one.</summary>
    Private lang As String

    ''' <summary>
    ''' File.Copy throws if any of the three files is missing from the build output, so the test
    ''' fails before it starts the host.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "scripts"))
        For Each file As String In {"ScriptHost.exe", "extremeSpoilerAdder.dll", "scripts/spoilerpos.ini"}
            IO.File.Copy(Path.Combine(built, file), Path.Combine(folder, file))
        Next
    End Sub

    Private ReadOnly Property SpoilerPos As String
        Get
            Return Path.Combine(folder, "scripts", "spoilerpos.ini")
        End Get
    End Property

    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(folder, "scripts", "extremeSpoilerAdder.ini")
        End Get
    End Property

    ''' <summary>Runs the host on the commands and returns the screen it prints after each, in order.</summary>
    Private Function Run(ParamArray commands As String()) As String()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(folder, "ScriptHost.exe") & """ """ & Path.Combine(folder, "extremeSpoilerAdder.dll") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets mono ignore case and path separator differences when the script
        ' opens its files.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        If lang IsNot Nothing Then start.EnvironmentVariables("LANG") = lang
        Using host As Process = Process.Start(start)
            ' All commands are written at once and stdin is closed, so the host's ReadLine returns
            ' Nothing after the last one and the host exits. Without the Close, ReadToEnd would
            ' never return.
            host.StandardInput.Write(String.Join(vbLf, commands) & vbLf)
            host.StandardInput.Close()
            Dim output As String = host.StandardOutput.ReadToEnd()
            host.WaitForExit()
            ' The host echoes "> " before each command, so splitting on it gives one screen per
            ' command. In Run("enter Roadster", "F5", "D1"), screens(2) is what D1 left.
            Return output.Split({"> "}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>The offset x, y, z of the spoiler on a screen, to four places.</summary>
    Private Function Offset(ByVal screen As String) As Double()
        ' The first object line on the screen is used. Rounding to four places makes the sum of
        ' three 0.001 steps compare equal to 0.003.
        Dim found = Text.RegularExpressions.Regex.Match(screen, "object: .* at (\S+), (\S+), (\S+),")
        Return Enumerable.Range(1, 3).Select(Function(i) Math.Round(Double.Parse(found.Groups(i).Value, Globalization.CultureInfo.InvariantCulture), 4)).ToArray()
    End Function

    <Fact>
    Public Sub Load_SeedsMissingEntriesAndKeepsTheUsersOwn()
        ' A user file with only a changed coupe menu key and z step. The script must add the other
        ' entries and keep these two values.
        IO.File.WriteAllText(SettingsFile, "[spoiler adder V1.0]" & vbLf & "MenuCoupeKey=F7" & vbLf & "spoiler_zmovements=0.01" & vbLf)
        ' F5 is no longer the coupe key, so screens(1) shows no menu and F7 opens it. One held
        ' tick of NumPad9 then raises z by the user's 0.01.
        Dim screens = Run("enter Roadster", "F5", "F7", "D1", "hold NumPad9 1")
        Assert.DoesNotContain("Extreme Spoiler Adder V1", screens(1))
        Assert.Contains("Extreme Spoiler Adder V1", screens(2))
        Assert.Contains("object: sp1 attached to Roadster at 0, 0, 0.01,", screens(4))
        Dim saved As String = IO.File.ReadAllText(SettingsFile)
        For Each entry As String In {"Version=1.0", "spoiler_zmovements=0.01", "spoiler_ymovements=0.001", "SaveSatingsKey=NumPad5", "MenuCoupeKey=F7",
                                     "MenuHatchBackKey=F6", "SpoilerDeleteKey=M", "SpoilerMoveUpKey=NumPad9", "SpoilerMoveDownKey=NumPad7",
                                     "SpoilerMoveForwardKey=NumPad3", "SpoilerMoveBackKey=NumPad1", "[spoiler add keys]", "Spoiler1Key=D1", "Spoiler10Key=D0"}
            Assert.Contains(entry, saved)
        Next
    End Sub

    <Fact>
    Public Sub CoupeMenu_OpensOverTheHatchbackMenuAndClosesOnItsKey()
        ' F6 opens the hatchback menu, F5 replaces it with the coupe menu, and a second F5 closes
        ' it, so nothing is drawn.
        Dim screens = Run("F6", "F5", "F5")
        Assert.Contains("drawn: Extreme Spoiler Adder V1", screens(1))
        Assert.DoesNotContain("HatchBack", screens(1))
        Assert.DoesNotContain("drawn:", screens(2))
    End Sub

    <Fact>
    Public Sub HatchbackMenu_OpensOverTheCoupeMenuAndClosesOnItsKey()
        Dim screens = Run("F5", "F6", "F6")
        Assert.Contains("drawn: Extreme HatchBack Spoiler Adder V1", screens(1))
        Assert.DoesNotContain("drawn: Extreme Spoiler Adder V1", screens(1))
        Assert.DoesNotContain("drawn:", screens(2))
    End Sub

    <Fact>
    Public Sub CoupeSpoiler_IsMadeOnTheCarAndReplacesTheLastOne()
        ' D3 makes sp3 at a zero offset with collision off. D1 must then delete it, leaving only
        ' sp1.
        Dim screens = Run("enter Roadster", "F5", "D3", "D1")
        Assert.Contains("object: sp3 attached to Roadster at 0, 0, 0, collision off", screens(2))
        Assert.Contains("object: sp1 attached to Roadster", screens(3))
        Assert.DoesNotContain("sp3", screens(3))
    End Sub

    <Fact>
    Public Sub HatchbackSpoiler_IsMadeOnTheCar()
        ' D0 is spoiler 10, which gives the model hsp10 in the hatchback menu.
        Dim screens = Run("enter Roadster", "F6", "D0")
        Assert.Contains("object: hsp10 attached to Roadster at 0, 0, 0, collision off", screens(2))
    End Sub

    <Fact>
    Public Sub Move_EachHeldKeyStepsOncePerTickWhateverTheOtherCarsLines()
        ' Lines for other cars must not pin the spoiler, so each held tick steps by the default
        ' 0.001. That gives 3 up to z 0.003, 1 down to 0.002, 2 forward to y 0.002 and 1 back to
        ' 0.001.
        IO.File.WriteAllText(SpoilerPos, "CoupeA,0,-2.1,0.45" & vbLf & "HatchB,0,-1.8,0.6" & vbLf)
        Dim screens = Run("enter Roadster", "F5", "D1", "hold NumPad9 3", "hold NumPad7 1", "hold NumPad3 2", "hold NumPad1 1")
        Assert.Equal({0, 0, 0.003}, Offset(screens(3)))
        Assert.Equal({0, 0, 0.002}, Offset(screens(4)))
        Assert.Equal({0, 0.002, 0.002}, Offset(screens(5)))
        Assert.Equal({0, 0.001, 0.002}, Offset(screens(6)))
    End Sub

    <Fact>
    Public Sub Pin_ALineNamingTheCarAttachesTheSpoilerAtItsOffsetWhateverTheCulture()
        ' German locales write decimals with a comma, yet 0.1 must still be read from the file and
        ' shown as 0.1.
        lang = "de_DE.UTF-8"
        IO.File.WriteAllText(SpoilerPos, "Roadster,0.1,-1.5,0.4" & vbLf)
        Dim screens = Run("enter Roadster", "F5", "D2")
        Assert.Contains("object: sp2 attached to Roadster at 0.1, -1.5, 0.4,", screens(2))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheSpoilerAndMovingStops()
        ' After M no object is left, the held NumPad9 ticks move nothing, and D2 then starts at
        ' zero.
        Dim screens = Run("enter Roadster", "F5", "D1", "M", "hold NumPad9 2", "D2")
        Assert.DoesNotContain("object:", screens(3))
        Assert.DoesNotContain("object:", screens(4))
        Assert.Contains("object: sp2 attached to Roadster at 0, 0, 0,", screens(5))
    End Sub

    <Fact>
    Public Sub Save_WritesTheOffsetToSpoilerPosWhereTheNextRunPinsIt()
        lang = "de_DE.UTF-8"
        ' NumPad5 saves in the coupe menu. After F6 switches to the hatchback menu, the message
        ' ends with "for HackBack".
        Dim screens = Run("enter Roadster", "F5", "D1", "hold NumPad3 1", "NumPad5", "F6", "NumPad5")
        Assert.Contains("message: Settings saved" & Environment.NewLine, screens(4))
        Assert.Contains("message: Settings saved for HackBack", screens(6))
        ' A second run in the same folder pins the new sp2 on Roadster at the saved y of 0.001,
        ' and its NumPad5 saves again.
        Assert.Equal({0, 0.001, 0}, Offset(Run("enter Roadster", "F5", "D2", "NumPad5")(3)))
        Dim lines() As String = IO.File.ReadAllLines(SpoilerPos)
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("Roadster,0,0.001", lines(3))
    End Sub

    <Fact>
    Public Sub RotateVec_TurnsAboutZ()
        ' GetUninitializedObject skips the constructor, so rotateVec runs without the host or any
        ' settings file.
        Dim script = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Global.extremeSpoilerAdder.extremeSpoilerAdder)), Global.extremeSpoilerAdder.extremeSpoilerAdder)
        ' Turning (1, 0, 5) by 90 about Z gives (0, 1, 5). X and Y are compared to three places
        ' and Z must be unchanged.
        Dim turned As GTA.Vector3 = script.rotateVec(New GTA.Vector3(1, 0, 5), 90)
        Assert.Equal(0, turned.X, 3)
        Assert.Equal(1, turned.Y, 3)
        Assert.Equal(5, turned.Z)
    End Sub

    <Fact>
    Public Sub SpawnSaveAndDelete_NeedAnOpenMenuACarAndASpoiler()
        ' Screens: D1 with no menu makes nothing, NumPad5 and M with no spoiler give no message,
        ' and D1 after leave makes nothing. No Roadster line is saved.
        Dim screens = Run("enter Roadster", "D1", "F5", "NumPad5", "M", "leave", "D1")
        Assert.DoesNotContain("object:", screens(1))
        Assert.DoesNotContain("message:", screens(3))
        Assert.DoesNotContain("object:", screens(6))
        Assert.DoesNotContain("Roadster", IO.File.ReadAllText(SpoilerPos))
    End Sub

    <Fact>
    Public Sub SpoilerPos_MissingHoldsNoLinesAndABadMatchingLineOnlySkipsTheTick()
        ' With no spoilerpos.ini the spoiler still moves. Then a short line and a non-numeric line
        ' for Roadster must not stop D2 from making sp2 at zero.
        IO.File.Delete(SpoilerPos)
        Assert.Contains("at 0, 0, 0.002,", Run("enter Roadster", "F5", "D1", "hold NumPad9 2")(3))
        IO.File.WriteAllText(SpoilerPos, "Roadster,0.5" & vbLf & "Roadster,a,b,c" & vbLf)
        Dim screens = Run("enter Roadster", "F5", "D1", "D2")
        Assert.Contains("object: sp2 attached to Roadster at 0, 0, 0,", screens(3))
    End Sub

End Class
