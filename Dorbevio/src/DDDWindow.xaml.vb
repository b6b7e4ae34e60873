' Shows a separately hosted 3D view of the dancers on the floor, drawn with SharpGL into View2.
' ViewInit takes the control's OpenGL context and stores it as GlPrimary. DDDSquare packs each
' dancer's number, facing and floor position into GlMsg for the current step, then calls
' DDDUpdate. The camera keeps a pitch (VScroll) and a yaw (HScroll) in 9-degree steps. Buttons,
' clicks on the floor overlay and a repeating timer change those values, and each change is passed
' to DDDUpdate.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Windows.Threading
Imports SharpGL
Public Class DanceViewWindow
    ''' <summary>
    ''' Pitch in degrees, kept between -90 and 0. It starts at -63, a multiple of 9, so 9-degree
    ''' steps land exactly on both limits: -63+7*9=0 and -63-3*9=-90.
    ''' </summary>
    Private VScroll As Integer
    ''' <summary>
    ''' Yaw in degrees, kept between -180 and 180.
    ''' </summary>
    Private HScroll As Integer
    ''' <summary>
    ''' While the timer runs, the last digit of its interval in milliseconds (151–154) encodes the
    ''' direction to keep rotating.
    ''' </summary>
    Private ViewTimer As New DispatcherTimer
    Private Main As MainWindow = Application.Current.MainWindow

    Private Sub DDDWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DDDExtern = 1
        ' Sets the default camera tilt; a click in the centre of the floor overlay restores this
        ' value.
        VScroll = -63
        GrdFloorTop.Background = Media.Brushes.Transparent
        AddHandler ViewTimer.Tick, AddressOf ViewTimer_Tick
        ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 150)
        ViewTimer.Stop()
    End Sub

    Private Sub DDDWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        ' Unless the program is shutting down, the window is only hidden and the close is
        ' cancelled, so the same window and GL context can be shown again.
        If ShutDown = False Then
            Visibility = System.Windows.Visibility.Hidden
            DDDExtern = 1
            e.Cancel = 1
        End If
    End Sub

    Private Sub DDDWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        On Error Resume Next
        'keeps the window nearly square
        Me.Width = ActualHeight * 0.95
        ' The view is redrawn here only while the DDDFloor element is not visible.
        If DDDFloor.Visibility <> Visibility.Visible Then DDDUpdate(View2, VScroll, HScroll)
    End Sub

    Private Sub ViewInit(sender As Object, args As SharpGL.SceneGraph.OpenGLEventArgs)
        'initializes first view using GlTertiary
        Dim Light0 As Integer() = New Integer(3) {}
        On Error Resume Next
        GlTertiary = args.OpenGL
        GlTertiary.ClearColor(0.25, 0.25, 0.4, 1.0)  'Clear To gray
        GlTertiary.ClearDepth(1.0)               'Enables Clearing Of The Depth Buffer
        GlTertiary.Enable(OpenGL.GL_DEPTH_TEST)               'Enables Depth Testing
        GlTertiary.Enable(OpenGL.GL_COLOR_MATERIAL)
        GlTertiary.ColorMaterial(OpenGL.GL_FRONT_AND_BACK, OpenGL.GL_AMBIENT_AND_DIFFUSE)
        GlTertiary.Enable(OpenGL.GL_LIGHTING)
        GlTertiary.Enable(OpenGL.GL_LIGHT0)
        Light0(0) = 10
        Light0(1) = 10
        Light0(2) = 10
        Light0(3) = 1                      'enable number 0 light (white)
        ' A fourth component of 1 makes this a positional light rather than a directional one.
        GlTertiary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_POSITION, Light0) 'change light # 0 to position 10,10,10
        Light0(0) = -1
        Light0(1) = -1
        Light0(2) = -1                  'third array light value
        GlTertiary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_DIRECTION, Light0) 'Setup the spot direction
        GlTertiary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_CUTOFF, 40)  'cutoff!
        GlTertiary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_EXPONENT, 4) 'exponent

        ' The viewport is fixed at 333x333 pixels and does not follow the window size.
        GlTertiary.Viewport(0, 0, 333, 333)                 ' set viewing to 333x333 view window
        GlTertiary.MatrixMode(OpenGL.GL_PROJECTION)
        GlTertiary.LoadIdentity()                    'load an identity matrix
        GlTertiary.Perspective(45.0, 1.0, 0.5, 200.0) '45 Degree Fovy, AspectRatio, Z near, Z Far
        GlTertiary.MatrixMode(OpenGL.GL_MODELVIEW)
        GlTertiary.LoadIdentity()                    'doing stuff to the MODELVIEW matrix from now on.
        GlTertiary.MakeCurrent()

        ' ViewDraw only draws when its context is GlPrimary, so drawing waits until this
        ' initialisation has run.
        GlPrimary = GlTertiary
    End Sub

    Private Sub ViewDraw(sender As Object, args As SharpGL.SceneGraph.OpenGLEventArgs)


        On Error Resume Next
        ' Each frame redraws the display lists that DDDUpdate compiled into this view's context.
        If View2.IsVisible And GlPrimary Is args.OpenGL Then DDDDraw(View2, VScroll, HScroll)
    End Sub

    Sub DDDSquare()
        Dim txta As String = ""
        On Error Resume Next
        ' A white speed label during a run skips each even step other than the last (CallLen), so
        ' only odd steps and the final step are rendered. When nothing is running, the white label
        ' is reset to black and drawing continues.
        If Main.LbSpeed.Foreground Is Media.Brushes.White Then
            Select Case MRun
                Case False
                    Main.LbSpeed.Foreground = Media.Brushes.Black
                Case True
                    If CStep <> CallLen And Int(CStep / 2) * 2 = CStep Then Exit Sub
            End Select
        End If
        ' DBusy stays True until DDDUpdate returns.
        DBusy = True
        Dim DN As Integer
        Dim CN As Integer
        Dim tx As Double
        Dim X1 As Integer
        Dim Y1 As Integer
        Dim C1 As Integer
        Dim C2 As Integer
        For DN = 1 To DcNum

            ' In heads-only or CP mode, dancers 12, 14, 22 and 24 are written with facing 00 and
            ' position 9999 and are otherwise skipped.
            If Main.ChkHeadsOnly.IsChecked Or CPMode = True Then
                Select Case ExDancer(DN)
                    Case 12, 14, 22, 24
                        txta = txta & Format(ExDancer(DN), "00") & "009999"
                        GoTo L1
                End Select
            End If

            ' With ExIterate 2, an in-between frame is drawn at the midpoint of the previous and
            ' current step. For example, X values of 400 and 600 give 500.
            If CStep > 0 And ExIterate = 2 Then
                'calc values...
                X1 = (ExFrames(CStep, DN, 0) + ExFrames(CStep - 1, DN, 0)) * 0.5
                Y1 = (ExFrames(CStep, DN, 1) + ExFrames(CStep - 1, DN, 1)) * 0.5
                C1 = ExFrames(CStep - 1, DN, 2)
                C2 = ExFrames(CStep, DN, 2)

                ' A change of one or less keeps the old facing; a gap of 16 or more is treated as
                ' crossing the wrap and adds 32 before halving, e.g. 30 and 2 give 32.
                Select Case C2 - C1
                    Case -1 To 1
                        CN = C1
                    Case Else
                        If C2 > C1 Then
                            If C2 - C1 < 16 Then CN = Int((C1 + C2) * 0.5) Else CN = Int((C1 + C2 + 32) * 0.5)
                        Else
                            If C1 - C2 < 16 Then CN = Int((C1 + C2) * 0.5) Else CN = Int((C1 + C2 + 32) * 0.5)
                        End If
                End Select
            Else    '    .. or load them w/o average:
                X1 = ExFrames(CStep, DN, 0)
                Y1 = ExFrames(CStep, DN, 1)
                CN = ExFrames(CStep, DN, 2)
            End If
            If DcNum = 8 Then
                tx = GrdDDD.ActualWidth / 4900
            Else
                tx = GrdDDD.ActualWidth / 7000
            End If
            ' Each dancer adds eight characters: a two-digit dancer number, a two-digit facing,
            ' then X and Y divided by 100 and offset by 10. For example, X=500 is written as "15"
            ' and X=-300 as "07".
            txta = txta & Format(ExDancer(DN), "00") & Format(CN, "00") & Format(X1 / 100 + 10, "00") & Format(Y1 / 100 + 10, "00")
L1:     Next
        GlMsg = txta
        DDDUpdate(View2, VScroll, HScroll)
        DBusy = False
    End Sub

    Private Sub DDDTilt(sender As Object, e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        Dim N As Button = sender
        Select Case N.Name
            Case "BtViewN"  'pitch - is like nodding yes
                ' Each button moves the camera by 9 degrees and redraws only when the new value
                ' stays within its limit.
                If VScroll < 0 Then VScroll = VScroll + 9 : DDDUpdate(View2, VScroll, HScroll)
            Case "BtViewS"
                If VScroll > -90 Then VScroll = VScroll - 9 : DDDUpdate(View2, VScroll, HScroll)
            Case "BtViewW"  'yaw - is like shaking your head no
                If HScroll > -180 Then HScroll = HScroll - 9 : DDDUpdate(View2, VScroll, HScroll)
            Case "BtViewE"
                If HScroll < 180 Then HScroll = HScroll + 9 : DDDUpdate(View2, VScroll, HScroll)
        End Select
    End Sub

    Private Sub GrdFloorTop_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GrdFloorTop.MouseDown
        'mouse click moves camera to that point
        On Error Resume Next
        Dim X1 As Integer
        Dim Y1 As Integer
        Dim D As Integer
        Dim Direction As Integer
        X1 = e.GetPosition(GrdFloorTop).X
        Y1 = e.GetPosition(GrdFloorTop).Y
        ' Both coordinates are compared with the overlay's width, so the click regions are
        ' fractions of the width.
        D = GrdFloorTop.ActualWidth
        ' A click in the central 30–70% square resets the camera. Clicks in the outer quarters,
        ' with the other coordinate inside the middle band, choose a rotation direction. Clicks in
        ' the 25–30% gaps or the corners do nothing.
        If X1 > D * 0.3 And X1 < D * 0.7 Then
            If Y1 > D * 0.3 And Y1 < D * 0.7 Then
                VScroll = -63
                HScroll = 0
                DDDUpdate(View2, VScroll, HScroll)
                Exit Sub
            Else
                If Y1 < D * 0.25 Then Direction = 2
                If Y1 > D * 0.75 Then Direction = 1
            End If
        End If
        If Y1 > D * 0.3 And Y1 < D * 0.7 Then
            If X1 < D * 0.25 Then Direction = 3
            If X1 > D * 0.75 Then Direction = 4
        End If
        If Direction > 0 Then
            'tells the window to rotate in the right direction
            ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 150 + Direction)
            ViewTimer.Start()
        End If

    End Sub

    Private Sub ViewTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' VScroll=View pitch direction, HScroll is view yaw direction
        On Error Resume Next
        ' Each tick moves the camera 9 degrees in the encoded direction. At the limit the timer
        ' stops itself; otherwise it keeps going until the mouse button is released.
        Select Case ViewTimer.Interval.Milliseconds
            Case 151 'up
                If VScroll > -90 Then
                    VScroll = VScroll - 9
                Else
                    ViewTimer.Stop() : Exit Sub
                End If
                DDDUpdate(View2, VScroll, HScroll)
            Case 152 'down
                If VScroll < 0 Then
                    VScroll = VScroll + 9
                Else
                    ViewTimer.Stop() : Exit Sub
                End If
                DDDUpdate(View2, VScroll, HScroll)
            Case 153    'right
                If HScroll > -180 Then
                    HScroll = HScroll - 9
                Else
                    ViewTimer.Stop() : Exit Sub
                End If
                DDDUpdate(View2, VScroll, HScroll)
            Case 154    'left
                If HScroll < 180 Then
                    HScroll = HScroll + 9
                Else
                    ViewTimer.Stop() : Exit Sub
                End If
                DDDUpdate(View2, VScroll, HScroll)
        End Select
    End Sub

    Private Sub GrdFloorTop_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GrdFloorTop.MouseUp
        ' Releasing the mouse ends any rotation started by GrdFloorTop_MouseDown.
        ViewTimer.Stop()
    End Sub

    Private Sub DDDScroll_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DDDScroll.PreviewMouseUp
        On Error Resume Next
        ' The slider may only drive the main window when nothing is executing, running or loading.
        ' Otherwise it snaps back to the main window's DrawScroll value, undoing the user's drag.
        If Exec = 0 And MRun = False And MLoad = False Then
            Main.SyncDrawScroll()
        Else
            DDDScroll.Value = Main.DrawScroll.Value
        End If
    End Sub

End Class
