' Builds and starts the main window. The constructor registers extra lookup names for labels. The
' Loaded handler sets up data access and culture, then runs LoadWindow, which creates the owned
' child windows, resets the mode globals, wires the dispatcher timers and applies settings,
' licence and colours before starting MainTimer last. Closing goes through CloseAll, which prompts
' unless silent, closes chat, the child windows, voice and an external checkers process, then ends
' the process with End. Nearly every routine here runs under On Error Resume Next, so a failing
' statement is skipped and the following steps still run.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Created once when the type initialises and shared by every MainWindow instance; the
    ''' read-only CallArray and CallInfo properties below return these same objects.
    ''' </summary>
    Public Shared _CallArray As CallArray = New CallArray()
    Public Shared _CallInfo As CallInfo = New CallInfo()
    Private Scaling As Boolean = True
    Private KeyList As New List(Of String)
    Private StackList As New List(Of ListItem)
    ''' <summary>
    ''' VB bounds are upper bounds, so this holds seven slots, 0 to 6; the lists themselves are not
    ''' created here, so each slot stays Nothing until assigned.
    ''' </summary>
    Private BackList(6) As List(Of ListItem)
    Private BackInd As Integer = -1
    Private ModList As New List(Of ListItem)
    Private IsTest As Boolean = False
    Private ExList As New List(Of String)
    Private CustList As New List(Of String)
    Private ShortList As New List(Of String)
    Private LongList As New List(Of String)
    ''' <summary>
    ''' Nine elements, 0 to 8, while FlowCode1 and FlowCode2 start as eight-character strings.
    ''' </summary>
    Private FlowDancer(8) As Integer
    Private FlowCode1 As String = "NNNNNNNN"
    Private FlowCode2 As String = "NNNNNNNN"
    Private FlowActs As String = ""
    Private FlowTest As String = ""
    Private FlowActMark As String = "1111"
    Private FlowMacs1(4) As String
    Private FlowMacs2(4) As String
    Private FlowHands1 As String = "0000"
    Private FlowHands2 As String = "0000"
    Private FlowOver(4) As Integer
    Private FlowKeys As String = "00000000"
    Private FlowRoutines As New List(Of String)
    Private FlowNum As Integer = -1
    Private StackTimer As New DispatcherTimer
    Private ExTimer As New DispatcherTimer
    Private RoutTimer As New DispatcherTimer
    Private ViewTimer As New DispatcherTimer
    Private MainTimer As New DispatcherTimer
    Private SpkTimer As New DispatcherTimer
    Private ChatTimer As New DispatcherTimer
    Private ExWatch As New System.Diagnostics.Stopwatch
    Private HexState As String = ""
    Private CTIndices(8) As Integer
    Private CTCode As String = ""
    Private CTNameLab(6) As Integer
    Private HexNums As String = "123456789ABC"
    Private HexACol(20) As Integer
    Private HexATag(20) As String
    Private HexCCol(20) As Integer
    Private HexCTag(17) As String
    Private HexZCol(20) As Integer
    Private HexZTag(20) As String
    Private HexSCol(9) As Integer
    Private CMCtDescriptions As String = ""
    Private CMEndDcrs As String = ""
    Private SplitCodeStart As String = ""
    Private SPLEnds As String = ""
    Private TurnID As String = "00"
    Private FromYList As Boolean = False
    ''' <summary>
    ''' Created as a field initialiser, so it exists before InitializeComponent runs in the
    ''' constructor; LoadWindow only sets its Owner.
    ''' </summary>
    Private DDDWindow As New DanceViewWindow
    Private HostToClient As String = ""
    Private ClientToHost As String = ""
    Private Permission As Integer = 1
    Private ChatCode As String = ""
    Private LastReceived As String = ""
    Private LastSent As String = ""
    Private PostText As String = ""
    Private GetText As String = ""
    Private ChatList As New List(Of String)
    Private MyCalls As String = ""
    Private MyForms As String = ""
    Private MyFormsList As String = ""
    Private LastDcrs As String = ""

    Public Sub New()
        InitializeComponent()
        ' The actives labels also answer to ALab<slot>, the slot being their Tag, and the call
        ' labels that the code uses by their own names also answer to CLab<call>.
        For Each Lab As Label In GrdActives.Children
            ' The loop variable is typed Label and the constructor has no error handler, so a
            ' non-Label child or a Label without a Tag stops construction; a Tag of 3 registers
            ' ALab3, and a repeated Tag makes RegisterName throw.
            RegisterName("ALab" & Lab.Tag.ToString, Lab)
        Next
        For Each Lab As Label In {ControlLabel5, ControlLabel168, ControlLabel171, SecondaryLabel37, SecondaryLabel112,
                                  SecondaryLabel449, SecondaryLabel473, CalcLabel379, ContentLabel448, ContentLabel450, ContentLabel459}
            ' The suffix starts at the first digit: for ControlLabel168, IndexOfAny returns the
            ' zero-based 12, and adding 1 suits one-based Mid, giving 168 and so CLab168.
            RegisterName("CLab" & Mid(Lab.Name, Lab.Name.IndexOfAny("0123456789".ToCharArray) + 1), Lab)
        Next
    End Sub

    Public Shared ReadOnly Property CallArray As CallArray
        Get
            Return _CallArray
        End Get
    End Property

    Public Shared ReadOnly Property CallInfo As CallInfo
        Get
            Return _CallInfo
        End Get
    End Property
    ' 
    ' INITIAL LOADING 
    ' 
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        On Error Resume Next
        ' Runs on Initialized, before Loaded, so the connection string is in place before
        ' SetDataConnection and DatConnect are called during loading.
        Connection.ConnectionString = dbProvider & dbSource
        Sleep(2000)
    End Sub
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        ' ShutDown is set by CloseAll before it closes the other windows, so once it is set a
        ' close goes ahead without a second prompt.
        If ShutDown = True Then
            Exit Sub
        End If
        ' CloseAll never assigns its result, so it can only return False, which happens when the
        ' user declines; on acceptance End stops the process before control comes back here.
        If CloseAll(False) = False Then
            e.Cancel = True
            Exit Sub
        End If
    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        On Error Resume Next
        SetDataConnection()
        InitializeCulture()
        ' Assigned after InitializeCulture, so this en-US value is the Windows Forms culture in
        ' force when LoadWindow runs.
        System.Windows.Forms.Application.CurrentCulture = New System.Globalization.CultureInfo("EN-US")
        LoadWindow()
    End Sub
    Private Sub LoadWindow()
        ' DatUpd records whether SquForm was already 2 before it is forced to 2 below; that, or a
        ' checked ChkUpdate, triggers GetUpdate near the end.
        Dim DatUpd As Boolean = False
        On Error Resume Next
        InitSpkVoice("")
        FloorMode = 0
        MainMode = 0
        ColorScheme = 1
        LayoutMode = 0
        LastMode = 0
        ExIndex = 1
        GlMsg = "1100274721003747120847372208472713163717231627171424172724241737"
        VScroll = -63
        ' Each child window gets this window as Owner, so under WPF it stays above it and closes
        ' with it; Messenger is created first because CallMessage dialogs can be raised by later
        ' steps.
        Messenger = New MessengerWindow
        Messenger.LoadMessenger()
        Messenger.Owner = Me
        Routines = New RoutinesWindow
        Routines.Owner = Me
        Player = New PlayerWindow
        Player.Owner = Me
        CallEditor = New CallEditorWindow
        CallEditor.Owner = Me
        DDDWindow.Owner = Me
        MP3Player = New Mp3PlayerWindow
        MP3Player.Owner = Me
        DatConnect()
        Height = MainHeight
        ConfigureMain()
        ' Scaling starts True, so the first ConfigureMain call sees it True and the later one
        ' after SetMainSize sees it False.
        Scaling = False
        IsLoad = False
        LoadCallArray()
        InitVars()
        ' Read in Loaded, after WPF has laid the window out, so ActualWidth holds the measured
        ' floor width rather than 0.
        FlowRate = Floor.ActualWidth
        DView = 1
        SetVisibility(False)
        Floor.Visibility = Windows.Visibility.Visible
        Numbers.Visibility = Windows.Visibility.Visible
        ListFGroups(1, 2, 1)
        ' Each timer gets its handler and interval and is left stopped; of all these timers, only
        ' MainTimer is started here. DispatcherTimer ticks run on the UI thread, so the 5 ms
        ' ExTimer cannot tick faster than the dispatcher loop allows.
        AddHandler StackTimer.Tick, AddressOf StackTimer_Tick
        StackTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        StackTimer.Stop()
        AddHandler ExTimer.Tick, AddressOf ExTimer_Tick
        ExTimer.Interval = New TimeSpan(0, 0, 0, 0, 5)
        ExTimer.Stop()
        AddHandler RoutTimer.Tick, AddressOf RoutTimer_Tick
        RoutTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
        RoutTimer.Stop()
        AddHandler ViewTimer.Tick, AddressOf ViewTimer_Tick
        ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 150)
        ViewTimer.Stop()
        AddHandler WaitTimer.Tick, AddressOf WaitTimer_Tick
        WaitTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
        WaitTimer.Stop()
        AddHandler MainTimer.Tick, AddressOf MainTimer_Tick
        MainTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
        MainTimer.Stop()
        AddHandler SpkTimer.Tick, AddressOf SpkTimer_Tick
        SpkTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        SpkTimer.Stop()
        ' Set before GetUpdate or any chat traffic can open a web request, since
        ' ServicePointManager settings apply to requests created afterwards.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = True
        AddHandler ChatTimer.Tick, AddressOf ChatTimer_Tick
        ChatTimer.Interval = New TimeSpan(0, 0, 0, 0, 1000)
        ChatTimer.Stop()
        CorrInt = 5000
        SetMainSize()
        SetTitle()
        LayoutMode = 0
        ConfigureMain()
        Me.Visibility = System.Windows.Visibility.Visible
        ' Called with 0 during load; CloseAll calls it with 1 only when the user ticks
        ' ChkSaveSettings.
        UserSettings(0)
        ' If the label's Content is Nothing, ToString fails, the assignment is skipped under
        ' Resume Next and UserName keeps its earlier value.
        UserName = LbInfUser.Content.ToString
        GetLicense(False, "")
        SetColorScheme(True)
        ' RotateColors runs only for values above 1, between applying the scheme and SetColors.
        If ColorRotation > 1 Then
            RotateColors(True)
        End If
        SetColors()
        BtRoutSave.Tag = ""
        GrdAsym.Visibility = Windows.Visibility.Hidden
        GrdAutoCall.Visibility = Windows.Visibility.Hidden
        LoadFormLists()
        LoadHexFormList()
        WinLoaded = True
        ActCode = ""
        If SquForm = 2 Then DatUpd = True
        SquForm = 2
        ' HexMode is reset to -1 before InitForm builds the form for SquForm 2.
        HexMode = -1
        InitForm(SquForm)
        GrdFloorTop.Background = Brushes.Transparent
        Messenger.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        SetFloorMode()
        GrdHexActives.Visibility = Windows.Visibility.Hidden
        GrdCTActives.Visibility = Windows.Visibility.Hidden
        GrdZActives.Visibility = Windows.Visibility.Hidden
        ToHelpWindow("ShowIfChecked", 0, "")
        ' Licensed 0 shows the basic box and message grid, and below also gives the info border a
        ' red brush; any other value hides them.
        If Licensed = 0 Then
            LbWait.Content = ""
            BoxBasic.Visibility = Windows.Visibility.Visible
            ChkNoMsg.Visibility = Windows.Visibility.Visible
            GrdMsg.Visibility = Windows.Visibility.Visible
        Else
            BoxBasic.Visibility = Windows.Visibility.Hidden
            ChkNoMsg.Visibility = Windows.Visibility.Hidden
            GrdMsg.Visibility = Windows.Visibility.Hidden
        End If
        If DatUpd = True OrElse ChkUpdate.IsChecked = True Then
            Call GetUpdate()
        End If
        If Licensed = 0 Then
            BordInfo.BorderBrush = System.Windows.Media.Brushes.Red
        End If
        TxtKey.Focus()
        ' Same 50 ms interval set earlier; starting it last means no tick runs against a
        ' half-initialised window.
        MainTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
        MainTimer.Start()
    End Sub
    Private Sub WaitTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        ' Stopping first makes each Start give exactly one tick; a Waiter value matching no case
        ' does nothing.
        WaitTimer.Stop()
        Select Case Waiter
            Case "AppendFromList"
                AppendFromListWaiting()
            Case "AppendRoutine"
                Routines.AppendRoutineWaiting()
            Case "InsertRoutine"
                Routines.InsertRoutineWaiting()
        End Select
    End Sub
    Public Function CloseAll(Silent As Boolean) As Boolean
        On Error Resume Next
        ' Silent skips both the prompt and the optional settings save; StartRestore uses it to
        ' close without asking.
        If Not Silent Then
            Msg = "End Dorbevio and close all windows?"
            Messenger.ChkSaveSettings.Visibility = Windows.Visibility.Visible
            CallMessage(2, 9, 4, "CloseAll", "")
            ' MsgCode 1 means the user declined: the checkbox is hidden again and CloseAll returns
            ' its default False.
            If MsgCode = 1 Then
                Messenger.ChkSaveSettings.Visibility = Windows.Visibility.Hidden
                Exit Function
            End If
            If Messenger.ChkSaveSettings.IsChecked = True Then
                UserSettings(1)
            End If
        End If
        If Chat > 0 Then
            ChatClose()
        End If
        ' Set before the other windows close, so MainWindow_Closing lets any later close through
        ' unchallenged.
        ShutDown = True
        Messenger.Close()
        ' The Then branch is empty, so Routines is closed only when RoutOpened is above 0.
        If Not RoutOpened > 0 Then
        Else
            Routines.Close()
        End If
        If VoiceLoaded Then
            ToWinVoice("close")
        End If
        If Checkers = True Then
            ' Only the first two characters of the file are passed on, and only when it holds at
            ' least two: ABxyz gives AB.
            Dim Info As String = BaseFile.ReadBaseFile(crtdir & "ToCheckers.txt")
            If Len(Info) > 1 Then
                BaseFile.ChangeBaseFile(Mid(Info, 1, 2))
            End If
            ' CloseMainWindow asks the process to close its main window rather than killing it;
            ' the End that follows then terminates this process at once.
            If CheckersProc.HasExited = False Then
                CheckersProc.CloseMainWindow()
            End If
        End If
        End
    End Function
    Public Sub PrgOn(ByVal Mode As Boolean)
        On Error Resume Next
        Select Case Mode
            Case False
                Cursor = System.Windows.Input.Cursors.Arrow
            ' True shows the wait cursor and False the arrow.
            Case True
                Cursor = System.Windows.Input.Cursors.Wait
        End Select
    End Sub
    ' 
    '   STARTUP DATA OPERATIONS
    ' 
    Public Sub StartRestore()
        On Error Resume Next
        Msg = "When Dorbevio updates your database, previous installations (max. 4) are backed up. You can select one "
        Msg = Msg & "and restore it with 'DorbevioRestore.exe' (Dorbevio will close down for this)."
        Msg = Msg & vbNewLine & vbNewLine & "Proceed?"
        ' MsgCode 3 cancels; ReadyToQuit returning False also aborts before the restore program
        ' starts.
        CallMessage(1, 12, 4, "StartRestore", "")
        If MsgCode = 3 Then
            Exit Sub
        End If
        If ReadyToQuit() = False Then
            Exit Sub
        End If
        Dim PInfo As New ProcessStartInfo
        PInfo.FileName = crtdir & "DorbevioRestore.exe"
        PInfo.Arguments = CStr(0)
        ' The restore program receives the argument 0; CloseAll(True) then ends this process with
        ' no prompt and no settings save.
        Process.Start(PInfo)
        Call CloseAll(True)
    End Sub
    Private Sub DataOptions(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        ' IsChecked is a nullable Boolean, and Nothing counts as False, so an unset option falls
        ' to the export branch.
        If OptDatImport.IsChecked Then
            BtDatBase.IsEnabled = True
            ' A Checked handler can fire while the XAML is still loading, before LbDatFromTo
            ' exists, hence the Nothing check.
            If Not IsNothing(LbDatFromTo) Then
                LbDatFromTo.Content = "From"
            End If
        Else
            BtDatBase.IsEnabled = False
            If Not IsNothing(LbDatFromTo) Then
                LbDatFromTo.Content = "To"
            End If
        End If
    End Sub
    Private Sub DataTools(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        ' Routing is by the clicked button's Name, so renaming a button in XAML silently
        ' disconnects it.
        Dim But As Button = sender
        Select Case But.Name
            Case "BtUpdate"
                If GetUpdate() = True Then
                Else
                    ' Version holds major times 100 plus minor: 312 gives Int(3.12) = 3 and 312 -
                    ' 300 = 12, shown as 3.12.
                    Msg = "You are using Version " & Int(Version / 100) & "." & Version - Int(Version / 100) * 100 & " from " & VerDate
                    Msg = Msg & vbNewLine & "A more recent version has not been found at www.dance-caller.example/download.html."
                    Msg = Msg & vbNewLine & vbNewLine & "(make sure, you are connected to the internet when checking this)"
                    CallMessage(1, 2, 2, "Check Update", "")
                End If
            Case "BtBackup"
                DataBackup()
            Case "BtDatVoice"
                If OptDatImport.IsChecked Then
                    Msg = "Before you continue, it is recommended to make a backup copy of your database, using 'TOOLS/Backup'."
                    Msg = Msg & vbNewLine & vbNewLine & "Import voice commands now?"
                    CallMessage(2, 12, 3, "Import Voice Commands", "")
                    ' Only MsgCode 4 goes ahead with the import; export needs no confirmation.
                    If MsgCode = 4 Then
                        VoiceImport()
                    End If
                Else
                    VoiceExport(False)
                End If
            ' Update, backup and voice tools work without a licence; every button reaching this
            ' branch needs IsNotLicensed to be False.
            Case Else
                If IsNotLicensed() Then
                    Msg = "This feature is available only in a licensed version."
                    CallMessage(1, 2, 2, "DataTools", "")
                    Exit Sub
                End If
                Select Case But.Name
                    Case "BtDatBase"
                        ' Database import needs a licence level above 1, stricter than the general
                        ' check above.
                        If Not Licensed > 1 Then
                            Msg = "This feature is available only in a fully licensed version."
                            CallMessage(1, 2, 2, "DataTools", "")
                            Exit Sub
                        End If
                        ImportFromBase()
                    Case "BtDatRoutines"
                        Routines.ShowRoutines()
                        RoutOpened = 2
                        Routines.RoutFormat()
                        Routines.GrdImport.Visibility = Windows.Visibility.Visible
                        If OptDatImport.IsChecked Then
                            Routines.LbImportTitle.Content = "IMPORT ROUTINES"
                            Routines.BtBrowse.Visibility = Windows.Visibility.Visible
                            Routines.ListImport()
                        Else
                            Routines.LbImportTitle.Content = "EXPORT ROUTINES"
                            Routines.BtBrowse.Visibility = Windows.Visibility.Hidden
                            ' Routines is hidden while the notice shows and made visible again
                            ' afterwards; the export list opens only when MsgCode is 2.
                            Routines.Visibility = Windows.Visibility.Hidden
                            Msg = "You can export your routines to a file that can be saved and/or sent to another user for import. "
                            Msg = Msg & "However, advanced properties (tags etc.) will not be included."
                            Msg = Msg & vbNewLine & vbNewLine & "Use 'Import from Database' to transfer with advanced properties included."
                            CallMessage(1, 3, 2, "Export Routines", "")
                            Routines.Visibility = Windows.Visibility.Visible
                            If MsgCode = 2 Then
                                Routines.ListExport()
                            End If
                        End If
                    Case "BtDatCalls"
                        If OptDatImport.IsChecked Then
                            CallsImport("", False)
                        Else
                            CallsExport()
                        End If
                    Case "BtRestore"
                        StartRestore()
                End Select
        End Select
    End Sub
End Class
