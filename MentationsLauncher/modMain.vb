Option Explicit On

Module modMain

    ''' <summary>
    ''' Applies a pending update before launching. If a MentationsNew.exe is waiting in the common
    ''' application data folder or beside the launcher, it replaces Mentations.exe there. The main
    ''' program is started only when no exception was caught on the way.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        Dim errOccurred As Boolean = False

        If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Mentations\MentationsNew.exe") OrElse System.IO.File.Exists(Application.StartupPath & "\MentationsNew.exe") Then
            Try
                ' The current Mentations.exe must be out of the way first, because File.Move fails
                ' when its target already exists. If deleting it throws, it is renamed to
                ' MentationsOld.exe instead, after any earlier MentationsOld.exe is removed so
                ' that name is free.
                Try
                    If System.IO.File.Exists(Application.StartupPath & "\Mentations.exe") Then
                        System.IO.File.Delete(Application.StartupPath & "\Mentations.exe")
                    End If
                Catch ex As Exception
                    If System.IO.File.Exists(Application.StartupPath & "\MentationsOld.exe") Then
                        System.IO.File.Delete(Application.StartupPath & "\MentationsOld.exe")
                    End If

                    ' An exception thrown here skips the rest of the update and reaches the outer
                    ' handlers below.
                    Rename(Application.StartupPath & "\Mentations.exe", Application.StartupPath & "\MentationsOld.exe")
                End Try

                Application.DoEvents()

                ' The copy in the common application data folder takes precedence when both copies
                ' exist.
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Mentations\MentationsNew.exe") Then
                    System.IO.File.Move(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Mentations\MentationsNew.exe", Application.StartupPath & "\Mentations.exe")
                ElseIf System.IO.File.Exists(Application.StartupPath & "\MentationsNew.exe") Then
                    Rename(Application.StartupPath & "\MentationsNew.exe", Application.StartupPath & "\Mentations.exe")
                End If

                Application.DoEvents()

            Catch ex As System.IO.IOException
                errOccurred = True

                MessageBox.Show("Please reboot your system in order to use the new version of Mentations.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                errOccurred = True

                ' Only applies on major version 6 and up. The message is lowercased before
                ' matching, so the check ignores case. A match shows only the administrator hint,
                ' and Exit Sub also skips the generic error box.
                If Environment.OSVersion.Version.Major >= 6 Then
                    If ex.Message.ToLower() Like "*access to the path*" OrElse ex.Message.ToLower() Like "*procedure call or argument is not valid*" Then
                        MessageBox.Show("The Mentations update requires administrator privileges in order to continue. Therefore, please restart Mentations by right-clicking on it (i.e., MentationsLauncher.exe) and choosing the ""Run as administrator"" option.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If

                ' Display descriptive error message
                MessageBox.Show(ex.Source & ": " & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        ' Shell does not wait, so the launcher ends as soon as Mentations.exe has been started.
        If Not errOccurred Then
            If System.IO.File.Exists(Application.StartupPath & "\Mentations.exe") Then
                Shell(Application.StartupPath & "\Mentations.exe", vbNormalFocus)
            Else
                MessageBox.Show("Could not find the Mentations executable - please make sure it is located in the same directory as MentationsLauncher.exe", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

End Module
