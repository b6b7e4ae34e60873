' Holds the program's shared state as public module fields (flags, counters, fixed-size arrays,
' lists, timers, OpenGL handles and the speech synthesizer), which other code reads and writes
' directly. Its routines set the thread culture, load speech voices into the main window's voice
' list, pick a voice by name, map colour indexes to brushes, pass requests to a single help
' window, and build the OLE DB connection string for a database file beside the executable. Field
' initialisers run once, in textual order, when the module is first touched. Main and Help are
' therefore fixed at that moment, and every routine here that uses the main window goes through
' that one cached reference.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Math
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Speech.Synthesis
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.SceneGraph.Transformations
Imports SharpGL.SceneGraph.Core
Partial Module MainModule
Public Licensed As Integer = 0
Public Version As Integer = 200
Public VerDate As String = "06/25/2026"
Public UserName As String = ""
Public Msg As String = ""
Public TxtMsg As String = ""
Public MsgCode As Integer = 0
Public MsgOn As Boolean = False
Public WinLoaded As Boolean = False
Public VoiceLoaded As Boolean = False
Public ShutDown As Boolean = False
''' <summary>
''' Cast once when the module initialises. If no main window is set by then this holds Nothing, and
''' later calls through it raise errors that the routines' error handlers absorb.
''' </summary>
Private Main As MainWindow = CType(System.Windows.Application.Current.MainWindow, MainWindow)
Public WinFocus As Integer = 0
Public MsgClick As Integer = 0
Public DDDExtern As Integer = 0
Public HexMode As Integer = -1
''' <summary>
''' One help window serves the whole run, so its check box state persists between ToHelpWindow
''' calls.
''' </summary>
Private Help As New HelpWindow
''' <summary>
''' Blocks the calling thread for the given milliseconds. On the UI thread the window stops
''' responding for that long.
''' </summary>
Public Declare Sub Sleep Lib "kernel32.dll" (ByVal Milliseconds As Integer)
Public LastListCalls As String = ""
Public FGroupList As New List(Of Integer)
Public FStandardList As New List(Of String)
Public HexGroupList As New List(Of Integer)
Public Scale As Double = 1.0
Public DefaultScale As Double = 1.0
Public MainWidth As Integer = 1000
Public MainHeight As Integer = 600
Public Backup As New List(Of ListItem)
Public WaitTimer As New DispatcherTimer
Public Waiter As String = ""
Public Admin As Integer
Public IsLoad As Boolean
Public Immune As Boolean
Public OkCode As Integer
Public OKBool As Boolean
Public RoutWidth As Integer = 810
Public RoutHeight As Integer = 540
Public PlayerLoaded As Boolean = False
''' <summary>
''' VB array bounds are upper bounds, so this holds 19 entries, indexes 0 to 18. The 12-bounded
''' arrays below hold 13 entries each.
''' </summary>
Public FormList(18) As Integer
Public LastUsed As String = ""
Public ActsAdd As String = ""
Public AutoEndLess As Boolean = False
Public IsAnimated As Boolean = True
Public DView As Integer = 1
Public Ticks As Integer
Public ICol(12) As Integer
Public DCol(12) As Integer
Public RCol(12) As Integer
Public PrimaryCouple As Integer = 1
Public ColorScheme As Integer = 1
Public ColorRotation As Integer = 1
Public FloorMode As Integer
Public WinLeft As Integer
Public WinTop As Integer
Public ExThread As Thread
Public LayoutMode As Integer
Public RoutOpened As Integer
Public AutoMode As Integer
Public Autos As Integer
Public IsMod As Boolean
Public ModAllowed As Boolean
Public FlashLevel As Single
Public FlowRate As Double
Public BaseName As String
Public DatConnected As Boolean
Public CrtRoutID As Integer
Public ModInd As Integer
Public InsCall As Integer
Public IsRem As Boolean
Public CurrentIndex As Integer
Public CrtMode As Integer
Public CPMode As Boolean
Public BPlace As Integer
Public GPlace As Integer
Public RotB As Integer
Public RotG As Integer
Public GSwap As Integer
Public HdSwap As Integer
Public AltActs As Integer
Public AltHdTag As Integer
Public AltSdTag As Integer
Public CPair As String
Public CCPair As String
Public SquForm As Integer
Public HexForm As Integer
Public CTForm As Integer
Public EndForm As Integer
Public LastForm As Integer
Public CrtGroup As Integer
Public CrtBeats As Integer
Public LastCall As Integer
Public RollCode As String
Public FormNum As Integer
Public OrientTolerance As Boolean
Public LastSetting As String
Public StackOn As Boolean
Public IsVerified As Boolean
Public Exec As Integer
Public YBlock As Boolean
Public ExIterate As Integer
Public CStep As Integer
Private MacStep As Integer
Public CmdLen As Integer
Public CallLen As Integer
Public FlipCode As Integer
Public MsgID As Integer
Public CDist As Integer
Public COrient As Integer
Public AppForm As Integer
Public Reps As Integer
Public LastMove As Integer
Public LastCode As String
Public ActChanged As Boolean
Public RStep As Integer
Public MLoad As Boolean
Public MRun As Boolean
Public MStop As Boolean
Public MState As String
Public MInit As Boolean
Public MAppIns As Integer
Public SymCode As Integer
Public NSequ As String
Public ZPlane As Integer
Public LastPlne As Integer
Public ZMode As Integer
Public ZForm As Integer
Public ZFlip As Integer
Public ZEnd As Integer
Public ZArr As Integer
Public MForm As Integer
Public MFlip As Integer
Public MEnd As Integer
Public MArr As Integer
Public LastZMove As Integer
Public LastZCode As String
Public CMCall As Integer
Public CMPLane As Integer
Public CMFlip As Integer
Public CMEnd As Integer
Public CMBlock As String
Public RMode As Integer
Public LastRInd As Integer
Public RChanged As Boolean
Public VoiceBlock As Boolean
Public LastVoiceCmd As Integer
Public VoiceOn As Boolean
Public BFlag As Integer
Public VMode As Integer
Public GlPrimary As OpenGL
Public GlSecondary As OpenGL
Public GlTertiary As OpenGL
Public GlMsg As String
Public DBusy As Boolean
Public Synthesizer As SpeechSynthesizer
Public SpkStep As Integer
Public EditorLoaded As Boolean
Public IsCustom As Integer
Public CustSteps As Integer
Public CustFailed As Boolean
Public SplitOn As Boolean
Public ChatBlock As Boolean
Public TestOn As Boolean
Public TestMsg As String = "Start "
Public MoveTimer As New DispatcherTimer
Public Dash As DashStyle

''' <summary>
''' Only the calling thread is changed; other threads, such as ExThread, keep their own culture.
''' With the invariant culture "1.5" parses as one and a half whatever the system locale is.
''' </summary>
Public Sub InitializeCulture()
 Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
End Sub

''' <summary>
''' Returns the default voice name, or an empty string if speech could not be started. The voice
''' list is filled by a first synthesizer, which the Using block disposes, so a second one is
''' created for actual use.
''' </summary>
Public Function InitSpkVoice(nme As String) As String
 ' Any failure, such as a missing speech engine, jumps to L0. Names added to the list before the
 ' failure stay there.
 On Error GoTo L0
 Synthesizer = new SpeechSynthesizer
 Using Synthesizer
  Dim vc As System.Speech.Synthesis.VoiceInfo
  Dim iv As System.Speech.Synthesis.InstalledVoice
  For Each iv In Synthesizer.GetInstalledVoices
   vc = iv.VoiceInfo
   ' Items are appended without clearing, so a second call lists every voice twice.
   Main.ComSpkVoice.Items.Add(vc.Name)
  Next
 End Using
 Synthesizer = new SpeechSynthesizer 'Dont ask me why, just do it...
 ' Passing False only highlights the default voice in the list and leaves the synthesizer's voice
 ' as it is.
 SetSpkVoice(Synthesizer.Voice.Name, false)
 Synthesizer.SpeakAsyncCancelAll()
 ' SpeechSynthesizer.Rate accepts -10 to 10. A slider value outside that range raises an error and
 ' ends at L0.
 Synthesizer.Rate = CInt(Main.SpkSlider.Value)
 Return Synthesizer.Voice.Name
L0:
 Msg = "Could not activate Text to Speech"
 Main.CallMessage(4, 2, 2, "InitSpkVoice", "")
 Return ""
End Function

''' <summary>
''' Selects the list entry whose text equals nme and, when Sel is True, also switches the
''' synthesizer to that voice. IsLoad is forced True during the change, and its earlier value is
''' restored afterwards.
''' </summary>
Public Sub SetSpkVoice(nme As String,Sel As Boolean)
 ' Errors such as an uninstalled voice name are skipped, so the restore of IsLoad at the end still
 ' runs.
 On Error Resume Next
 Dim i As Integer
 Dim lde As Boolean = IsLoad
 IsLoad = True
 If Main.ComSpkVoice.Items.Count > 0 Then
  For i = 0 To Main.ComSpkVoice.Items.Count - 1
   ' Exact, case-sensitive comparison. The first match wins, and no match leaves the current
   ' selection unchanged.
   If Main.ComSpkVoice.Items(i).ToString = nme Then
    Main.ComSpkVoice.SelectedIndex = i
    If Sel then Synthesizer.SelectVoice(nme)
    Exit For
   End If
  Next
 End If
 IsLoad = lde
End Sub

''' <summary>
''' Indexes 11, 15 and 20, and anything outside 0 to 36, fall through to purple. Named Brushes are
''' shared instances, while every SolidColorBrush case builds a new brush per call. Index 18, for
''' example, uses alpha 63 of 255, roughly a quarter opaque.
''' </summary>
Public Function GetColor(ByVal Index As Integer) As System.Windows.Media.Brush
    Select Case Index
     Case 0 : Return Brushes.LightGray                              'Do not change this
     Case 1 : Return Brushes.White                                  'Square for Boy
     Case 2 : Return Brushes.MistyRose                              'Square for Girl
     Case 3 : Return Brushes.LightYellow                            'Square or Circle generic
     Case 4 : Return New SolidColorBrush(Color.FromArgb(255, 255, 192, 192))       'Line for Boy
     Case 5 : Return New SolidColorBrush(Color.FromArgb(255, 208, 240, 224))       'Line for Girl
     Case 6 : Return New SolidColorBrush(Color.FromArgb(255, 255, 255, 224))       'Line or two Circles color
     Case 7 : Return New SolidColorBrush(Color.FromArgb(255, 242, 199, 242))       'Sym Line  'Flex line, Alt Default Color
     Case 8 : Return New SolidColorBrush(Color.FromArgb(255, 240, 208, 208))       'ZZ Flex Line
     Case 9 : Return New SolidColorBrush(Color.FromArgb(255, 240, 240, 240))       'Focus marker/ Dot rays line
     Case 10 : Return New SolidColorBrush(Color.FromArgb(255, 255, 240, 192))      '4x8/ZZ/background color drawing
     Case 12 : Return New SolidColorBrush(Color.FromArgb(255, 224, 224, 224))      'InputLines Color
     Case 13 : Return New SolidColorBrush(Color.FromArgb(255, 192, 208, 224))      'InputForm/CastOff Color
     Case 14 : Return New SolidColorBrush(Color.FromArgb(255, 255, 178, 248))      'Selection Color
     Case 16 : Return New SolidColorBrush(Color.FromArgb(255, 255, 224, 240))      'Checkmarks Color
     Case 17 : Return System.Windows.Media.Brushes.LightSteelBlue                  'Selected Couple, Pp Line
     Case 18 : Return New SolidColorBrush(Color.FromArgb(63, 135, 206, 235))       'RH Formation
     Case 19 : Return New SolidColorBrush(Color.FromArgb(63, 255, 222, 173))       'LH Formation
     Case 21 : Return New SolidColorBrush(Color.FromArgb(255, 255, 136, 168))      'Boy Sequence
     Case 22 : Return New SolidColorBrush(Color.FromArgb(255, 128, 175, 255))      'Girl Sequence
     Case 23 : Return New SolidColorBrush(Color.FromArgb(255, 64, 224, 192))       'Couple color
     Case 24 : Return New SolidColorBrush(Color.FromArgb(255, 255, 240, 168))      'Tip Box background
     Case 25 : Return New SolidColorBrush(Color.FromArgb(224, 255, 176, 228))     'Dancer color pink alpha 224
     Case 26 : Return New SolidColorBrush(Color.FromArgb(224, 192, 255, 215))     'Dancer color green alpha 224
     Case 27 : Return New SolidColorBrush(Color.FromArgb(224, 164, 210, 255))     'Dancer color blue alpha 224
     Case 28 : Return New SolidColorBrush(Color.FromArgb(224, 255, 255, 224))     'Dancer color yellow alpha 224
     Case 29 : Return New SolidColorBrush(Color.FromArgb(255, 112, 192, 207))     'Sel Dancer color blue
     Case 30 : Return New SolidColorBrush(Color.FromArgb(255, 176, 176, 223))     'Dancer color purple
     Case 31 : Return New SolidColorBrush(Color.FromArgb(255, 239, 128, 224))     'Dancer color pink
     Case 32 : Return New SolidColorBrush(Color.FromArgb(255, 240, 168, 150))     'Dancer color pink
     Case 33 : Return New SolidColorBrush(Color.FromArgb(255, 192, 0, 192))     'Swap color 
     Case 34 : Return New SolidColorBrush(Color.FromArgb(255, 192, 128, 128))     'Swap color 
     Case 35 : Return New SolidColorBrush(Color.FromArgb(255, 160, 160, 192))     'Swap color 
     Case 36 : Return New SolidColorBrush(Color.FromArgb(255, 255, 192, 192))     'Swap color 
     Case Else : Return Brushes.Purple
    End Select
End Function

''' <summary>
''' The source text picks the action, and any unrecognised text is treated as a help document to
''' show. Only "GetCheck" returns a value: "1" when the box is ticked and "0" otherwise, including
''' when it is unset. Every other branch returns Nothing.
''' </summary>
Public Function ToHelpWindow(source As String, id As Integer, txt As String) As String
 On Error Resume Next
 Select Case source
  Case "ShowIfChecked"
   ' Opens Help.xps at id 0 only when the box is ticked.
   If Help.ChkShowHelp.IsChecked then Help.ShowHelp("Help.xps", 0, "")
  Case "SetCheck"
   ' CBool accepts "True"/"False" or numeric text, so "1" ticks the box. Unconvertible text raises
   ' an error that is skipped, leaving the box unchanged.
   Help.ChkShowHelp.IsChecked = CBool(txt)
  Case "GetCheck"
   Return CStr(Convert.ToInt32(Help.ChkShowHelp.IsChecked))
  Case Else
   Help.ShowHelp(source, id, txt)
 End Select
End Function
 
''' <summary>
''' BaseDirectory normally ends with a path separator, which lets the file name be appended directly
''' below.
''' </summary>
Public crtdir As String = System.AppDomain.CurrentDomain.BaseDirectory
Public DataPwd As String = "<database-password>"
''' <summary>
''' Created without settings; SetDataConnection must run before the connection is opened.
''' </summary>
Public Connection As New System.Data.OleDb.OleDbConnection
Public dbProvider As String = "PROVIDER=Microsoft.Jet.OLEDB.4.0;"
''' <summary>
''' Built at module initialisation from crtdir and DataPwd, which is why both are declared above it.
''' Later changes to either do not update this string.
''' </summary>
Public dbSource As string = "Data Source = " & crtdir & "Callbase2.dat;" _
       & "Persist Security Info=True;Jet OLEDB:Database Password=" & DataPwd & ""

''' <summary>
''' Joins provider and source into the connection string. The Jet 4.0 provider exists only for
''' 32-bit processes. Errors are ignored, so a failed assignment, for example on an already open
''' connection, leaves the old string silently.
''' </summary>
Public Sub SetDataConnection()
 On Error Resume Next
 Connection.ConnectionString = dbProvider & dbSource
End Sub
 
Public Hex As Boolean = False
Public RoutList As New List(of ListItem)
''' <summary>
''' Nine entries, indexes 0 to 8, as with the other 8-bounded arrays here.
''' </summary>
Public Affiliation(8) As Boolean
Public ArrC(8) As Integer
Public TempArrC(6) As Integer
Public SelArr As Integer = 1
Public NormArr As Integer = 1
Public Flipped As Integer = 0
Public ActCode As String = "1000"
Public ActTag(16) As String
Public ActCol(17) As Integer
Public ActShort(17) As String
Public NameLab(9) As Integer
Public ActMark(6) As Integer
Public VLeft(12) As Integer
Public VTop(12) As Integer
Public VTag(12) As Integer
Public CallGroups As String = "110001101"
Public LastSelActives As String = ""
Public CrtName As String = ""
Public CrtActName As String = ""
Public LastActName As String = ""
Public LastLab As String = ""
Public ShapeIds(12) As Integer
Public MirrID(12) As Integer
Public MustVerify As Boolean = True
Public CallBlock As Boolean = False
''' <summary>
''' Three-dimensional with 274 × 13 × 3 = 10686 integers. FlowFrames below holds 27 × 9 × 3 = 729.
''' </summary>
Public ExFrames(273,12,2) As Integer
Public FlowFrames(26,8,2) As Integer
Public ExDancer(12) As Integer
Public ShellAct(12) As Boolean
Public CallStr(12) As String
Public CallAct(12) As String
Public CallInd(12) As Integer
Public DSpeed As Integer = 130
Public PLeft(12) As Integer
Public PTop(12) As Integer
Public PTag(12) As Integer
Public ZShell(8) As Integer
Public ZPos(8) As Integer
Public MShell(8) As Integer
Public MPos(8) As Integer
Public ShAct(8) As Integer
Public DcNum As Integer = 8
Public HexFindFlag As Integer = 0
''' <summary>
''' Three entries, indexes 0 to 2.
''' </summary>
Public CMLen(2) As Integer
Public CMActs As String = ""
Public Pause  As Boolean = False
Public PlayMod  As Boolean = False
Public SpkTxt As String = ""
Public LastSpeak As String = ""
Public CustMoves As String = ""
Public CDancer(8) As Integer
Public CustBlock As String = ""
Public Chat  As Integer = 0

End Module
