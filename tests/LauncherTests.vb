''' <summary>
''' MentationsLauncher.exe run as a program in a folder of its own, with the main program's
''' stand-in beside it.
''' </summary>
Public Class LauncherTests
    Implements IDisposable

    Private ReadOnly mDesktop As New Desktop

    Public Sub Dispose() Implements IDisposable.Dispose
        mDesktop.Dispose()
    End Sub

    <Fact>
    Public Sub StartsTheMainProgramBesideIt()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim sMain As String = mDesktop.PutMainProgram(sFolder, "Mentations.exe")

        Assert.True(mDesktop.StartMono(sFolder, "MentationsLauncher.exe").WaitForExit(20000))
        Assert.True(Desktop.WaitUntil(Function() Desktop.RunningFrom(sMain).Count = 1))
    End Sub

    <Fact>
    Public Sub WarnsWhenTheMainProgramIsMissing()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsLauncher.exe")

        Assert.True(Desktop.WaitUntil(Function() Desktop.Windows("^MentationsLauncher$").Length = 1))
        Assert.False(p.HasExited)
    End Sub

    <Fact>
    Public Sub ReplacesTheMainProgramWithThePendingUpdateAndStartsIt()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim sMain As String = Path.Combine(sFolder, "Mentations.exe")
        File.WriteAllText(sMain, "old version")
        Dim sNew As String = mDesktop.PutMainProgram(sFolder, "MentationsNew.exe")
        Dim abNew() As Byte = File.ReadAllBytes(sNew)

        Assert.True(mDesktop.StartMono(sFolder, "MentationsLauncher.exe").WaitForExit(20000))
        Assert.False(File.Exists(sNew))
        Assert.Equal(abNew, File.ReadAllBytes(sMain))
        Assert.True(Desktop.WaitUntil(Function() Desktop.RunningFrom(sMain).Count = 1))
    End Sub

    <Fact>
    Public Sub AFailedReplaceShowsItsMessageAndStartsNothing()
        Dim sFolder As String = mDesktop.NewFolder()
        Dim sMain As String = Path.Combine(sFolder, "Mentations.exe")
        ' A folder in the way makes the rename fail with an IOException (the reboot message)
        Directory.CreateDirectory(sMain)
        Dim sNew As String = mDesktop.PutMainProgram(sFolder, "MentationsNew.exe")
        Dim p As Process = mDesktop.StartMono(sFolder, "MentationsLauncher.exe")

        Assert.True(Desktop.WaitUntil(Function() Desktop.Windows("^MentationsLauncher$").Length = 1))
        Assert.False(p.HasExited)
        Assert.True(File.Exists(sNew))
        Assert.Empty(Desktop.RunningFrom(sMain))
        Assert.Empty(Desktop.RunningFrom(sNew))
    End Sub

End Class
