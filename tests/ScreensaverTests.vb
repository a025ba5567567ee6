''' <summary>
''' MentationsScreensaver.exe run as a program with the screensaver switches, in a folder of its
''' own that holds its settings file, under the user32 stand-in.
''' </summary>
Public Class ScreensaverTests
    Implements IDisposable

    Private ReadOnly mDesktop As New Desktop

    Public Sub Dispose() Implements IDisposable.Dispose
        mDesktop.Dispose()
    End Sub

    Private Shared Function SettingsFile(ByVal sFolder As String) As String
        Return Path.Combine(sFolder, "MentationsScreensaverConfig.ini")
    End Function

    ''' <summary>The stored values of each option, in the order of the file.</summary>
    Private Shared Function ReadSettings(ByVal sFolder As String) As Dictionary(Of String, List(Of String))
        Dim dict As New Dictionary(Of String, List(Of String))
        If Not File.Exists(SettingsFile(sFolder)) Then Return dict
        For Each x As XElement In XDocument.Load(SettingsFile(sFolder)).Root.Elements("ConfigValues")
            Dim sName As String = x.Element("OptionName").Value
            If Not dict.ContainsKey(sName) Then dict(sName) = New List(Of String)
            dict(sName).Add(x.Element("OptionValue").Value)
        Next
        Return dict
    End Function

    Private Shared Sub WriteSettings(ByVal sFolder As String, ByVal bStartMentations As Boolean, ByVal sMentationsLocation As String)
        Dim x As New XElement("ConfigOptions")
        For Each kv As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {{"MentationsLocation", sMentationsLocation}, {"StartMentations", bStartMentations.ToString()}}
            x.Add(New XElement("ConfigValues", New XElement("OptionSection", "General"), New XElement("OptionName", kv.Key), New XElement("OptionValue", kv.Value)))
        Next
        x.Save(SettingsFile(sFolder))
    End Sub

    ''' <summary>A folder with the launcher and the main program's stand-in beside it.</summary>
    Private Function LauncherFolder() As String
        Dim sFolder As String = mDesktop.NewFolder()
        mDesktop.PutMainProgram(sFolder, "Mentations.exe")
        Return sFolder
    End Function

    Private Shared Function OneWindow(ByVal sPattern As String) As String
        Dim asFound() As String = Nothing
        Assert.True(Desktop.WaitUntil(Function()
                                          asFound = Desktop.Windows(sPattern)
                                          Return asFound.Length = 1
                                      End Function), "no window " & sPattern)
        Return asFound(0)
    End Function

    <Fact>
    Public Sub OptionsShowTheDefaultsAndStoreAPickedLauncher()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim sPicked As String = Path.Combine(mDesktop.NewFolder(), "mentationslauncher.EXE")
        File.WriteAllText(sPicked, "")
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/c")
        Dim sOptions As String = OneWindow("^Mentations Screensaver Options$")

        ' The first run has written the defaults, and the dialog shows them
        Dim dict As Dictionary(Of String, List(Of String)) = ReadSettings(sFolder)
        Assert.Equal({"False"}, dict("StartMentations"))
        Assert.EndsWith("\Mentations\MentationsLauncher.exe", dict("MentationsLocation").Single())
        Assert.NotNull(Desktop.FindPart(sOptions, dict("MentationsLocation")(0)).Id)

        Desktop.Click(Desktop.FindPart(sOptions, "..."))
        OneWindow("^Files of type:$")
        Desktop.Tool("xdotool", "type --delay 20 '" & sPicked & "'")
        Desktop.Tool("xdotool", "key Return")
        Assert.True(Desktop.WaitUntil(Function() Desktop.FindPart(sOptions, sPicked).Id IsNot Nothing))

        Desktop.Click(Desktop.FindPart(sOptions, "Start Mentations if it is not already running."))
        Desktop.Click(Desktop.FindPart(sOptions, "OK"))
        Assert.True(p.WaitForExit(10000))
        dict = ReadSettings(sFolder)
        Assert.Equal({"True"}, dict("StartMentations"))
        Assert.Equal({sPicked}, dict("MentationsLocation"))
    End Sub

    <Fact>
    Public Sub OptionsWarnOnAnInvalidLocationAndCancelStoresNothing()
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, False, "/opt/Mentations/Mentations.exe")
        Dim sStored As String = File.ReadAllText(SettingsFile(sFolder))
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/c")
        Dim sOptions As String = OneWindow("^Mentations Screensaver Options$")

        Desktop.Click(Desktop.FindPart(sOptions, "Start Mentations if it is not already running."))
        Desktop.Click(Desktop.FindPart(sOptions, "OK"))
        Desktop.Click(Desktop.FindPart(OneWindow("^MentationsScreensaver$"), "OK"))
        Assert.True(Desktop.WaitUntil(Function() Desktop.Windows("^MentationsScreensaver$").Length = 0))
        Assert.Equal(sStored, File.ReadAllText(SettingsFile(sFolder)))

        Desktop.Click(Desktop.FindPart(sOptions, "Cancel"))
        Assert.True(p.WaitForExit(10000))
        Assert.Equal(sStored, File.ReadAllText(SettingsFile(sFolder)))
    End Sub

    <Fact>
    Public Sub RunStartsTheLauncherAndRecordsBothProcessIds()
        Dim sLauncherFolder As String = LauncherFolder()
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, True, Path.Combine(sLauncherFolder, "MentationsLauncher.exe"))
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/s")

        Assert.True(Desktop.WaitUntil(Function() ReadSettings(sFolder).ContainsKey("MentationsScreensaverPID")))
        Dim dict As Dictionary(Of String, List(Of String)) = ReadSettings(sFolder)
        Assert.Equal({Desktop.RunningFrom(Path.Combine(sLauncherFolder, "Mentations.exe")).Single().ToString()}, dict("MentationsPID"))
        Assert.Equal({p.Id.ToString()}, dict("MentationsScreensaverPID"))
        Assert.Empty(Desktop.Windows("^Mentations Screensaver$"))
        Assert.False(p.HasExited)
    End Sub

    <Fact>
    Public Sub RunWarnsWhenTheLocationIsNotTheLauncher()
        Dim sMain As String = Path.Combine(LauncherFolder(), "Mentations.exe")
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, True, sMain)
        mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/s")

        OneWindow("^MentationsScreensaver$")
        Assert.Empty(Desktop.RunningFrom(sMain))
        Assert.False(ReadSettings(sFolder).ContainsKey("MentationsPID"))
    End Sub

    <Fact>
    Public Sub RunBringsTheRunningMainProgramToTheFront()
        mDesktop.Start(mDesktop.PutMainProgram(mDesktop.NewFolder(), "Mentations.exe"), "")
        Dim sMain As String = OneWindow("^Mentations - ")
        Desktop.Tool("xdotool", "windowunmap --sync " & sMain)
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, True, Path.Combine(LauncherFolder(), "MentationsLauncher.exe"))
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/s")

        Assert.True(Desktop.WaitUntil(Function() Desktop.Viewable(sMain)))
        Threading.Thread.Sleep(1000)
        Assert.Empty(Desktop.Windows("^Mentations Screensaver$"))
        Assert.False(ReadSettings(sFolder).ContainsKey("MentationsPID"))
        Assert.False(p.HasExited)
    End Sub

    ''' <summary>Starts the full-screen run with the pointer resting over where the form opens.</summary>
    Private Function StartLogoForm(ByVal sFolder As String, ByVal bDesktopLocked As Boolean, ByRef p As Process) As String
        Desktop.Tool("xdotool", "mousemove 60 60")
        p = mDesktop.StartMono(sFolder, "MentationsScreensaver.exe", "/s", bDesktopLocked)
        Return OneWindow("^Mentations Screensaver$")
    End Function

    <Fact>
    Public Sub RunShowsTheLogoThatMovesUntilAKeyIsPressed()
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, False, Path.Combine(LauncherFolder(), "MentationsLauncher.exe"))
        Dim p As Process = Nothing
        Dim sForm As String = StartLogoForm(sFolder, False, p)

        ' The form's client window, then the picture
        Dim pntBefore As Desktop.Part = Desktop.Parts(sForm)(1)
        Threading.Thread.Sleep(11000)
        Dim pntAfter As Desktop.Part = Desktop.Parts(sForm)(1)
        Assert.NotEqual(New Point(pntBefore.X, pntBefore.Y), New Point(pntAfter.X, pntAfter.Y))
        Assert.False(p.HasExited)

        ' Without a window manager nothing gives the form the keyboard focus, so the test does
        Desktop.Tool("xdotool", "windowfocus --sync " & sForm)
        Desktop.Tool("xdotool", "key a")
        Assert.True(p.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub RunClosesOnARealMouseMove()
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, False, "")
        Dim p As Process = Nothing
        StartLogoForm(sFolder, False, p)
        Threading.Thread.Sleep(1000)
        Assert.False(p.HasExited)

        Desktop.Tool("xdotool", "mousemove 200 200")
        Assert.True(p.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub RunOnALockedDesktopShowsTheLogoAndRunsNoLauncher()
        Dim sLauncherFolder As String = LauncherFolder()
        Dim sFolder As String = mDesktop.NewFolder()
        WriteSettings(sFolder, True, Path.Combine(sLauncherFolder, "MentationsLauncher.exe"))
        Dim p As Process = Nothing
        StartLogoForm(sFolder, True, p)

        Assert.Empty(Desktop.RunningFrom(sLauncherFolder))
        Assert.False(ReadSettings(sFolder).ContainsKey("MentationsPID"))
    End Sub

    <Fact>
    Public Sub PreviewShowsTheLogoInsideTheHostWindowAndStaysOnAMouseMove()
        Dim sFolder As String = mDesktop.NewFolder()
        mDesktop.Start(Path.Combine(Desktop.StubBin, "preview-host"), "mono " & Path.Combine(sFolder, "MentationsScreensaver.exe"))
        Dim sHost As String = OneWindow("^Screen Saver Preview$")
        Dim partHost As Desktop.Part = Nothing

        Assert.True(Desktop.WaitUntil(Function()
                                          Dim lst As List(Of Desktop.Part) = Desktop.Parts(sHost)
                                          If lst.Count > 0 Then partHost = lst(0)
                                          Return lst.Count > 1
                                      End Function))
        Assert.Equal(New Size(152, 112), New Size(partHost.Width, partHost.Height))
        Assert.Equal(New Point(0, 0), New Point(partHost.X, partHost.Y))

        Desktop.Tool("xdotool", String.Format("mousemove {0} {1} sleep 0.5 mousemove {2} {3}", partHost.ScreenX + 10, partHost.ScreenY + 10, partHost.ScreenX + 50, partHost.ScreenY + 50))
        Threading.Thread.Sleep(1000)
        Assert.Single(Desktop.RunningFrom(Path.Combine(sFolder, "MentationsScreensaver.exe") & ChrW(0) & "/p"))
    End Sub

End Class
