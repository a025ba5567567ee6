''' <summary>
''' MentationsScreensaver.exe run with its switches, in a folder of its own that holds its settings
''' file, under the user32 stand-in.
''' </summary>
Public Class ScreensaverTests
    Implements IDisposable

    Private ReadOnly mDesktop As New Desktop
    ''' <summary>
    ''' Anchored patterns that xdotool search matches against window names: the options dialog, the
    ''' logo form, and message boxes titled with the product name.
    ''' </summary>
    Private Const OPTIONS As String = "^Mentations Screensaver Options$"
    Private Const LOGO As String = "^Mentations Screensaver$"
    Private Const MESSAGE As String = "^MentationsScreensaver$"
    Private Const START_OPTION As String = "Start Mentations if it is not already running."

    Public Sub Dispose() Implements IDisposable.Dispose
        mDesktop.Dispose()
    End Sub

    ''' <summary>
    ''' Every stored value for the option name, whatever its section. An empty array means the
    ''' option was never written.
    ''' </summary>
    Private Shared Function Values(ByVal sFolder As String, ByVal sOptionName As String) As String()
        Dim sFile As String = Path.Combine(sFolder, "MentationsScreensaverConfig.ini")
        Return (From x In XDocument.Load(sFile).Root.Elements("ConfigValues")
                Where x.Element("OptionName").Value = sOptionName Select x.Element("OptionValue").Value).ToArray()
    End Function

    ''' <summary>A folder with the screensaver and its settings, in the form clsSettings writes.</summary>
    Private Function ScreensaverFolder(ByVal bStartMentations As Boolean, ByVal sMentationsLocation As String) As String
        ' Writes the settings file in the XML form the screensaver reads. The Boolean is embedded
        ' as the text True or False, which CBool reads back.
        Dim sFolder As String = mDesktop.NewFolder()
        Dim x As XElement = <ConfigOptions>
                                <ConfigValues><OptionSection>General</OptionSection><OptionName>MentationsLocation</OptionName><OptionValue><%= sMentationsLocation %></OptionValue></ConfigValues>
                                <ConfigValues><OptionSection>General</OptionSection><OptionName>StartMentations</OptionName><OptionValue><%= bStartMentations %></OptionValue></ConfigValues>
                            </ConfigOptions>
        x.Save(Path.Combine(sFolder, "MentationsScreensaverConfig.ini"))
        Return sFolder
    End Function

    Private Shared Function StartScreensaver(ByVal sFolder As String, ByVal sSwitch As String, Optional ByVal bDesktopLocked As Boolean = False) As Process
        ' The switch follows the program path, so mono hands it to the screensaver as its first
        ' argument. Desktop.Start turns bDesktopLocked into the USER32_DESKTOP_LOCKED variable.
        Return Desktop.Start("mono", Path.Combine(sFolder, "MentationsScreensaver.exe") & " " & sSwitch, bDesktopLocked)
    End Function

    <Fact>
    Public Sub OptionsShowTheDefaultsAndStoreAPickedLauncher()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim sPicked As String = Path.Combine(mDesktop.NewFolder(), "mentationslauncher.EXE")
        File.WriteAllText(sPicked, "")
        Dim p As Process = StartScreensaver(sFolder, "/c")
        Dim sOptions As String = Desktop.WaitWindow(OPTIONS)

        ' The first run wrote the defaults, and the dialog shows them
        Assert.Equal({"False"}, Values(sFolder, "StartMentations"))
        ' Single fails the test unless the default location was written exactly once.
        Dim sDefault As String = Values(sFolder, "MentationsLocation").Single()
        Assert.EndsWith("\Mentations\MentationsLauncher.exe", sDefault)
        ' The dialog shows the location as a window named by the path, which is how Parts finds
        ' it.
        Assert.Contains(Desktop.Parts(sOptions), Function(x) x.Name = sDefault)

        ' The "..." button opens a file dialog. Typing the full path and pressing Return picks the
        ' file without browsing.
        Desktop.Click(sOptions, "...")
        Desktop.WaitWindow("^Files of type:$")
        Desktop.Tool("xdotool", "type --delay 20 '" & sPicked & "'")
        Desktop.Tool("xdotool", "key Return")
        Assert.True(Desktop.WaitUntil(Function() Desktop.Parts(sOptions).Exists(Function(x) x.Name = sPicked)))
        ' Ticking the option turns the stored default False into True.
        Desktop.Click(sOptions, START_OPTION)
        Desktop.Click(sOptions, "OK")

        ' Main does nothing after ShowDialog returns, so closing the dialog with OK ends the
        ' process.
        Assert.True(p.WaitForExit(10000))
        Assert.Equal({"True"}, Values(sFolder, "StartMentations"))
        Assert.Equal({sPicked}, Values(sFolder, "MentationsLocation"))
    End Sub

    <Fact>
    Public Sub OptionsWarnOnAnInvalidLocationAndCancelStoresNothing()
        ' The location names Mentations.exe rather than the launcher, so OK brings up a warning
        ' box.
        Dim sFolder As String = ScreensaverFolder(False, "/opt/Mentations/Mentations.exe")
        ' The file's text is kept so that it can be compared after Cancel, proving nothing was
        ' stored.
        Dim sStored As String = File.ReadAllText(Path.Combine(sFolder, "MentationsScreensaverConfig.ini"))
        Dim p As Process = StartScreensaver(sFolder, "/c")
        Dim sOptions As String = Desktop.WaitWindow(OPTIONS)

        Desktop.Click(sOptions, START_OPTION)
        Desktop.Click(sOptions, "OK")
        Desktop.Click(Desktop.WaitWindow(MESSAGE), "OK")
        ' Waits for the message box to close, so that Cancel is clicked on the options dialog
        ' itself.
        Assert.True(Desktop.WaitUntil(Function() Desktop.Windows(MESSAGE).Length = 0))
        Desktop.Click(sOptions, "Cancel")

        Assert.True(p.WaitForExit(10000))
        Assert.Equal(sStored, File.ReadAllText(Path.Combine(sFolder, "MentationsScreensaverConfig.ini")))
    End Sub

    <Fact>
    Public Sub RunStartsTheLauncherAndRecordsBothProcessIds()
        ' This folder holds the built MentationsLauncher.exe plus the program copied as
        ' Mentations.exe, so the screensaver's Shell runs the launcher, which in turn starts that
        ' program.
        Dim sLauncherFolder As String = mDesktop.NewFolder("Mentations.exe")
        Dim sFolder As String = ScreensaverFolder(True, Path.Combine(sLauncherFolder, "MentationsLauncher.exe"))
        Dim p As Process = StartScreensaver(sFolder, "/s")

        ' ShowMentations stores both process ids and saves them in one call, so once the
        ' screensaver PID appears, MentationsPID can be checked too.
        Assert.True(Desktop.WaitUntil(Function() Values(sFolder, "MentationsScreensaverPID").Length > 0))
        Dim iMain As Integer = Desktop.RunningFrom(Path.Combine(sLauncherFolder, "Mentations.exe")).Single()
        Assert.Equal({iMain.ToString()}, Values(sFolder, "MentationsPID"))
        Assert.Equal({p.Id.ToString()}, Values(sFolder, "MentationsScreensaverPID"))
        ' After launching, the screensaver sleeps forever without showing the logo form, so it
        ' must still be running.
        Assert.Empty(Desktop.Windows(LOGO))
        Assert.False(p.HasExited)
    End Sub

    <Fact>
    Public Sub RunWarnsWhenTheLocationIsNotTheLauncher()
        ' The stored path exists but does not end in mentationslauncher.exe, so the screensaver
        ' warns and starts nothing.
        Dim sMain As String = Path.Combine(mDesktop.NewFolder("Mentations.exe"), "Mentations.exe")
        Dim sFolder As String = ScreensaverFolder(True, sMain)
        StartScreensaver(sFolder, "/s")

        Desktop.WaitWindow(MESSAGE)
        Assert.Empty(Desktop.RunningFrom(sMain))
        Assert.Empty(Values(sFolder, "MentationsPID"))
    End Sub

    <Fact>
    Public Sub RunBringsTheRunningMainProgramToTheFront()
        ' The program started here has a window titled "Mentations - ...", the title
        ' EnumWindowsProc looks for. Unmapping it lets the test see the screensaver restore it.
        Desktop.Start(Path.Combine(mDesktop.NewFolder("Mentations.exe"), "Mentations.exe"), "")
        Dim sMain As String = Desktop.WaitWindow("^Mentations - ")
        Desktop.Tool("xdotool", "windowunmap --sync " & sMain)
        ' Because Mentations is already running, ShowMentations activates it and sleeps before
        ' reading the settings, so this location is never used.
        Dim sFolder As String = ScreensaverFolder(True, Path.Combine(mDesktop.NewFolder("Mentations.exe"), "MentationsLauncher.exe"))
        Dim p As Process = StartScreensaver(sFolder, "/s")

        ' The window becoming viewable again shows the SC_RESTORE message reached it. The extra
        ' second gives any logo form time to appear, so its absence counts.
        Assert.True(Desktop.WaitUntil(Function() Desktop.Tool("xwininfo", "-id " & sMain).Contains("IsViewable")))
        Threading.Thread.Sleep(1000)
        Assert.Empty(Desktop.Windows(LOGO))
        Assert.Empty(Values(sFolder, "MentationsPID"))
        Assert.False(p.HasExited)
    End Sub

    ''' <summary>Starts the full-screen run with the pointer resting where the form opens.</summary>
    Private Shared Function StartLogoForm(ByVal sFolder As String, ByVal bDesktopLocked As Boolean, ByRef p As Process) As String
        ' The form records the pointer position at load and closes only when a move leaves that
        ' position, so the pointer is placed before the form opens.
        Desktop.Tool("xdotool", "mousemove 60 60")
        p = StartScreensaver(sFolder, "/s", bDesktopLocked)
        Return Desktop.WaitWindow(LOGO)
    End Function

    <Fact>
    Public Sub RunShowsTheLogoThatMovesUntilAKeyIsPressed()
        Dim p As Process = Nothing
        Dim sForm As String = StartLogoForm(ScreensaverFolder(False, ""), False, p)

        ' Parts: the form's client window, then the picture
        Dim partBefore As Desktop.Part = Desktop.Parts(sForm)(1)
        ' SetPictureLocation runs every 10000 ms, so after 11 seconds the picture has been moved
        ' at least once.
        Threading.Thread.Sleep(11000)
        Dim partAfter As Desktop.Part = Desktop.Parts(sForm)(1)
        Assert.NotEqual(New Point(partBefore.X, partBefore.Y), New Point(partAfter.X, partAfter.Y))
        Assert.False(p.HasExited)

        ' Any key closes the form, and ShowMentations then returns and the process ends.
        Desktop.Tool("xdotool", "key a")
        Assert.True(p.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub RunClosesOnARealMouseMove()
        Dim p As Process = Nothing
        StartLogoForm(ScreensaverFolder(False, ""), False, p)
        ' A second with the pointer left at rest must not close the form.
        Threading.Thread.Sleep(1000)
        Assert.False(p.HasExited)

        ' A move away from the recorded position closes the full-screen form.
        Desktop.Tool("xdotool", "mousemove 200 200")
        Assert.True(p.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub RunOnALockedDesktopShowsTheLogoAndRunsNoLauncher()
        Dim sLauncherFolder As String = mDesktop.NewFolder("Mentations.exe")
        Dim sFolder As String = ScreensaverFolder(True, Path.Combine(sLauncherFolder, "MentationsLauncher.exe"))
        ' A locked desktop forces the logo form even with StartMentations set to True, so the
        ' launcher never runs and no PID is stored.
        StartLogoForm(sFolder, True, Nothing)

        Assert.Empty(Desktop.RunningFrom(sLauncherFolder))
        Assert.Empty(Values(sFolder, "MentationsPID"))
    End Sub

    <Fact>
    Public Sub PreviewShowsTheLogoInsideTheHostWindowAndStaysOnAMouseMove()
        Dim sScreensaver As String = Path.Combine(mDesktop.NewFolder(), "MentationsScreensaver.exe")
        ' The preview-host program runs the screensaver inside its own window. The command-line
        ' check at the end shows it passed the /p switch.
        Desktop.Start(Path.Combine(Desktop.StubBin, "preview-host"), "mono " & sScreensaver)
        Dim sHost As String = Desktop.WaitWindow("^Screen Saver Preview$")

        ' Parts: the form's client window, then the picture
        Assert.True(Desktop.WaitUntil(Function() Desktop.Parts(sHost).Count > 1))
        Dim partForm As Desktop.Part = Desktop.Parts(sHost)(0)
        ' The form is reparented into the host and sized to the host's client area, so it sits at
        ' 0,0 at 152 by 112.
        Assert.Equal(New Rectangle(0, 0, 152, 112), New Rectangle(partForm.X, partForm.Y, partForm.Width, partForm.Height))

        ' Two moves half a second apart. In preview a mouse move does not close the form.
        Desktop.Tool("xdotool", String.Format("mousemove {0} {1} sleep 0.5 mousemove {2} {3}", partForm.ScreenX + 10, partForm.ScreenY + 10, partForm.ScreenX + 50, partForm.ScreenY + 50))
        Threading.Thread.Sleep(1000)
        ' /proc cmdline separates arguments with NUL, so this matches the screensaver path
        ' followed by /p, and the process must still be running.
        Assert.Single(Desktop.RunningFrom(sScreensaver & ChrW(0) & "/p"))
    End Sub

End Class
