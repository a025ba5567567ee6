''' <summary>
''' Keeps option values as string triples of section, name and value in one table of a DataSet,
''' stored as XML in MentationsScreensaverConfig.ini beside the executable. The constructor loads
''' that file if it exists; otherwise it builds the table, seeds two General defaults and writes the
''' file at once. GetSetting and PutSetting both find a row by filtering the table's default view on
''' section and name, and PutSetting updates the first match or appends a new row. Changes stay in
''' memory until SaveSettings writes the whole DataSet back.
''' </summary>
Public Class clsSettings
    Implements IDisposable

    Private mbDisposed As Boolean = False

    Private msConfigFileName As String = Application.StartupPath & "\MentationsScreensaverConfig.ini"
    Private mdsConfigOptions As DataSet = Nothing

    Public Sub New()
        mdsConfigOptions = New DataSet("ConfigOptions")

        If System.IO.File.Exists(msConfigFileName) Then
            ' The table named ConfigValues, which both accessors look up by name, comes from
            ' whatever the file holds.
            mdsConfigOptions.ReadXml(msConfigFileName)
        Else 'If the settings file doesn't exist, create it with default settings
            Dim dt As DataTable = New DataTable("ConfigValues")
            dt.Columns.Add("OptionSection", Type.GetType("System.String"))
            dt.Columns.Add("OptionName", Type.GetType("System.String"))
            dt.Columns.Add("OptionValue", Type.GetType("System.String"))
            mdsConfigOptions.Tables.Add(dt)

            Dim sMentationsLocation As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Mentations\MentationsLauncher.exe"
            PutSetting("General", "MentationsLocation", sMentationsLocation)
            PutSetting("General", "StartMentations", "False")

            ' Writing the defaults now means the next construction takes the ReadXml branch.
            SaveSettings()
        End If
    End Sub

    Friend Function GetSetting(ByVal sOptionSection As String, ByVal sOptionName As String) As String
        Dim dv As DataView = mdsConfigOptions.Tables("ConfigValues").DefaultView
        Dim sOptionValue As String = ""

        ' Both accessors share this default view and set a new filter on every call, so an earlier
        ' lookup's filter never carries over.
        dv.RowFilter = "OptionSection='" & sOptionSection & "' And OptionName='" & sOptionName & "'"

        If dv.Count > 0 Then
            ' Only the first matching row is read, and an unknown section or name returns an empty
            ' string.
            sOptionValue = dv.Item(0)("OptionValue")
        End If

        Return sOptionValue
    End Function

    Friend Sub PutSetting(ByVal sOptionSection As String, ByVal sOptionName As String, ByVal sOptionValue As String)
        Try
            Dim dv As DataView = mdsConfigOptions.Tables("ConfigValues").DefaultView

            dv.RowFilter = "OptionSection='" & sOptionSection & "' And OptionName='" & sOptionName & "'"

            If dv.Count > 0 Then
                dv.Item(0)("OptionValue") = sOptionValue
            Else
                Dim dr As DataRow = mdsConfigOptions.Tables("ConfigValues").NewRow
                dr("OptionSection") = sOptionSection
                dr("OptionName") = sOptionName
                dr("OptionValue") = sOptionValue
                mdsConfigOptions.Tables("ConfigValues").Rows.Add(dr)
            End If
        Catch ex As Exception
            ' Any other failure is shown in a message box and then swallowed, so the caller never
            ' learns that the value was not stored.
            If Not ex.Message = "Handle is not initialized." Then
                MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    Friend Sub SaveSettings()
        mdsConfigOptions.WriteXml(msConfigFileName)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The flag makes a second Dispose call do nothing.
        If Not mbDisposed Then
            mbDisposed = True
            Me.Finalize()
            System.GC.SuppressFinalize(Me)
        End If
    End Sub

End Class
