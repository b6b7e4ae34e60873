Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.Speech.Synthesis
Imports System.Threading.Thread
Imports System.Net
Imports System.IO.File
Imports System.Windows.Forms.TextBox
Imports System.Windows.Forms.MouseButtons
Imports SharpGL.WPF
Imports SharpGL
Imports System.Speech

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Class-level Dim fields are Private and start at their type defaults: 0 for Integer and
    ''' Double, False for Boolean, and Nothing for String, arrays, lists and object references. Any
    ''' code that reads one of the collection or object fields below before assigning it gets a
    ''' NullReferenceException, not an empty value.
    ''' </summary>
    Dim MainRatio As Double
    ''' <summary>
    ''' MainMode and LastMode both start at 0. Until a method assigns one of them, they hold the
    ''' same value, so a comparison of the two reports no difference at startup.
    ''' </summary>
    Dim MainMode As Integer
    Dim LastMode As Integer
    ''' <summary>
    ''' IsDraw starts False and no declaration here gives it another value. A method must set it
    ''' before any check on it can pass.
    ''' </summary>
    Dim IsDraw As Boolean
    ''' <summary>
    ''' A Process object holds an operating-system handle until it is disposed, even after the
    ''' program it started has exited. Reading exit information from a Process that was never
    ''' started throws.
    ''' </summary>
    Dim CheckersProc As Process
    ''' <summary>
    ''' IsArky starts False, like every Boolean in this class. At startup, every one of these flags
    ''' is off.
    ''' </summary>
    Dim IsArky As Boolean
    ''' <summary>
    ''' LIndex starts at 0, which is also the first valid position in a zero-based array or list. An
    ''' index that was never assigned therefore looks the same as one that points at the first item.
    ''' </summary>
    Dim LIndex As Integer
    ''' <summary>
    ''' The Flow integers all start at 0. If FlowCallLen is used as an Integer divisor with the \
    ''' operator before it is assigned, Visual Basic throws DivideByZeroException. Used as the upper
    ''' bound of a For loop from 1, a zero value means the loop runs no passes.
    ''' </summary>
    Dim FlowCall1 As Integer
    Dim FlowCall2 As Integer
    Dim FlowCallLen As Integer
    Dim FlowCol As Integer
    ''' <summary>
    ''' FlowHandFlag is the only Boolean among the Flow fields. It is False until assigned.
    ''' </summary>
    Dim FlowHandFlag As Boolean
    ''' <summary>
    ''' ExIndex follows the same rule as LIndex: its starting 0 cannot be told apart from a
    ''' deliberate first position.
    ''' </summary>
    Dim ExIndex As Integer
    ''' <summary>
    ''' TickInt and CorrInt are 32-bit Integers. With Visual Basic's default overflow checking,
    ''' adding 1 to 2,147,483,647 throws OverflowException instead of wrapping. A counter raised
    ''' repeatedly without a reset eventually fails rather than going negative.
    ''' </summary>
    Dim TickInt As Integer
    Dim CorrInt As Integer
    ''' <summary>
    ''' HexMRun starts False. Any work that checks it first does not run until a method sets it
    ''' True.
    ''' </summary>
    Dim HexMRun As Boolean
    ''' <summary>
    ''' The CT, Hex and CM integer fields all begin at 0. HexForm and LastZHexForm therefore start
    ''' equal, and a test that acts only when the two differ does nothing until one of them changes.
    ''' </summary>
    Dim CTEnd As Integer
    Dim HexForm As Integer
    Dim CTShad As Integer
    Dim CTFlip As Integer
    Dim HexShad As Integer
    ''' <summary>
    ''' HexZEnds and HexZStarted are independent Booleans. All four combinations can occur,
    ''' including both True, unless the methods that set them keep one state out.
    ''' </summary>
    Dim HexZEnds As Boolean
    Dim HexZStarted As Boolean
    Dim LastZHexForm As Integer
    ''' <summary>
    ''' The four CM fields pair a Form value with a Flip value for both Ct and End. Each is a
    ''' separate Integer, so changing one Form value does not change its Flip partner.
    ''' </summary>
    Dim CMCtForm As Integer
    Dim CMCtFlip As Integer
    Dim CMEndForm As Integer
    Dim CMEndFlip As Integer
    ''' <summary>
    ''' glargs holds a SharpGL OpenGLEventArgs reference and is Nothing until assigned. Reading its
    ''' OpenGL property before then throws NullReferenceException.
    ''' </summary>
    Dim glargs As SharpGL.SceneGraph.OpenGLEventArgs
    ''' <summary>
    ''' VScroll and HScroll are plain Integers, not scroll bar controls. They start at 0, and they
    ''' change only when a method assigns them.
    ''' </summary>
    Dim VScroll As Integer
    Dim HScroll As Integer
    ''' <summary>
    ''' These window references stay Nothing until created. A WPF Window that has been closed cannot
    ''' be shown again, because Show on it throws InvalidOperationException. After one of these
    ''' windows closes, the field needs a new instance before it is shown again.
    ''' </summary>
    Dim Messenger As MessengerWindow
    Dim Routines As RoutinesWindow
    Dim Player As PlayerWindow
    ''' <summary>
    ''' Player and MP3Player have different window types. After either window closes, its own field
    ''' needs a new instance of its own type before it is shown again.
    ''' </summary>
    Dim MP3Player As Mp3PlayerWindow
    ''' <summary>
    ''' A WebClient allows one pending operation at a time and throws NotSupportedException if a
    ''' second starts before the first completes. Any transfers that can overlap therefore need
    ''' separate instances. Completion events of its async methods are raised on the synchronization
    ''' context that started them, which is the UI thread when started from this window.
    ''' </summary>
    Dim ChatNet1 As WebClient
    ''' <summary>
    ''' With two WebClient fields, one operation can be pending on each at the same time without the
    ''' NotSupportedException a single instance would raise.
    ''' </summary>
    Dim ChatNet2 As WebClient
    ''' <summary>
    ''' ChatStarted and ChatConnected are separate flags. The state where ChatStarted is True while
    ''' ChatConnected is still False can be held.
    ''' </summary>
    Dim ChatStarted As Boolean
    ''' <summary>
    ''' ChatTime and ChatShow start at 0 and share the overflow rule of the other Integer counters.
    ''' </summary>
    Dim ChatTime As Integer
    Dim ChatShow As Integer
    Dim ChatConnected As Boolean
    ''' <summary>
    ''' MyCallsLoaded starts False. Code that loads something only when this flag is False will do
    ''' so on its first run.
    ''' </summary>
    Dim MyCallsLoaded As Boolean
    Dim MyFlag As Boolean
    ''' <summary>
    ''' LastRollActs starts as Nothing. Visual Basic's Len returns 0 for it, but calling an instance
    ''' member such as Length or Split on it throws NullReferenceException until a string is
    ''' assigned.
    ''' </summary>
    Dim LastRoll As Integer
    Dim LastRollActs As String

    ''' <summary>
    ''' Friend makes these control fields reachable from any code in the same assembly, such as the
    ''' other window classes. WithEvents lets methods attach through a Handles clause, and assigning
    ''' a different object to the field moves those handlers to the new object. WPF controls may be
    ''' touched only on the thread that created them; access from another thread throws
    ''' InvalidOperationException.
    ''' </summary>
    Friend WithEvents Border1 As Border
    Friend WithEvents Border5 As Border
    Friend WithEvents Border8 As Border
    Friend WithEvents Border9 As Border
    Friend WithEvents Border10 As Border
    Friend WithEvents Border6 As Border
    ''' <summary>
    ''' The BoyBorder fields use spelled-out numbers. BoyBorderNine is declared apart from this run,
    ''' and declaration order has no effect on behavior.
    ''' </summary>
    Friend WithEvents BoyBorderOne As Border
    Friend WithEvents BoyBorderTwo As Border
    Friend WithEvents BoyBorderThree As Border
    Friend WithEvents BoyBorderFour As Border
    Friend WithEvents BoyBorderFive As Border
    Friend WithEvents BoyBorderSix As Border
    Friend WithEvents BoyBorderSeven As Border
    Friend WithEvents BoyBorderEight As Border
    Friend WithEvents BoyBorderTen As Border
    Friend WithEvents BoyBorderEleven As Border
    Friend WithEvents BoyBorderTwelve As Border
    ''' <summary>
    ''' The borders and images for positions nine to twelve do not follow the ImgBoyN and ImgGirlN
    ''' pattern used for one to eight. Code that builds a control name from a position number will
    ''' not find an image for these four positions under that pattern.
    ''' </summary>
    Friend WithEvents BoyBorderNine As Border
    ''' <summary>
    ''' The SecondaryLabel suffixes are scattered, not a run: SecondaryLabel3 exists but
    ''' SecondaryLabel4 does not, so a loop over consecutive numbers will not find a field for each.
    ''' The same suffix can also appear under another prefix, for example SecondaryLabel57 and
    ''' Label57, so a number alone does not identify one label.
    ''' </summary>
    Friend WithEvents SecondaryLabel190 As Label
    Friend WithEvents SecondaryLabel341 As Label
    Friend WithEvents SecondaryLabel342 As Label
    Friend WithEvents SecondaryLabel3 As Label
    Friend WithEvents SecondaryLabel576 As Label
    Friend WithEvents SecondaryLabel339 As Label
    Friend WithEvents SecondaryLabel349 As Label
    Friend WithEvents SecondaryLabel409 As Label
    Friend WithEvents SecondaryLabel13 As Label
    Friend WithEvents SecondaryLabel12 As Label
    Friend WithEvents SecondaryLabel408 As Label
    Friend WithEvents SecondaryLabel309 As Label
    Friend WithEvents SecondaryLabel24 As Label
    Friend WithEvents SecondaryLabel462 As Label
    Friend WithEvents SecondaryLabel545 As Label
    Friend WithEvents SecondaryLabel60 As Label
    Friend WithEvents SecondaryLabel59 As Label
    Friend WithEvents SecondaryLabel550 As Label
    Friend WithEvents SecondaryLabel35 As Label
    Friend WithEvents SecondaryLabel82 As Label
    Friend WithEvents SecondaryLabel83 As Label
    Friend WithEvents SecondaryLabel562 As Label
    Friend WithEvents SecondaryLabel80 As Label
    Friend WithEvents SecondaryLabel57 As Label
    Friend WithEvents SecondaryLabel106 As Label
    Friend WithEvents SecondaryLabel58 As Label
    Friend WithEvents SecondaryLabel42 As Label
    Friend WithEvents SecondaryLabel180 As Label
    Friend WithEvents SecondaryLabel518 As Label
    Friend WithEvents SecondaryLabel36 As Label
    Friend WithEvents SecondaryLabel345 As Label
    Friend WithEvents SecondaryLabel40 As Label
    Friend WithEvents SecondaryLabel41 As Label
    Friend WithEvents SecondaryLabel88 As Label
    Friend WithEvents SecondaryLabel89 As Label
    Friend WithEvents SecondaryLabel46 As Label
    Friend WithEvents SecondaryLabel416 As Label
    Friend WithEvents SecondaryLabel48 As Label
    Friend WithEvents SecondaryLabel347 As Label
    Friend WithEvents SecondaryLabel346 As Label
    Friend WithEvents SecondaryLabel25 As Label
    Friend WithEvents SecondaryLabel343 As Label
    Friend WithEvents SecondaryLabel81 As Label
    Friend WithEvents SecondaryLabel66 As Label
    Friend WithEvents SecondaryLabel577 As Label
    Friend WithEvents SecondaryLabel173 As Label
    Friend WithEvents SecondaryLabel422 As Label
    ''' <summary>
    ''' ContentLabel suffixes also skip: 26 to 29 and 31 are declared, but 30 is not. ContentLabel31
    ''' and Label31 are two different controls.
    ''' </summary>
    Friend WithEvents ContentLabel86 As Label
    Friend WithEvents ContentLabel85 As Label
    Friend WithEvents ContentLabel169 As Label
    Friend WithEvents ContentLabel170 As Label
    Friend WithEvents ContentLabel90 As Label
    Friend WithEvents ContentLabel96 As Label
    Friend WithEvents ContentLabel433 As Label
    Friend WithEvents ContentLabel471 As Label
    Friend WithEvents ContentLabel38 As Label
    Friend WithEvents ContentLabel536 As Label
    Friend WithEvents ContentLabel26 As Label
    Friend WithEvents ContentLabel27 As Label
    Friend WithEvents ContentLabel28 As Label
    Friend WithEvents ContentLabel29 As Label
    Friend WithEvents ContentLabel31 As Label
    Friend WithEvents ContentLabel75 As Label
    Friend WithEvents ContentLabel249 As Label
    Friend WithEvents ContentLabel516 As Label
    Friend WithEvents ContentLabel76 As Label
    Friend WithEvents ContentLabel69 As Label
    Friend WithEvents ContentLabel70 As Label
    Friend WithEvents ContentLabel77 As Label
    Friend WithEvents ContentLabel79 As Label
    Friend WithEvents ContentLabel73 As Label
    Friend WithEvents ContentLabel71 As Label
    Friend WithEvents ContentLabel74 As Label
    Friend WithEvents ContentLabel72 As Label
    Friend WithEvents ContentLabel84 As Label
    Friend WithEvents ContentLabel250 As Label
    Friend WithEvents ContentLabel176 As Label
    Friend WithEvents ContentLabel91 As Label
    Friend WithEvents ContentLabel118 As Label
    Friend WithEvents ContentLabel179 As Label
    Friend WithEvents ContentLabel143 As Label
    Friend WithEvents ContentLabel102 As Label
    Friend WithEvents ContentLabel103 As Label
    Friend WithEvents ContentLabel101 As Label
    Friend WithEvents ContentLabel117 As Label
    Friend WithEvents ContentLabel543 As Label
    Friend WithEvents ContentLabel211 As Label
    Friend WithEvents ContentLabel574 As Label
    Friend WithEvents ContentLabel104 As Label
    Friend WithEvents ContentLabel107 As Label
    Friend WithEvents ContentLabel108 As Label
    Friend WithEvents ContentLabel561 As Label
    Friend WithEvents ContentLabel361 As Label
    Friend WithEvents ContentLabel120 As Label
    Friend WithEvents ContentLabel50 As Label
    Friend WithEvents ContentLabel564 As Label
    Friend WithEvents ContentLabel47 As Label
    Friend WithEvents ContentLabel340 As Label
    Friend WithEvents ContentLabel348 As Label
    Friend WithEvents ContentLabel63 As Label
    ''' <summary>
    ''' CalcLabel97 to CalcLabel100 form a short run. CalcLabel99 and Label99 are separate controls
    ''' despite sharing a number.
    ''' </summary>
    Friend WithEvents CalcLabel64 As Label
    Friend WithEvents CalcLabel65 As Label
    Friend WithEvents CalcLabel49 As Label
    Friend WithEvents CalcLabel99 As Label
    Friend WithEvents CalcLabel98 As Label
    Friend WithEvents CalcLabel97 As Label
    Friend WithEvents CalcLabel205 As Label
    Friend WithEvents CalcLabel521 As Label
    Friend WithEvents CalcLabel344 As Label
    Friend WithEvents CalcLabel100 As Label
    Friend WithEvents CalcLabel105 As Label
    Friend WithEvents CalcLabel338 As Label
    Friend WithEvents CalcLabel109 As Label
    Friend WithEvents CalcLabel134 As Label
    Friend WithEvents CalcLabel185 As Label
    Friend WithEvents CalcLabel163 As Label
    Friend WithEvents CalcLabel514 As Label
    Friend WithEvents CalcLabel515 As Label
    Friend WithEvents CalcLabel428 As Label
    Friend WithEvents CalcLabel427 As Label
    Friend WithEvents CalcLabel535 As Label
    Friend WithEvents CalcLabel147 As Label
    Friend WithEvents CalcLabel439 As Label
    Friend WithEvents CalcLabel159 As Label
    Friend WithEvents CalcLabel145 As Label
    Friend WithEvents CalcLabel146 As Label
    Friend WithEvents CalcLabel154 As Label
    Friend WithEvents CalcLabel570 As Label
    Friend WithEvents CalcLabel136 As Label
    Friend WithEvents CalcLabel148 As Label
    Friend WithEvents CalcLabel247 As Label
    Friend WithEvents CalcLabel151 As Label
    Friend WithEvents CalcLabel155 As Label
    Friend WithEvents CalcLabel157 As Label
    Friend WithEvents CalcLabel158 As Label
    Friend WithEvents CalcLabel232 As Label
    Friend WithEvents CalcLabel187 As Label
    Friend WithEvents CalcLabel213 As Label
    Friend WithEvents CalcLabel417 As Label
    Friend WithEvents CalcLabel78 As Label
    Friend WithEvents CalcLabel184 As Label
    Friend WithEvents CalcLabel138 As Label
    Friend WithEvents CalcLabel390 As Label
    Friend WithEvents CalcLabel144 As Label
    ''' <summary>
    ''' Fields with the bare Label prefix have their own number set, and several numbers overlap
    ''' with the Secondary, Content and Calc sets.
    ''' </summary>
    Friend WithEvents Label121 As Label
    Friend WithEvents Label537 As Label
    Friend WithEvents Label308 As Label
    Friend WithEvents Label131 As Label
    Friend WithEvents Label132 As Label
    Friend WithEvents Label130 As Label
    Friend WithEvents Label133 As Label
    Friend WithEvents Label566 As Label
    Friend WithEvents Label464 As Label
    Friend WithEvents Label153 As Label
    Friend WithEvents Label188 As Label
    Friend WithEvents Label140 As Label
    Friend WithEvents Label149 As Label
    Friend WithEvents Label135 As Label
    Friend WithEvents Label137 As Label
    Friend WithEvents Label152 As Label
    Friend WithEvents Label142 As Label
    Friend WithEvents Label156 As Label
    Friend WithEvents Label236 As Label
    Friend WithEvents Label186 As Label
    Friend WithEvents Label189 As Label
    Friend WithEvents Label208 As Label
    Friend WithEvents Label212 As Label
    Friend WithEvents Label420 As Label
    Friend WithEvents Label204 As Label
    Friend WithEvents Label354 As Label
    Friend WithEvents Label610 As Label
    Friend WithEvents Label241 As Label
    Friend WithEvents Label207 As Label
    Friend WithEvents Label285 As Label
    Friend WithEvents Label210 As Label
    Friend WithEvents Label300 As Label
    Friend WithEvents Label228 As Label
    Friend WithEvents Label351 As Label
    Friend WithEvents Label350 As Label
    Friend WithEvents Label222 As Label
    Friend WithEvents Label223 As Label
    Friend WithEvents Label225 As Label
    Friend WithEvents Label224 As Label
    Friend WithEvents Label226 As Label
    Friend WithEvents Label227 As Label
    Friend WithEvents Label233 As Label
    Friend WithEvents Label234 As Label
    Friend WithEvents Label531 As Label
    Friend WithEvents Label530 As Label
    Friend WithEvents Label525 As Label
    Friend WithEvents Label231 As Label
    Friend WithEvents Label230 As Label
    Friend WithEvents Label235 As Label
    Friend WithEvents Label239 As Label
    Friend WithEvents Label237 As Label
    Friend WithEvents Label238 As Label
    ''' <summary>
    ''' DisplayLabel194 to DisplayLabel197 and DisplayLabel199 to DisplayLabel203 are declared, but
    ''' 198 is not. A loop across 194 to 203 finds no field for that value.
    ''' </summary>
    Friend WithEvents DisplayLabel197 As Label
    Friend WithEvents DisplayLabel229 As Label
    Friend WithEvents DisplayLabel199 As Label
    Friend WithEvents DisplayLabel200 As Label
    Friend WithEvents DisplayLabel195 As Label
    Friend WithEvents DisplayLabel194 As Label
    Friend WithEvents DisplayLabel196 As Label
    Friend WithEvents DisplayLabel527 As Label
    Friend WithEvents DisplayLabel242 As Label
    Friend WithEvents DisplayLabel306 As Label
    Friend WithEvents DisplayLabel423 As Label
    Friend WithEvents DisplayLabel301 As Label
    Friend WithEvents DisplayLabel302 As Label
    Friend WithEvents DisplayLabel534 As Label
    Friend WithEvents DisplayLabel292 As Label
    Friend WithEvents DisplayLabel201 As Label
    Friend WithEvents DisplayLabel202 As Label
    Friend WithEvents DisplayLabel203 As Label
    Friend WithEvents DisplayLabel252 As Label
    Friend WithEvents DisplayLabel418 As Label
    Friend WithEvents DisplayLabel264 As Label
    Friend WithEvents DisplayLabel257 As Label
    Friend WithEvents DisplayLabel419 As Label
    Friend WithEvents DisplayLabel542 As Label
    Friend WithEvents DisplayLabel266 As Label
    Friend WithEvents DisplayLabel526 As Label
    Friend WithEvents DisplayLabel268 As Label
    Friend WithEvents DisplayLabel269 As Label
    Friend WithEvents DisplayLabel270 As Label
    Friend WithEvents DisplayLabel111 As Label
    Friend WithEvents DisplayLabel255 As Label
    Friend WithEvents DisplayLabel256 As Label
    Friend WithEvents DisplayLabel265 As Label
    Friend WithEvents DisplayLabel353 As Label
    Friend WithEvents DisplayLabel352 As Label
    Friend WithEvents DisplayLabel281 As Label
    Friend WithEvents DisplayLabel284 As Label
    Friend WithEvents DisplayLabel283 As Label
    Friend WithEvents DisplayLabel296 As Label
    Friend WithEvents DisplayLabel295 As Label
    Friend WithEvents DisplayLabel288 As Label
    Friend WithEvents DisplayLabel289 As Label
    Friend WithEvents DisplayLabel304 As Label
    Friend WithEvents DisplayLabel539 As Label
    Friend WithEvents DisplayLabel286 As Label
    Friend WithEvents DisplayLabel290 As Label
    Friend WithEvents DisplayLabel305 As Label
    Friend WithEvents DisplayLabel540 As Label
    Friend WithEvents DisplayLabel287 As Label
    Friend WithEvents DisplayLabel541 As Label
    Friend WithEvents DisplayLabel291 As Label
    Friend WithEvents DisplayLabel307 As Label
    Friend WithEvents DisplayLabel282 As Label
    Friend WithEvents DisplayLabel293 As Label
    Friend WithEvents DisplayLabel294 As Label
    Friend WithEvents DisplayLabel297 As Label
    Friend WithEvents DisplayLabel299 As Label
    Friend WithEvents DisplayLabel298 As Label
    ''' <summary>
    ''' The full type name is needed here because System.Windows.Controls.Primitives is not
    ''' imported. The field also has the same name as its type.
    ''' </summary>
    Friend WithEvents Popup As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' Label57 shares its suffix with SecondaryLabel57; both are separate Label controls.
    ''' </summary>
    Friend WithEvents Label57 As Label
    Friend WithEvents GrdImages As Grid
    Friend WithEvents ImgCombi As Image
    ''' <summary>
    ''' The four arrow image fields differ only in their last letter. Each is its own Image with its
    ''' own events.
    ''' </summary>
    Friend WithEvents ImgArrowS As Image
    Friend WithEvents ImgArrowN As Image
    Friend WithEvents ImgArrowE As Image
    Friend WithEvents ImgArrowW As Image
    Friend WithEvents ImgList As Image
    Friend WithEvents ImgLabels As Image
    Friend WithEvents ImgRight As Image
    Friend WithEvents ImgLeft As Image
    ''' <summary>
    ''' OptOff and OptOn are two separate Image fields. Showing one does not hide the other unless a
    ''' method changes both.
    ''' </summary>
    Friend WithEvents OptOff As Image
    Friend WithEvents OptOn As Image
    ''' <summary>
    ''' ColYellow is a Button declared among Image fields. A WPF Button raises Click, which an Image
    ''' does not, so image fields respond only through mouse events.
    ''' </summary>
    Friend WithEvents ColYellow As Button
    ''' <summary>
    ''' The Plus and Minus images come in Red and Green versions, four separate fields in all.
    ''' </summary>
    Friend WithEvents ImgPlusRed As Image
    Friend WithEvents ImgPlusGreen As Image
    Friend WithEvents ImgMinusRed As Image
    Friend WithEvents ImgMinusGreen As Image
    Friend WithEvents ImgSmaller As Image
    ''' <summary>
    ''' The ImgMan fields cover suffixes 5 to 8 only, declared out of numeric order.
    ''' </summary>
    Friend WithEvents ImgMan5 As Image
    Friend WithEvents ImgMan7 As Image
    Friend WithEvents ImgMan6 As Image
    Friend WithEvents ImgMan8 As Image
    Friend WithEvents ImageStop As Image
    Friend WithEvents ImageGo As Image
    Friend WithEvents Image10 As Image
    Friend WithEvents GrdAsym1 As Grid
    ''' <summary>
    ''' ZoneButton0 uses suffix 0, while the ZoneImage fields run from 5 to 8.
    ''' </summary>
    Friend WithEvents ZoneButton0 As Button
    Friend WithEvents Label52 As Label
    Friend WithEvents Label53 As Label
    Friend WithEvents Label54 As Label
    Friend WithEvents GrdYShadow As Grid
    Friend WithEvents ZoneImage5 As Image
    Friend WithEvents ZoneImage6 As Image
    Friend WithEvents ZoneImage7 As Image
    Friend WithEvents ZoneImage8 As Image
    ''' <summary>
    ''' BannerLabel fields cover every suffix from 1 to 12, though they are declared out of order.
    ''' </summary>
    Friend WithEvents BannerLabel2 As Label
    Friend WithEvents BannerLabel1 As Label
    Friend WithEvents BannerLabel3 As Label
    Friend WithEvents BannerLabel4 As Label
    Friend WithEvents BannerLabel6 As Label
    Friend WithEvents BannerLabel5 As Label
    Friend WithEvents BannerLabel7 As Label
    Friend WithEvents BannerLabel8 As Label
    Friend WithEvents BannerLabel10 As Label
    Friend WithEvents BannerLabel9 As Label
    Friend WithEvents BannerLabel11 As Label
    Friend WithEvents BannerLabel12 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents Label33 As Label
    Friend WithEvents Label31 As Label
    ''' <summary>
    ''' Each Bt...Close button is its own field and raises its own Click event.
    ''' </summary>
    Friend WithEvents BtFloorClose As Button
    Friend WithEvents GrdIcons1 As Grid
    Friend WithEvents Label99 As Label
    Friend WithEvents BtIconsClose As Button
    Friend WithEvents Label10 As Label
    Friend WithEvents HexCLabC As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents BtOptClose As Button
    Friend WithEvents BtCallOptClose As Button
    ''' <summary>
    ''' A WPF RadioButton's IsChecked is Nullable(Of Boolean). RadioButtons that share a parent and
    ''' set no GroupName uncheck each other.
    ''' </summary>
    Friend WithEvents OptCopyCallsAZ As RadioButton
    ''' <summary>
    ''' TextBox resolves to the WPF control from System.Windows.Controls. Importing
    ''' System.Windows.Forms.TextBox brings in only that class's members, not a second TextBox type
    ''' name.
    ''' </summary>
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents BtToolOptClose As Button
    Friend WithEvents Label25 As Label
    Friend WithEvents StkHexPlace As StackPanel
    Friend WithEvents Label81 As Label
    Friend WithEvents Label82 As Label
    ''' <summary>
    ''' Rectangle resolves to System.Windows.Shapes.Rectangle through the Shapes import.
    ''' </summary>
    Friend WithEvents Rectangle1 As Rectangle
    Friend WithEvents Label8 As Label
    Friend WithEvents BtToolsClose As Button
    Friend WithEvents BtMonitorClose As Button
    Friend WithEvents Label17 As Label
    Friend WithEvents Label61 As Label
    Friend WithEvents BtLearnClose As Button
    Friend WithEvents Label67 As Label
    Friend WithEvents Label63 As Label
    Friend WithEvents StkVar As StackPanel
    ''' <summary>
    ''' A ToolBarTray arranges ToolBar children into bands.
    ''' </summary>
    Friend WithEvents ToolBarTray1 As ToolBarTray
    Friend WithEvents Label51 As Label
    Friend WithEvents Label71 As Label
    Friend WithEvents Label9 As Label
    ''' <summary>
    ''' TextBlock1 shows its text through the Text property, while the Label fields use Content,
    ''' which accepts any object.
    ''' </summary>
    Friend WithEvents TextBlock1 As TextBlock
    ''' <summary>
    ''' A Border holds exactly one Child; setting Child replaces whatever was there.
    ''' </summary>
    Friend WithEvents Border2 As Border
    Friend WithEvents StackPanel10 As StackPanel
    Friend WithEvents StackPanel11 As StackPanel
    Friend WithEvents Label56 As Label
    Friend WithEvents Border3 As Border
    ''' <summary>
    ''' Image11 and Image12 show whatever their Source is set to and draw nothing while Source is
    ''' Nothing.
    ''' </summary>
    Friend WithEvents Image11 As Image
    Friend WithEvents Border4 As Border
    Friend WithEvents Image12 As Image

End Class
