''' <summary>MentationsLauncher.exe run in a folder of its own, with the main program's stand-in.</summary>
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own Desktop, so Dispose kills whatever ran from that test's folders and
    ''' then deletes them.
    ''' </summary>
    Private ReadOnly mDesktop As New Desktop

    Public Sub Dispose() Implements IDisposable.Dispose
        mDesktop.Dispose()
    End Sub

    Private Shared Function StartLauncher(ByVal sFolder As String) As Process
        Return Desktop.Start("mono", Path.Combine(sFolder, "MentationsLauncher.exe"))
    End Function

    <Fact>
    Public Sub StartsTheMainProgramBesideIt()
        Dim sFolder As String = mDesktop.NewFolder("Mentations.exe")

        ' WaitForExit succeeding shows that the launcher does not wait for the program it starts.
        ' Exactly one process must still be running from the Mentations.exe in this folder.
        Assert.True(StartLauncher(sFolder).WaitForExit(20000))
        Assert.True(Desktop.WaitUntil(Function() Desktop.RunningFrom(Path.Combine(sFolder, "Mentations.exe")).Count = 1))
    End Sub

    <Fact>
    Public Sub WarnsWhenTheMainProgramIsMissing()
        Dim p As Process = StartLauncher(mDesktop.NewFolder())

        ' The warning box is titled with the product name and holds the launcher open until it is
        ' dismissed.
        Desktop.WaitWindow("^MentationsLauncher$")
        Assert.False(p.HasExited)
    End Sub

    <Fact>
    Public Sub ReplacesTheMainProgramWithThePendingUpdateAndStartsIt()
        Dim sFolder As String = mDesktop.NewFolder("MentationsNew.exe")
        Dim sMain As String = Path.Combine(sFolder, "Mentations.exe")
        ' The update's bytes are read before the launch, so the later comparison proves that the
        ' old text file was replaced rather than kept.
        Dim abNew() As Byte = File.ReadAllBytes(Path.Combine(sFolder, "MentationsNew.exe"))
        File.WriteAllText(sMain, "old version")

        Assert.True(StartLauncher(sFolder).WaitForExit(20000))
        Assert.False(File.Exists(Path.Combine(sFolder, "MentationsNew.exe")))
        Assert.Equal(abNew, File.ReadAllBytes(sMain))
        Assert.True(Desktop.WaitUntil(Function() Desktop.RunningFrom(sMain).Count = 1))
    End Sub

    <Fact>
    Public Sub AFailedReplaceShowsItsMessageAndStartsNothing()
        Dim sFolder As String = mDesktop.NewFolder("MentationsNew.exe")
        ' A folder in the way makes the rename fail with an IOException: the reboot message
        Directory.CreateDirectory(Path.Combine(sFolder, "Mentations.exe"))
        Dim p As Process = StartLauncher(sFolder)

        ' The open reboot message keeps the launcher running. The pending update stays in place
        ' and nothing is started from it.
        Desktop.WaitWindow("^MentationsLauncher$")
        Assert.False(p.HasExited)
        Assert.True(File.Exists(Path.Combine(sFolder, "MentationsNew.exe")))
        Assert.Empty(Desktop.RunningFrom(sFolder & "/MentationsNew.exe"))
    End Sub

End Class
