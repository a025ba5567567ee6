Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: runs the built programs and the stand-ins of stubs/bin under mono, in folders of
''' the test's own, and reads and drives their X11 windows with xwininfo and xdotool. Dispose ends,
''' by id, every process whose command line names one of those folders.
''' </summary>
Public Class Desktop
    Implements IDisposable

    Public Shared ReadOnly StubBin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "bin"))

    ''' <summary>A window inside another: its name, its place in its parent, its size and its place on screen.</summary>
    Public Class Part
        Public Name As String
        Public X, Y, Width, Height, ScreenX, ScreenY As Integer
    End Class

    Private ReadOnly mlstFolders As New List(Of String)

    ''' <summary>A new folder with a copy of the built programs, and the main program's stand-in if asked.</summary>
    Public Function NewFolder(Optional ByVal sMainProgramName As String = Nothing) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "mentations-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        mlstFolders.Add(sFolder)
        For Each sFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(sFile, Path.Combine(sFolder, Path.GetFileName(sFile)))
        Next
        If sMainProgramName IsNot Nothing Then File.Copy(Path.Combine(StubBin, "Mentations.exe"), Path.Combine(sFolder, sMainProgramName))
        Return sFolder
    End Function

    Public Shared Function Start(ByVal sFileName As String, ByVal sArguments As String, Optional ByVal bDesktopLocked As Boolean = False, Optional ByVal bReadOutput As Boolean = False) As Process
        Dim psi As New ProcessStartInfo(sFileName, sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = bReadOutput}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("LD_LIBRARY_PATH") = StubBin
        psi.EnvironmentVariables("USER32_DESKTOP_LOCKED") = If(bDesktopLocked, "1", "0")
        Return Process.Start(psi)
    End Function

    ''' <summary>Runs a tool such as xdotool to its end and returns what it printed.</summary>
    Public Shared Function Tool(ByVal sTool As String, ByVal sArguments As String) As String
        Using p As Process = Start(sTool, sArguments, bReadOutput:=True)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>The ids of the processes whose command line holds the text, such as a path.</summary>
    Public Shared Function RunningFrom(ByVal sText As String) As List(Of Integer)
        Dim lst As New List(Of Integer)
        For Each sProc As String In Directory.GetDirectories("/proc")
            Dim iPid As Integer
            Try
                If Integer.TryParse(Path.GetFileName(sProc), iPid) AndAlso File.ReadAllText(sProc & "/cmdline").Contains(sText) Then lst.Add(iPid)
            Catch
                ' Ended meanwhile
            End Try
        Next
        Return lst
    End Function

    Public Shared Function WaitUntil(ByVal fnDone As Func(Of Boolean), Optional ByVal iSeconds As Integer = 20) As Boolean
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(iSeconds)
        Do Until fnDone() OrElse DateTime.Now > dtEnd
            Threading.Thread.Sleep(200)
        Loop
        Return fnDone()
    End Function

    ''' <summary>The ids of the windows whose name matches the pattern.</summary>
    Public Shared Function Windows(ByVal sPattern As String) As String()
        Return Tool("xdotool", "search --name '" & sPattern & "'").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Waits for the first window whose name matches the pattern, and returns its id.</summary>
    Public Shared Function WaitWindow(ByVal sPattern As String) As String
        Assert.True(WaitUntil(Function() Windows(sPattern).Length > 0), "no window " & sPattern)
        Return Windows(sPattern)(0)
    End Function

    ''' <summary>The windows inside a window, each parent before its children.</summary>
    Public Shared Function Parts(ByVal sWindow As String) As List(Of Part)
        Dim re As New Regex("^\s+0x[0-9a-f]+ (?:""(.*)""|\(has no name\)): \(.*?\)\s+(\d+)x(\d+)\+(-?\d+)\+(-?\d+)\s+\+(-?\d+)\+(-?\d+)", RegexOptions.Multiline)
        Return (From m As Match In re.Matches(Tool("xwininfo", "-tree -id " & sWindow))
                Select New Part With {.Name = m.Groups(1).Value, .Width = CInt(m.Groups(2).Value), .Height = CInt(m.Groups(3).Value), .X = CInt(m.Groups(4).Value),
                                      .Y = CInt(m.Groups(5).Value), .ScreenX = CInt(m.Groups(6).Value), .ScreenY = CInt(m.Groups(7).Value)}).ToList()
    End Function

    ''' <summary>Clicks the middle of the named window inside a window.</summary>
    Public Shared Sub Click(ByVal sWindow As String, ByVal sName As String)
        Dim p As Part = Parts(sWindow).Find(Function(x) x.Name = sName)
        Tool("xdotool", String.Format("mousemove {0} {1} click 1", p.ScreenX + p.Width \ 2, p.ScreenY + p.Height \ 2))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFolder As String In mlstFolders
            For Each iPid As Integer In RunningFrom(sFolder)
                Try
                    Process.GetProcessById(iPid).Kill()
                Catch
                    ' Already ended
                End Try
                ' Gone only once reaped, so that no later test finds it by its name
                WaitUntil(Function() Not Directory.Exists("/proc/" & iPid), 5)
            Next
            Directory.Delete(sFolder, True)
        Next
    End Sub

End Class
