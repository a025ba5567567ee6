Public Class frmSreensaver

    Private mrecScreensaver As Rectangle
    Private mpntMouseXY As Point
    Private miPreviewWindowHandle As Integer

    Public Sub New(ByVal iPreviewWindowHandle As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Zero means full screen. Nonzero means the form is shown in the preview window.
        miPreviewWindowHandle = iPreviewWindowHandle

        ' Set the window state to normal if this screensaver is appearing in preview window
        If miPreviewWindowHandle <> 0 Then
            ' Overrides the designer's Maximized state so the form does not fill the screen in
            ' preview.
            Me.WindowState = FormWindowState.Normal
        End If

        AddHandler Me.Load, AddressOf frmSreensaver_Load

    End Sub

    Private Declare Function GetClientRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    Private Sub frmSreensaver_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        If miPreviewWindowHandle <> 0 Then
            Dim recPreview As RECT

            ' Show the form inside the preview window, at the size of its client area
            Call SetParent(Me.Handle.ToInt32, miPreviewWindowHandle)
            Call GetClientRect(miPreviewWindowHandle, recPreview)
            mrecScreensaver = New Rectangle(0, 0, recPreview.right - recPreview.left, recPreview.bottom - recPreview.top)
            Me.Bounds = mrecScreensaver
        Else
            mrecScreensaver = Screen.PrimaryScreen.Bounds
        End If

        ' Only a move away from where the pointer is now closes the form
        mpntMouseXY = Me.PointToClient(Cursor.Position)

        Call ResizePicture()
        Call SetPictureLocation()

        tmrScreensaver.Start()

    End Sub

    ''' <summary>
    ''' Fires every 10000 ms. SynchronizingObject = Me runs this on the UI thread, so controls can
    ''' be touched here.
    ''' </summary>
    Private Sub tmrScreensaver_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrScreensaver.Elapsed

        Call SetPictureLocation()

    End Sub

    Private Sub frmSreensaver_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        If mpntMouseXY.X <> e.X OrElse mpntMouseXY.Y <> e.Y Then
            ' Mouse movement ends only the full-screen run. The preview stays open.
            If miPreviewWindowHandle = 0 Then
                Me.Close()
            End If
        End If

    End Sub

    Private Sub frmSreensaver_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Me.Close()

    End Sub

    ''' <summary>
    ''' Random.Next(n) returns 0 to n - 1, so the picture's top-left corner lands inside
    ''' mrecScreensaver.
    ''' </summary>
    Private Sub SetPictureLocation()

        Dim rnd As New Random

        ' Set the location of the picture box
        Me.picMentations.Location = New Point(rnd.Next(mrecScreensaver.Width), rnd.Next(mrecScreensaver.Height))

        ' Make sure this form appears on top
        If miPreviewWindowHandle = 0 Then
            Call Me.BringToFront()
        End If
    End Sub

    Private Sub ResizePicture()

        Dim dblScaleFactor As Double

        ' Scales relative to a 1024-pixel-wide form. At 1920 wide the factor is 1.875, so the
        ' 296-pixel image becomes 555.
        dblScaleFactor = Me.Width / 1024

        Me.picMentations.Width = Me.picMentations.Width * dblScaleFactor
        Me.picMentations.Height = Me.picMentations.Height * dblScaleFactor

    End Sub

#Region " Private Structures "
    ''' <summary>
    ''' Matches the Win32 RECT layout that GetClientRect fills.
    ''' </summary>
    Private Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure
#End Region

End Class
