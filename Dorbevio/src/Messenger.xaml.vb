' A reusable modal message box that shows a text, a mark symbol, a chosen set of buttons and
' optionally an input box, then reports the user's choice through shared values outside the class.
' A caller puts the body text in Msg and calls ShowMessage, which lays out the window, starts a
' half-second timer and blocks in ShowDialog. Any button, the Enter key or a code placed in
' MsgClick writes a result of 1 to 5 into MsgCode, hides the window and restores default captions
' through ResetState. Msg carries the text in and, after OK or Enter, may carry the input text or
' import flags back out. LoadMessenger must run once before the first ShowMessage.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MessengerWindow
  ''' <summary>
  ''' Base size in unscaled units. ShowMessage multiplies both by Scale, so Scale 1.5 gives a 540 by
  ''' 315 window.
  ''' </summary>
  Dim MsgWidth As Integer = 360
  Dim MsgHeight As Integer = 210
  ''' <summary>
  ''' 1 to 5 stand for Cancel, OK, No, Yes and Ignore, matching MsgCode, and 6 is the input box.
  ''' Enter reports this value as the result.
  ''' </summary>
  Dim MsgFocus As Integer = 0
  ''' <summary>
  ''' Bit mask decoded by ShowButton: 1 Cancel, 2 OK, 4 No, 8 Yes, 16 Ignore, 32 input box.
  ''' </summary>
  Dim MsgButton As Integer = 0
  Dim MsgMode As Integer = 0
  ''' <summary>
  ''' Polls MsgClick while ShowDialog blocks, so code outside the window can press a button.
  ''' </summary>
  Dim MsgTimer As New System.Windows.Threading.DispatcherTimer
  ''' <summary>
  ''' Set only by LoadMessenger. OptReplace_Checked tests it so the alias box stays disabled until
  ''' setup has run.
  ''' </summary>
  Dim MsgLoaded As Boolean
  Dim Main As MainWindow = Application.Current.MainWindow

  ''' <summary>
  ''' One-time setup. A second call would attach the tick handler twice and add every list item
  ''' again.
  ''' </summary>
  Public Sub LoadMessenger()
    On Error Resume Next
    MsgLoaded = True
    AddHandler MsgTimer.Tick, AddressOf MsgTimer_Tick
    MsgTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
    ' Stays stopped until ShowMessage starts it just before showing the window.
    MsgTimer.Stop()

    ResetState()

    ' The first constructor arguments are not consecutive (7, 9), so SelectedIndex cannot stand in
    ' for them.
    Messenger.ComSetProg.Items.Add(New ListItem(0, "", "ANY"))
    Messenger.ComSetProg.Items.Add(New ListItem(1, "", "MS"))
    Messenger.ComSetProg.Items.Add(New ListItem(2, "", "PLUS"))
    Messenger.ComSetProg.Items.Add(New ListItem(3, "", "A1"))
    Messenger.ComSetProg.Items.Add(New ListItem(4, "", "A2"))
    Messenger.ComSetProg.Items.Add(New ListItem(7, "", "EXTRA"))
    Messenger.ComSetProg.Items.Add(New ListItem(9, "", "CUSTOM"))
    Messenger.ComSetProg.SelectedIndex = 0

    ' Order differs from the first argument too: SINGING sits at index 1 but carries 7.
    ComSetType.Items.Add(New ListItem(0, "", "ROUTINE"))
    ComSetType.Items.Add(New ListItem(7, "", "SINGING"))
    ComSetType.Items.Add(New ListItem(6, "", "OPENER"))
    ComSetType.Items.Add(New ListItem(1, "", "SETUP"))
    ComSetType.Items.Add(New ListItem(2, "", "ZERO"))
    ComSetType.Items.Add(New ListItem(3, "", "EQUIVALENT"))
    ComSetType.Items.Add(New ListItem(4, "", "CONVERSION"))
    ComSetType.Items.Add(New ListItem(5, "", "GETOUT"))
    ComSetType.Items.Add(New ListItem(8, "", "2-COUPLE"))
    ComSetType.SelectedIndex = 0

  End Sub

  ''' <summary>
  ''' Cancelling the close keeps the window alive for the next ShowMessage. Only a set ShutDown lets
  ''' it close.
  ''' </summary>
  Private Sub MessengerWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    On Error Resume Next
    If ShutDown = False Then
      e.Cancel = True
    End If
  End Sub

  ''' <summary>
  ''' Escape dismisses the box with MsgCode cleared. Handled stops the key from travelling further.
  ''' </summary>
  Private Sub Messenger_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
    On Error Resume Next
    ' Converts the WPF key to a Win32 virtual-key code so it can be compared with Forms.Keys
    ' values.
    Select Case KeyInterop.VirtualKeyFromKey(e.Key)
      Case Forms.Keys.Escape
        MsgCode = False
        Me.Hide()
        ResetState()
        e.Handled = True
    End Select
  End Sub

  Private Sub MessengerWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    On Error Resume Next
  End Sub

  ''' <summary>
  ''' MsgClick uses the same 1 to 5 numbering as MsgCode. The Topmost reset every 500 ms keeps the
  ''' box above the other windows.
  ''' </summary>
  Private Sub MsgTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
    On Error Resume Next
    If MsgClick > 0 Then
      Select Case MsgClick
        Case 1 : BtMCancelClick()
        Case 2 : BtMOKClick()
        Case 3 : BtMNoClick()
        Case 4 : BtMYesClick()
        Case 5 : BtMIgnoreClick()
      End Select
      MsgTimer.Stop()
    End If
    ' Every close path hides the window, so this clears any pending click before the next show and
    ' stops polling.
    If Me.Visibility = Visibility.Hidden Then
      MsgClick = False
      MsgTimer.Stop()
    End If
    Me.Topmost = True
  End Sub

  ''' <summary>
  ''' Gives keyboard focus to the element named by MsgFocus and tints a chosen button with LabMCol's
  ''' background. Any other value leaves every button grey.
  ''' </summary>
  Public Sub SetFocusK()
    On Error Resume Next
    UnMarkButtons()
    Select Case MsgFocus
      Case 1 : Keyboard.Focus(BtMCancel) : BtMCancel.Background = LabMCol.Background
      Case 2 : Keyboard.Focus(BtMOK) : BtMOK.Background = LabMCol.Background
      Case 3 : Keyboard.Focus(BtMNo) : BtMNo.Background = LabMCol.Background
      Case 4 : Keyboard.Focus(BtMYes) : BtMYes.Background = LabMCol.Background
      Case 5 : Keyboard.Focus(BtMIgnore) : BtMIgnore.Background = LabMCol.Background
      Case 6
        Dim scope As DependencyObject = New DependencyObject()
        ' Setting the scope's focused element makes the input box the logical focus as well as the
        ' keyboard focus.
        scope = FocusManager.GetFocusScope(TxtMInput)
        FocusManager.SetFocusedElement(scope, TxtMInput)
        Keyboard.Focus(TxtMInput)
    End Select
  End Sub

  Private Sub UnMarkButtons()
    On Error Resume Next
    BtMCancel.Background = Brushes.LightGray
    BtMOK.Background = Brushes.LightGray
    BtMNo.Background = Brushes.LightGray
    BtMYes.Background = Brushes.LightGray
    BtMIgnore.Background = Brushes.LightGray
  End Sub

  Private Sub MessengerWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
    On Error Resume Next
    Select Case e.Key
      Case Input.Key.Escape
        Main.CloseAll(False)

      Case Input.Key.Enter
        ' On cases 1 to 5 the dialog ends with the focused button as the result, just as if it
        ' were clicked. Case 6 only copies the text and leaves the window open.
        Select Case MsgFocus
          Case 1, 2, 3, 4, 5
            If MsgFocus = 2 And TxtMInput.Visibility = Visibility.Visible Then
              Msg = Trim(TxtMInput.Text)
            End If
            MsgCode = MsgFocus
            Hide()
            ResetState()
          Case 6
            Msg = Trim(TxtMInput.Text)

        End Select
    End Select
  End Sub

  ''' <summary>
  ''' Mode 1 blanks the mark. Values outside 1 to 4 leave the previous symbol and colour in place.
  ''' </summary>
  Private Sub ShowImage(Index As Integer)
    On Error Resume Next
    Select Case Index
      Case 1
        LabMark.Content = ""
      Case 2
        LabMark.Content = "?"
        LabMark.Foreground = Brushes.White
      Case 3
        LabMark.Content = "!"
        LabMark.Foreground = Brushes.White
      Case 4
        LabMark.Content = "X"
        LabMark.Foreground = Brushes.Red
    End Select
  End Sub

  Private Sub ShowButton(Index As Integer)
    On Error Resume Next
    ' Everything is hidden first so buttons left over from a previous call do not stay visible.
    ' The input box uses Hidden, not Collapsed, so its space is kept.
    BtMCancel.Visibility = Visibility.Collapsed
    BtMCancel.Background = Brushes.LightGray
    BtMOK.Visibility = Visibility.Collapsed
    BtMOK.Background = Brushes.LightGray
    BtMNo.Visibility = Visibility.Collapsed
    BtMNo.Background = Brushes.LightGray
    BtMYes.Visibility = Visibility.Collapsed
    BtMYes.Background = Brushes.LightGray
    BtMIgnore.Visibility = Visibility.Collapsed
    BtMIgnore.Background = Brushes.LightGray
    TxtMInput.Visibility = Visibility.Hidden

    ' Bits are tested from highest to lowest and subtracted. For example, 42 shows the input box
    ' (42-32=10), then Yes (10-8=2), then OK.
    If Index > 31 Then
      TxtMInput.Visibility = Visibility.Visible
      Index = Index - 32
    End If
    If Index > 15 Then
      BtMIgnore.Visibility = Visibility.Visible
      Index = Index - 16
    End If
    If Index > 7 Then
      BtMYes.Visibility = Visibility.Visible
      Index = Index - 8
    End If
    If Index > 3 Then
      BtMNo.Visibility = Visibility.Visible
      Index = Index - 4
    End If
    If Index > 1 Then
      BtMOK.Visibility = Visibility.Visible
      Index = Index - 2
    End If
    If Index > 0 Then
      BtMCancel.Visibility = Visibility.Visible
    End If

  End Sub

  ''' <summary>
  ''' Applies only while the sender label reads "Enter Host Code". It keeps the letters A to Z,
  ''' uppercased, so "ab1c" becomes "ABC".
  ''' </summary>
  Private Sub TxtMInputChanged()
    On Error Resume Next
    If LabMSender.Content.ToString = "Enter Host Code" Then
      Dim Ctr As Integer
      Dim txtTest As String
      Dim ctlNewValue As String = ""
      On Error Resume Next
      ' Ignore when loading the form.
      If IsLoad Then
        Exit Sub
      End If

      txtTest = TxtMInput.Text

      ' Text longer than six characters is left unfiltered.
      If Len(TxtMInput.Text) > 6 Then
        Exit Sub
      End If

      ' Strip out unwanted characters.
      For Ctr = 1 To Len(txtTest)
        If Asc(UCase(Mid$(txtTest, Ctr, 1))) > 64 And Asc(UCase(Mid$(txtTest, Ctr, 1))) < 91 Then
          ctlNewValue = ctlNewValue & UCase(Mid$(txtTest, Ctr, 1))
        End If
      Next Ctr
      ' Replace the text.
      IsLoad = True
      TxtMInput.Text = ctlNewValue
      ' The caret goes to the end so typing continues after the filtered text.
      TxtMInput.CaretIndex = Len(ctlNewValue)
      IsLoad = False
    End If
  End Sub

  Public Sub ShowMessage(Mode As Integer, Buttons As Integer, Focus As Integer, Sender As String, Input As String)
    On Error Resume Next
    MsgMode = Mode
    MsgButton = Buttons

    ' Focus 9 and 10 show an extra panel and then focus OK. Other values are used directly.
    Select Case Focus
      Case 9
        GrdRoutSave.Visibility = Visibility.Visible
        MsgFocus = 2
      Case 10
        GrdVoiceImport.Visibility = Visibility.Visible
        MsgFocus = 2
      Case Else
        MsgFocus = Focus
    End Select

    LabMSender.Content = Sender

    ' Each named case replaces only the captions it lists. ResetState restores Cancel, Yes, No and
    ' Ignore after the dialog ends.
    Select Case Sender
      Case "CloseAll"
        BtMYes.Content = "End Dorbevio"
      Case "Duplicate Name"
        BtMYes.Content = "Replace saved Call"
        BtMNo.Content = "Do not save"
      Case "Select Edition"
        BtMYes.Content = "Verson 2.0"
        BtMNo.Content = "Version 1.26"
      Case "Transfer"
        BtMYes.Content = "All"
        BtMNo.Content = "None"
        BtMIgnore.Content = "Select Individually"
      Case "Manual Formation"
        BtMYes.Content = "Try Another"
        BtMYes.ToolTip = "CANCEL AND SELECT ANOTHER FORMATION"
        BtMNo.Content = "Go Manual"
        BtMNo.ToolTip = "CONTINUE IN MANUAL MODE"
        BtMIgnore.Content = "Search All"
        BtMIgnore.ToolTip = "RETRY, SEARCHING ALL FORMATIONS"
      Case "Save Manual"
        BtMCancel.Content = "Do not Save Call"
      Case "Found Formation"
        BtMNo.Content = "Continue Manual"
      Case "ShowHelp"
        BtMYes.Content = "Always at Startup"
        BtMNo.Content = "Only on Demand"
      Case "Split Mode"
        BtMCancel.Content = "Cancel"
        BtMNo.Content = "Temporarily"
        BtMYes.Content = "Always"
      Case Else
        BtMCancel.Content = "Cancel"
        BtMOK.Content = "OK"
        BtMNo.Content = "No"
        BtMYes.Content = "Yes"
        BtMIgnore.Content = "Ignore"
    End Select
    TxtMInput.Text = Input
    ' The body is read from Msg and Msg is then cleared, so any text there afterwards comes only
    ' from OK or Enter.
    BlkMMessage.Text = Msg
    ' A MsgCode of 10 or more set by the caller is kept. Otherwise it starts as the Focus value,
    ' so 9 stays 9.
    If MsgCode < 10 Then
      MsgCode = Focus
    End If
    Msg = ""
    Me.Width = MsgWidth * Scale
    Me.Height = MsgHeight * Scale
    ' Font scales by the same ratio as the height, which is 11 times Scale.
    Me.FontSize = 11 * Me.Height / MsgHeight

    ' -1 keeps the current position, 0 centres over the main window, and 1 centres on the point
    ' ToWinVoice returns.
    Select Case WinFocus
      Case -1
      Case 0
        Me.Left = Main.Left + (Main.Width - Me.Width) / 2
        Me.Top = Main.Top + (Main.Height - Me.Height) / 2
      Case 1
        Me.Left = ToWinVoice("getleft") - (Me.Width / 2)
        Me.Top = ToWinVoice("gettop") - (Me.Height / 2)
    End Select

    If Main.GrdRoll.Visibility = Visibility.Visible Then
      Me.Top = Main.Top
    End If

    ShowImage(MsgMode)
    ShowButton(MsgButton)
    SetFocusK()
    MsgOn = True
    MsgClick = False
    ' The timer must start before ShowDialog, because ShowDialog does not return until the window
    ' is hidden.
    MsgTimer.Start()
    Me.Topmost = True
    ' Returns once a button, key or timer click hides the window. The caller then reads MsgCode
    ' and Msg.
    Me.ShowDialog()
  End Sub

  Private Sub BtMIgnoreClick()
    MsgCode = 5
    Hide()
    ResetState()
  End Sub

  Private Sub BtMYesClick()
    MsgCode = 4
    Hide()
    ResetState()
  End Sub

  Private Sub BtMNoClick()
    MsgCode = 3
    Hide()
    ResetState()
  End Sub

  Private Sub BtMOKClick()
    On Error Resume Next
    ' Builds a four-character flag string: replace, alias, patter, modules. Replace plus patter
    ' gives "1010".
    If GrdVoiceImport.Visibility = Visibility.Visible Then
      Msg = "0000"
      If OptReplace.IsChecked Then
        Mid$(Msg, 1, 1) = "1"
      End If
      If ChkAlias.IsChecked Then
        Mid$(Msg, 2, 1) = "1"
      End If
      If ChkPatter.IsChecked Then
        Mid$(Msg, 3, 1) = "1"
      End If
      If ChkModules.IsChecked Then
        Mid$(Msg, 4, 1) = "1"
      End If
    End If
    ' Visible input text overrides the import flags.
    If TxtMInput.Visibility = Visibility.Visible Then
      Msg = Trim(TxtMInput.Text)
    End If
    MsgCode = 2
    Hide()
    ResetState()
  End Sub

  Private Sub BtMCancelClick()
    MsgCode = 1
    Hide()
    ResetState()
  End Sub

  ''' <summary>
  ''' Restores captions and tooltips that ShowMessage may change and hides the extra panels. The OK
  ''' caption is not touched.
  ''' </summary>
  Private Sub ResetState()
    On Error Resume Next
    GrdRoutSave.Visibility = Visibility.Hidden
    GrdVoiceImport.Visibility = Visibility.Hidden
    BtMCancel.Content = "Cancel"
    BtMCancel.ToolTip = ""
    BtMYes.Content = "Yes"
    BtMYes.ToolTip = ""
    BtMNo.Content = "No"
    BtMNo.ToolTip = ""
    BtMIgnore.Content = "Ignore"
    BtMIgnore.ToolTip = ""
  End Sub

  ''' <summary>
  ''' These GotFocus handlers move the highlight when Tab or a click changes focus, in the same way
  ''' SetFocusK does.
  ''' </summary>
  Private Sub BtMCancel_GotFocus(sender As Object, e As RoutedEventArgs) Handles BtMCancel.GotFocus
    UnMarkButtons()
    BtMCancel.Background = LabMCol.Background
  End Sub

  Private Sub BtMOK_GotFocus(sender As Object, e As RoutedEventArgs) Handles BtMOK.GotFocus
    UnMarkButtons()
    BtMOK.Background = LabMCol.Background
  End Sub

  Private Sub BtMYes_GotFocus(sender As Object, e As RoutedEventArgs) Handles BtMYes.GotFocus
    UnMarkButtons()
    BtMYes.Background = LabMCol.Background
  End Sub

  Private Sub BtMNo_GotFocus(sender As Object, e As RoutedEventArgs) Handles BtMNo.GotFocus
    UnMarkButtons()
    BtMNo.Background = LabMCol.Background
  End Sub

  Private Sub BtMIgnore_GotFocus(sender As Object, e As RoutedEventArgs) Handles BtMIgnore.GotFocus
    UnMarkButtons()
    BtMIgnore.Background = LabMCol.Background
  End Sub

  ''' <summary>
  ''' Choosing Add clears and locks the alias option, so BtMOKClick then writes 0 in the second
  ''' flag.
  ''' </summary>
  Private Sub OptAdd_Checked(sender As Object, e As RoutedEventArgs) Handles OptAdd.Checked
    On Error Resume Next
    ChkAlias.IsChecked = False
    ChkAlias.IsEnabled = False
  End Sub

  ''' <summary>
  ''' The alias box is enabled again only after LoadMessenger, so a Checked event during initial
  ''' load leaves it disabled.
  ''' </summary>
  Private Sub OptReplace_Checked(sender As Object, e As RoutedEventArgs) Handles OptReplace.Checked
    On Error Resume Next
    If MsgLoaded Then
      ChkAlias.IsEnabled = True
    End If
  End Sub

End Class
