''' <summary>
''' An options dialog for two settings: whether to start Mentations, and where its launcher is. The
''' form creates its own clsSettings when it is built, so the settings file is read, or created with
''' defaults, before Load copies both values into the controls. OK checks the path and then writes
''' both values and saves the file, Cancel closes without saving, and Closing disposes the settings
''' object. The browse button changes the path only through a file dialog, and tooltips show help
''' text or the current path.
''' </summary>
Public Class frmOptions

    Private mobjSettings As New clsSettings
    Private mtip As New ToolTip

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The check is a case-insensitive suffix match: "C:\Apps\MentationsLauncher.EXE" passes,
        ' but "C:\Apps\Launcher.exe" fails and the dialog stays open.
        If lblMentationsLocationInput.Text.ToLower Like "*mentationslauncher.exe" Then
            ' Boolean.ToString stores "True" or "False", which CBool reads back in Load.
            mobjSettings.PutSetting("General", "StartMentations", chkStartMentations.Checked.ToString)
            mobjSettings.PutSetting("General", "MentationsLocation", lblMentationsLocationInput.Text)

            mobjSettings.SaveSettings()

            Me.Close()
        Else
            MessageBox.Show("The Mentations launcher location provided is not valid.  Please correct.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The box starts checked when the setting is missing or empty.
        Dim bStartMentations As Boolean = True
        Dim sStartMentations As String = mobjSettings.GetSetting("General", "StartMentations")

        If Not sStartMentations = "" Then
            ' CBool throws on text that is not a boolean.
            bStartMentations = CBool(sStartMentations)
        End If

        chkStartMentations.Checked = bStartMentations
        lblMentationsLocationInput.Text = mobjSettings.GetSetting("General", "MentationsLocation")
    End Sub

    Private Sub frmOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        mobjSettings.Dispose()
    End Sub

    Private Sub btnMentationsLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMentationsLocation.Click
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ofd = New OpenFileDialog() 'Fix for bug in .Net.  See knowledge base article http://support.microsoft.com/?scid=kb%3Ben-us%3B820870&x=17&y=14

        Try
            ' "C:\Apps\MentationsLauncher.exe" gives "C:\Apps"; a path with no backslash makes
            ' LastIndexOf return -1, Substring throws, and the dialog keeps its default folder.
            ofd.InitialDirectory = lblMentationsLocationInput.Text.Substring(0, lblMentationsLocationInput.Text.LastIndexOf("\"))
        Catch
            'Shouldn't happen, but lets make sure that it doesn't
        End Try

        ' Only files with exactly this name are listed, so a pick from the dialog always passes
        ' the OK check.
        ofd.Filter = "Mentations Launcher|MentationsLauncher.exe"
        ofd.FilterIndex = 1
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True

        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            lblMentationsLocationInput.Text = ofd.FileName
        End If
    End Sub

    Private Sub btnMentationsLocation_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMentationsLocation.MouseHover
        mtip.SetToolTip(btnMentationsLocation, "Click here to change the Mentations launcher location shown.")
    End Sub

    Private Sub lblMentationsLocationInput_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMentationsLocationInput.MouseHover
        ' The text is set again on each hover, so the tooltip shows the current path even after
        ' browsing.
        mtip.SetToolTip(lblMentationsLocationInput, lblMentationsLocationInput.Text)
    End Sub
End Class
