Imports System.IO

''' <summary>
''' Entry point and launcher logic for the Mentations screensaver, plus the Win32 helpers it needs.
''' </summary>
Module modMain
    Public Const SW_SHOWNORMAL As Integer = 1

    ''' <summary>
    ''' Set by EnumWindowsProc. It stays 0 when no window title matches.
    ''' </summary>
    Private miMentationsHandle As Integer = 0
    Private Const DESKTOP_SWITCHDESKTOP As Integer = &H100
    Private Const SPI_GETSCREENSAVETIMEOUT As Integer = 14

    Private Const SC_RESTORE As Integer = &HF120
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SW_RESTORE As Integer = 9

    Public Delegate Function EnumFuncDeleg(ByVal hwnd As Integer, ByVal lpData As Integer) As Boolean


    Private Declare Function SwitchDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    Private Declare Function OpenDesktop Lib "user32" Alias "OpenDesktopA" (ByVal lpszDesktop As String, ByVal dwFlags As Integer, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function CloseDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    Private Declare Function SystemParametersInfo Lib "User32.dll" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    Private Declare Function EnumWindows Lib "user32" Alias "EnumWindows" (ByVal lpEnumFunc As modMain.EnumFuncDeleg, ByVal lParam As Integer) As Boolean
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' EnumWindows callback. Returning False stops the enumeration at the first matching window.
    ''' </summary>
    Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

        Dim iLen As Integer
        Dim sBuff As String

        ' Get the length of the window text
        iLen = GetWindowTextLength(hwnd)

        ' Prepare sBuff for receiving the window text
        sBuff = Space(iLen)

        ' Get the window text
        Call GetWindowText(hwnd, sBuff, iLen + 1)

        ' Only a window whose title starts with "Mentations - " counts.
        If sBuff Like "Mentations - *" Then
            ' Found Mentations. Show it.  Stop enumerating.
            miMentationsHandle = hwnd
            EnumWindowsProc = False
        Else
            ' Continue enumerating
            EnumWindowsProc = True
        End If

    End Function

    ''' <summary>
    ''' Returns the system screensaver timeout in seconds.
    ''' </summary>
    Private Function GetScreenSaveTimeout() As Integer

        Dim iTimeout As Integer

        Call SystemParametersInfo(SPI_GETSCREENSAVETIMEOUT, 0, iTimeout, 0)

        Return iTimeout

    End Function

    ''' <summary>
    ''' Handles the standard screensaver switches: /c for settings, /s for full screen, /p for the
    ''' preview window. Only the first two characters are compared, so "/c:1234" also counts as /c.
    ''' </summary>
    Public Sub Main()

        Dim sArgs() As String

        sArgs = Environment.GetCommandLineArgs

        If sArgs.Length > 1 Then
            ' Command line parameters provided.
            If sArgs(1).ToLower.Trim.Substring(0, 2) = "/c" Then
                ' User wants to configure the screen saver
                Dim fOptions As New frmOptions()
                Call fOptions.ShowDialog()
            ElseIf sArgs(1).ToLower.Trim.Substring(0, 2) = "/s" Then
                ' Run Mentations screensaver
                Call ShowMentations(0)
            ElseIf sArgs(1).ToLower.Trim.Substring(0, 2) = "/p" Then
                ' Run Mentations screensaver preview
                Call ShowMentations(CInt(sArgs(2).Trim))
            End If
        Else
            ' No command-line parameters
            ' Run Mentations screensaver
            Call ShowMentations(0)
        End If

    End Sub

    ''' <summary>
    ''' A preview handle of 0 means a full-screen run. A nonzero handle is the preview window passed
    ''' after /p.
    ''' </summary>
    Private Sub ShowMentations(ByVal iPreviewWindowHandle As Integer)

        Dim sLauncherLocation As String
        Dim fScreensaver As frmSreensaver
        Dim bNoMentations As Boolean = False
        Dim bStartMentations As Boolean
        Dim bDesktopLocked As Boolean
        Dim iMentationsPID As Integer
        Dim oSettings As clsSettings

        Dim sStartMentations As String

        ' Initialize the settings object
        oSettings = New clsSettings

        ' Set defaults
        bStartMentations = True

        ' Is the desktop locked?
        bDesktopLocked = DesktopLocked()

        ' Is Mentations already running?
        If Not bDesktopLocked AndAlso iPreviewWindowHandle = 0 Then
            ' A PID of 0 means no process named "mentations" was found.
            iMentationsPID = GetMentationsProcessID()
            If Not iMentationsPID = 0 Then
                ' Activation errors are ignored so the process still goes on to its endless sleep.
                Try
                    ' Mentations is running.
                    ' Get the window handle
                    EnumWindows(AddressOf EnumWindowsProc, 0)

                    ' Call SendMessage to bring Mentations to the foreground.
                    SendMessage(miMentationsHandle, WM_SYSCOMMAND, SC_RESTORE, "")

                    SetForegroundWindow(miMentationsHandle)
                    AppActivate(iMentationsPID)

                Catch
                    ' Do nothing
                End Try

                ' Set noMentations to True to prevent the Mentations screensaver from appearing
                bNoMentations = True

                ' Infinite loop
                Threading.Thread.Sleep(-1)
            End If
        End If

        ' Reached only when Mentations was not already running, or the desktop is locked, or this
        ' is a preview.
        If Not bNoMentations Then
            ' Find out if user just wants to display the Mentations screensaver
            sStartMentations = oSettings.GetSetting("General", "StartMentations")

            ' An empty setting keeps the default of True.
            If sStartMentations <> "" Then
                bStartMentations = CBool(sStartMentations)
            End If

            ' The launcher never starts on a locked desktop or in the preview window. Those cases
            ' show the logo form instead.
            If Not bDesktopLocked AndAlso bStartMentations AndAlso iPreviewWindowHandle = 0 Then
                ' Find Mentations launcher
                sLauncherLocation = oSettings.GetSetting("General", "MentationsLocation")

                ' Check to see if file exists
                If File.Exists(sLauncherLocation) AndAlso sLauncherLocation.ToLower Like "*mentationslauncher.exe" Then
                    ' Launch Mentations
                    Call Shell(sLauncherLocation, AppWinStyle.NormalFocus, True)

                    ' Get MentationsPID
                    iMentationsPID = GetMentationsProcessID()
                    Call oSettings.PutSetting("General", "MentationsPID", iMentationsPID.ToString)
                    Call oSettings.PutSetting("General", "MentationsScreensaverPID", Process.GetCurrentProcess.Id.ToString)
                    Call oSettings.SaveSettings()

                    ' Infinite loop
                    Threading.Thread.Sleep(-1)
                Else
                    ' Shown when the path is missing or does not end in mentationslauncher.exe,
                    ' case-insensitively.
                    MessageBox.Show("Could not locate Mentations launcher executable.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Else
                ' Launch the Mentations Screen Saver
                fScreensaver = New frmSreensaver(iPreviewWindowHandle)
                ' ShowDialog blocks until a key press or mouse move closes the form.
                Call fScreensaver.ShowDialog()
                Call fScreensaver.Dispose()
                fScreensaver = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the "Default" desktop cannot be opened or switched to, as when the lock
    ''' screen holds input.
    ''' </summary>
    Private Function DesktopLocked() As Boolean
        Dim iDesktopHandle As Integer
        Dim bResult As Boolean = True

        ' Get handle of current desktop
        iDesktopHandle = OpenDesktop("Default", 0, False, DESKTOP_SWITCHDESKTOP)

        ' A failed open leaves the result at True, so the desktop is treated as locked.
        If iDesktopHandle <> 0 Then
            ' Try to switch to get handle of current desktop
            bResult = SwitchDesktop(iDesktopHandle)
            If bResult Then
                bResult = False
            Else
                bResult = True
            End If
            iDesktopHandle = CloseDesktop(iDesktopHandle)
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Returns the ID of the first process named "mentations", case-insensitively. Returns 0 if
    ''' there is none or listing fails.
    ''' </summary>
    Private Function GetMentationsProcessID() As Integer
        Dim p As Process = Nothing
        Dim i As Integer
        Dim aProcesses() As Process
        Dim iReturn As Integer = 0

        Try
            aProcesses = Process.GetProcesses

            ' Look for Mentations process
            For i = 0 To aProcesses.GetUpperBound(0)
                p = aProcesses(i)
                If p.ProcessName.ToLower = "mentations" Then
                    iReturn = p.Id

                    ' No need to continue searching
                    Exit For
                End If
            Next

            If Not p Is Nothing Then
                p.Dispose()
            End If
        Catch
            ' Do nothing  =)
        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Same search as GetMentationsProcessID, but returns the process handle as an Int32.
    ''' </summary>
    Private Function GetMentationsProcessHandle() As Integer
        Dim p As Process = Nothing
        Dim i As Integer
        Dim aProcesses() As Process
        Dim iReturn As Integer = 0

        Try
            aProcesses = Process.GetProcesses

            ' Look for Mentations process
            For i = 0 To aProcesses.GetUpperBound(0)
                p = aProcesses(i)
                If p.ProcessName.ToLower = "mentations" Then
                    iReturn = p.Handle.ToInt32

                    ' No need to continue searching
                    Exit For
                End If
            Next

            ' Disposing the matched process would close the handle being returned.
            If Not p Is Nothing AndAlso iReturn = 0 Then
                p.Dispose()
            End If
        Catch
            ' Do nothing  =)
        End Try

        Return iReturn

    End Function

End Module
