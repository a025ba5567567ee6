Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: runs the built programs and the stand-ins of stubs/bin under mono, each test in
''' folders of its own, and reads and drives their X11 windows through xwininfo and xdotool.
''' Every process that a test started, or that runs from one of its folders, is ended by its id.
''' </summary>
Public Class Desktop
    Implements IDisposable

    Public Shared ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly StubBin As String = Path.GetFullPath(Path.Combine(Built, "..", "..", "..", "..", "stubs", "bin"))

    Public Structure Part
        Public Id As String
        Public Name As String
        Public X, Y, Width, Height, ScreenX, ScreenY As Integer
    End Structure

    Private ReadOnly mlstFolders As New List(Of String)

    ''' <summary>A new folder with a copy of the built programs in it.</summary>
    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "mentations-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        mlstFolders.Add(sFolder)
        For Each sFile As String In Directory.GetFiles(Built)
            File.Copy(sFile, Path.Combine(sFolder, Path.GetFileName(sFile)))
        Next
        Return sFolder
    End Function

    ''' <summary>Copies the main program's stand-in into the folder under the given name.</summary>
    Public Function PutMainProgram(ByVal sFolder As String, ByVal sName As String) As String
        Dim sPath As String = Path.Combine(sFolder, sName)
        File.Copy(Path.Combine(StubBin, "Mentations.exe"), sPath)
        Return sPath
    End Function

    Public Function Start(ByVal sFileName As String, ByVal sArguments As String, Optional ByVal bDesktopLocked As Boolean = False) As Process
        Dim psi As New ProcessStartInfo(sFileName, sArguments)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("LD_LIBRARY_PATH") = StubBin
        psi.EnvironmentVariables("USER32_DESKTOP_LOCKED") = If(bDesktopLocked, "1", "0")
        Return Process.Start(psi)
    End Function

    Public Function StartMono(ByVal sFolder As String, ByVal sProgram As String, Optional ByVal sArguments As String = "", Optional ByVal bDesktopLocked As Boolean = False) As Process
        Return Start("mono", Path.Combine(sFolder, sProgram) & " " & sArguments, bDesktopLocked)
    End Function

    ''' <summary>The ids of the processes whose command line holds the text, such as a path.</summary>
    Public Shared Function RunningFrom(ByVal sText As String) As List(Of Integer)
        Dim lst As New List(Of Integer)
        For Each sProc As String In Directory.GetDirectories("/proc")
            Dim iPid As Integer
            If Integer.TryParse(Path.GetFileName(sProc), iPid) AndAlso iPid <> Process.GetCurrentProcess().Id Then
                Try
                    If File.ReadAllText(sProc & "/cmdline").Contains(sText) Then lst.Add(iPid)
                Catch
                    ' The process ended meanwhile
                End Try
            End If
        Next
        Return lst
    End Function

    Public Shared Function WaitUntil(ByVal fnDone As Func(Of Boolean), Optional ByVal iSeconds As Integer = 20) As Boolean
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(iSeconds)
        Do
            If fnDone() Then Return True
            Threading.Thread.Sleep(200)
        Loop While DateTime.Now < dtEnd
        Return fnDone()
    End Function

    Public Shared Function Tool(ByVal sTool As String, ByVal sArguments As String) As String
        Dim psi As New ProcessStartInfo(sTool, sArguments)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sOut
        End Using
    End Function

    ''' <summary>The ids of the windows whose name matches the pattern.</summary>
    Public Shared Function Windows(ByVal sPattern As String) As String()
        Return Tool("xdotool", "search --name '" & sPattern & "'").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>The windows inside a window, parents before their children.</summary>
    Public Shared Function Parts(ByVal sWindow As String) As List(Of Part)
        Dim lst As New List(Of Part)
        Dim re As New Regex("^\s+(0x[0-9a-f]+) (?:""(.*)""|\(has no name\)): \(.*?\)\s+(\d+)x(\d+)\+(-?\d+)\+(-?\d+)\s+\+(-?\d+)\+(-?\d+)", RegexOptions.Multiline)
        For Each m As Match In re.Matches(Tool("xwininfo", "-tree -id " & sWindow))
            lst.Add(New Part With {.Id = m.Groups(1).Value, .Name = m.Groups(2).Value, .Width = CInt(m.Groups(3).Value), .Height = CInt(m.Groups(4).Value),
                                   .X = CInt(m.Groups(5).Value), .Y = CInt(m.Groups(6).Value), .ScreenX = CInt(m.Groups(7).Value), .ScreenY = CInt(m.Groups(8).Value)})
        Next
        Return lst
    End Function

    Public Shared Function FindPart(ByVal sWindow As String, ByVal sName As String) As Part
        Return Parts(sWindow).Find(Function(p) p.Name = sName)
    End Function

    Public Shared Sub Click(ByVal p As Part)
        Tool("xdotool", String.Format("mousemove {0} {1} click 1", p.ScreenX + p.Width \ 2, p.ScreenY + p.Height \ 2))
    End Sub

    Public Shared Function Viewable(ByVal sWindow As String) As Boolean
        Return Tool("xwininfo", "-id " & sWindow).Contains("IsViewable")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFolder As String In mlstFolders
            For Each iPid As Integer In RunningFrom(sFolder)
                Try
                    Using p As Process = Process.GetProcessById(iPid)
                        p.Kill()
                    End Using
                Catch
                    ' Already ended
                End Try
                ' Gone only once reaped, so that no later test finds it by name
                Dim sProc As String = "/proc/" & iPid
                WaitUntil(Function() Not Directory.Exists(sProc), 5)
            Next
        Next
        For Each sFolder As String In mlstFolders
            Directory.Delete(sFolder, True)
        Next
    End Sub

End Class
