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
    Dim MainMode As Integer
    Dim LastMode As Integer
    Dim IsDraw As Boolean
    ''' <summary>
    ''' A Process object holds an operating-system handle until it is disposed, even after the
    ''' program it started has exited. Reading exit information from a Process that was never
    ''' started throws.
    ''' </summary>
    Dim CheckersProc As Process
    Dim IsArky As Boolean
    Dim LIndex As Integer
    Dim FlowCall1 As Integer
    Dim FlowCall2 As Integer
    Dim FlowCallLen As Integer
    Dim FlowCol As Integer
    Dim FlowHandFlag As Boolean
    Dim ExIndex As Integer
    Dim TickInt As Integer
    Dim CorrInt As Integer
    Dim HexMRun As Boolean
    Dim CTEnd As Integer
    Dim HexForm As Integer
    ''' <summary>
    ''' All three are Integer because the single As clause covers the whole list.
    ''' </summary>
    Dim CTShad As Integer
    Dim CTFlip As Integer
    Dim HexShad As Integer
    Dim HexZEnds As Boolean
    Dim HexZStarted As Boolean
    Dim LastZHexForm As Integer
    Dim CMCtForm As Integer
    Dim CMCtFlip As Integer
    Dim CMEndForm As Integer
    Dim CMEndFlip As Integer
    ''' <summary>
    ''' This holds a reference to OpenGLEventArgs after the event that created it has returned. It
    ''' stays Nothing until assigned.
    ''' </summary>
    Dim glargs As SharpGL.SceneGraph.OpenGLEventArgs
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
    Dim MP3Player As Mp3PlayerWindow
    ''' <summary>
    ''' A WebClient allows one pending operation at a time and throws NotSupportedException if a
    ''' second starts before the first completes. Any transfers that can overlap therefore need
    ''' separate instances. Completion events of its async methods are raised on the synchronization
    ''' context that started them, which is the UI thread when started from this window.
    ''' </summary>
    Dim ChatNet1 As WebClient
    Dim ChatNet2 As WebClient
    Dim ChatStarted As Boolean
    Dim ChatTime As Integer
    Dim ChatShow As Integer
    Dim ChatConnected As Boolean
    Dim MyCallsLoaded As Boolean
    Dim MyFlag As Boolean
    Dim LastRoll As Integer
    Dim LastRollActs As String

    Friend WithEvents BtSlidePrev As Button
    Friend WithEvents BtSlideNext As Button
    ''' <summary>
    ''' A WPF Slider raises ValueChanged whenever Value changes, including when its starting value
    ''' is applied as the window is built. A handler can therefore run before later controls and
    ''' fields in this class are set. The same holds for the Checked events of the check boxes and
    ''' radio buttons below.
    ''' </summary>
    Friend WithEvents LbKeyAct As Label
    Friend WithEvents LbKeyCmd As Label
    Friend WithEvents LbActList As Label
    Friend WithEvents LbVerify As Label
    Friend WithEvents TxtMatch As TextBox
    Friend WithEvents ChkLong As CheckBox
    Friend WithEvents TxtLong As TextBox
    Friend WithEvents BtOutCalls As Button
    Friend WithEvents BtRoutOpen As Button
    Friend WithEvents Border1 As Border
    Friend WithEvents BordInsert As Border
    Friend WithEvents BtInsertCall As Image
    Friend WithEvents BordRemove As Border
    Friend WithEvents BtRemoveCall As Image
    Friend WithEvents BordModules As Border
    Friend WithEvents LbRoutine As Label
    Friend WithEvents LbTest As Label
    Friend WithEvents BtRoutExplore As Button
    Friend WithEvents Border5 As Border
    Friend WithEvents BtRoutTop As Image
    Friend WithEvents Border8 As Border
    Friend WithEvents BtRoutRun As Image
    Friend WithEvents Border9 As Border
    Friend WithEvents BtRoutFwd As Image
    Friend WithEvents Border10 As Border
    Friend WithEvents BtRoutBack As Image
    Friend WithEvents Border6 As Border
    Friend WithEvents BtRoutClear As Button
    Friend WithEvents BtRoutCopy As Button
    Friend WithEvents BtRoutCrop As Button
    Friend WithEvents GrdStack As Grid
    Friend WithEvents LstStack As ListBox
    Friend WithEvents BtClearStack As Button
    Friend WithEvents BtStackNext As Button
    Friend WithEvents GrdFormLists As Grid
    Friend WithEvents ComForms As ComboBox
    Friend WithEvents ComFGroups As ComboBox
    Friend WithEvents GrdMems As Grid
    Friend WithEvents StkMems As StackPanel
    Friend WithEvents Rnd11 As Label
    Friend WithEvents Rnd22 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents MemberLabelOne As Label
    Friend WithEvents MemberLabelTwo As Label
    Friend WithEvents MemberLabelThree As Label
    Friend WithEvents MemberLabelFour As Label
    Friend WithEvents ImgFasr As Image
    Friend WithEvents LbHexCT As Label
    Friend WithEvents LbMYFlag As Label
    Friend WithEvents Floor As Canvas
    ''' <summary>
    ''' Through the System.Windows.Shapes import, Rectangle, Line and Ellipse here are WPF shape
    ''' elements, not drawing structures. They can be placed on a Canvas and positioned with its
    ''' attached properties.
    ''' </summary>
    Friend WithEvents Rec1 As Rectangle
    Friend WithEvents BoyBorderOne As Border
    Friend WithEvents ImgBoy1 As Image
    Friend WithEvents Circ1 As Rectangle
    Friend WithEvents Girl1 As Border
    Friend WithEvents ImgGirl1 As Image
    Friend WithEvents Rec2 As Rectangle
    Friend WithEvents BoyBorderTwo As Border
    Friend WithEvents ImgBoy2 As Image
    Friend WithEvents Circ2 As Rectangle
    Friend WithEvents Girl2 As Border
    Friend WithEvents ImgGirl2 As Image
    Friend WithEvents Rec3 As Rectangle
    Friend WithEvents BoyBorderThree As Border
    Friend WithEvents ImgBoy3 As Image
    Friend WithEvents Circ3 As Rectangle
    Friend WithEvents Girl3 As Border
    Friend WithEvents ImgGirl3 As Image
    Friend WithEvents Rec4 As Rectangle
    Friend WithEvents BoyBorderFour As Border
    Friend WithEvents ImgBoy4 As Image
    Friend WithEvents Circ4 As Rectangle
    Friend WithEvents Girl4 As Border
    Friend WithEvents ImgGirl4 As Image
    Friend WithEvents Rec5 As Rectangle
    Friend WithEvents BoyBorderFive As Border
    Friend WithEvents ImgBoy5 As Image
    Friend WithEvents Circ5 As Rectangle
    Friend WithEvents Girl5 As Border
    Friend WithEvents ImgGirl5 As Image
    Friend WithEvents Rec6 As Rectangle
    Friend WithEvents BoyBorderSix As Border
    Friend WithEvents ImgBoy6 As Image
    Friend WithEvents Circ6 As Rectangle
    Friend WithEvents Girl6 As Border
    Friend WithEvents ImgGirl6 As Image
    Friend WithEvents Rec7 As Rectangle
    Friend WithEvents BoyBorderSeven As Border
    Friend WithEvents ImgBoy7 As Image
    Friend WithEvents Circ7 As Rectangle
    Friend WithEvents Girl7 As Border
    Friend WithEvents ImgGirl7 As Image
    Friend WithEvents Rec8 As Rectangle
    Friend WithEvents BoyBorderEight As Border
    Friend WithEvents ImgBoy8 As Image
    Friend WithEvents Circ8 As Rectangle
    Friend WithEvents Girl8 As Border
    Friend WithEvents ImgGirl8 As Image
    Friend WithEvents Rec9 As Rectangle
    Friend WithEvents Rec10 As Rectangle
    Friend WithEvents BoyBorderTen As Border
    Friend WithEvents Image2 As Image
    Friend WithEvents Rec11 As Rectangle
    Friend WithEvents BoyBorderEleven As Border
    Friend WithEvents Image3 As Image
    Friend WithEvents Rec12 As Rectangle
    Friend WithEvents BoyBorderTwelve As Border
    Friend WithEvents Image4 As Image
    ''' <summary>
    ''' The borders and images for positions nine to twelve do not follow the ImgBoyN and ImgGirlN
    ''' pattern used for one to eight. Code that builds a control name from a position number will
    ''' not find an image for these four positions under that pattern.
    ''' </summary>
    Friend WithEvents BoyBorderNine As Border
    Friend WithEvents Image1 As Image
    Friend WithEvents Girl9 As Border
    Friend WithEvents Image5 As Image
    Friend WithEvents Girl12 As Border
    Friend WithEvents Image6 As Image
    Friend WithEvents Girl11 As Border
    Friend WithEvents Image7 As Image
    Friend WithEvents Girl10 As Border
    Friend WithEvents Image8 As Image
    Friend WithEvents Circ9 As Rectangle
    Friend WithEvents Circ10 As Rectangle
    Friend WithEvents Circ11 As Rectangle
    Friend WithEvents Circ12 As Rectangle
    Friend WithEvents WLine0 As Line
    Friend WithEvents WLine1 As Line
    Friend WithEvents ZLine0 As Line
    Friend WithEvents ZLine1 As Line
    Friend WithEvents ZLine2 As Line
    Friend WithEvents ZLine3 As Line
    Friend WithEvents ZLine4 As Line
    Friend WithEvents ZLine5 As Line
    Friend WithEvents ZLine6 As Line
    Friend WithEvents Num11 As Label
    Friend WithEvents Num21 As Label
    Friend WithEvents Num24 As Label
    Friend WithEvents Num14 As Label
    Friend WithEvents Num23 As Label
    Friend WithEvents Num13 As Label
    Friend WithEvents Num22 As Label
    Friend WithEvents Num12 As Label
    Friend WithEvents Num15 As Label
    Friend WithEvents Num25 As Label
    Friend WithEvents Num16 As Label
    Friend WithEvents Num26 As Label
    Friend WithEvents GrdFloorTop As Grid
    Friend WithEvents GrdFlow As Grid
    Friend WithEvents FlowLab1 As Label
    Friend WithEvents FlowLab2 As Label
    Friend WithEvents FlowLab3 As Label
    Friend WithEvents FlowLab4 As Label
    Friend WithEvents FlowCallLab1 As Label
    Friend WithEvents FlowCallLab2 As Label
    Friend WithEvents BtViewN As Button
    Friend WithEvents BtViewS As Button
    Friend WithEvents BtViewW As Button
    Friend WithEvents BtViewE As Button
    Friend WithEvents LbCopyRight As Label
    Friend WithEvents GrdApp As Grid
    Friend WithEvents AppList As ListBox
    Friend WithEvents BtModAfter As Button
    Friend WithEvents LbAppCall As Label
    Friend WithEvents GrdActives As Grid
    Friend WithEvents AppLabelOne As Label
    Friend WithEvents AppLabelTwo As Label
    Friend WithEvents AppLabelThree As Label
    Friend WithEvents AppLabelFour As Label
    Friend WithEvents ActiveLabelOne As Label
    Friend WithEvents ActiveLabelTwo As Label
    Friend WithEvents AppLabelSeven As Label
    Friend WithEvents AppLabelEight As Label
    Friend WithEvents ActiveLabel11 As Label
    Friend WithEvents ActiveLabel12 As Label
    Friend WithEvents AppLabelNine As Label
    Friend WithEvents AppLabelTen As Label
    Friend WithEvents AppLabelZero As Label
    Friend WithEvents PrimaryLabel14 As Label
    Friend WithEvents PrimaryLabel13 As Label
    Friend WithEvents ActiveLabel15 As Label
    Friend WithEvents ActiveLabel16 As Label
    Friend WithEvents ActiveLabel17 As Label
    Friend WithEvents PrimaryLabel20 As Label
    Friend WithEvents GrdGen1 As Grid
    Friend WithEvents StkGetouts As StackPanel
    Friend WithEvents ControlLabel168 As Label
    Friend WithEvents ControlLabel5 As Label
    Friend WithEvents ControlLabel171 As Label
    Friend WithEvents CLabGen13 As Label
    Friend WithEvents CLabGen12 As Label
    Friend WithEvents SecondaryLabel190 As Label
    Friend WithEvents MsGrid As Grid
    Friend WithEvents StackPanelM1 As StackPanel
    Friend WithEvents MsLabel As Label
    Friend WithEvents SecondaryLabel341 As Label
    Friend WithEvents SecondaryLabel342 As Label
    Friend WithEvents SecondaryLabel3 As Label
    Friend WithEvents SecondaryLabel576 As Label
    Friend WithEvents SecondaryLabel339 As Label
    Friend WithEvents SecondaryLabel349 As Label
    Friend WithEvents StackPanelM2 As StackPanel
    Friend WithEvents SecondaryLabel409 As Label
    Friend WithEvents SecondaryLabel13 As Label
    Friend WithEvents SecondaryLabel12 As Label
    Friend WithEvents SecondaryLabel408 As Label
    Friend WithEvents SecondaryLabel449 As Label
    Friend WithEvents Slash449 As Label
    Friend WithEvents SecondaryLabel309 As Label
    Friend WithEvents Slash24 As Label
    Friend WithEvents SecondaryLabel24 As Label
    Friend WithEvents StackPanelM3 As StackPanel
    Friend WithEvents SecondaryLabel462 As Label
    Friend WithEvents Slash545 As Label
    Friend WithEvents SecondaryLabel545 As Label
    Friend WithEvents SecondaryLabel60 As Label
    Friend WithEvents Slash59 As Label
    Friend WithEvents SecondaryLabel59 As Label
    Friend WithEvents SecondaryLabel550 As Label
    Friend WithEvents Slash35 As Label
    Friend WithEvents SecondaryLabel35 As Label
    Friend WithEvents StackPanelM9 As StackPanel
    Friend WithEvents SecondaryLabel82 As Label
    Friend WithEvents Slash83 As Label
    Friend WithEvents SecondaryLabel83 As Label
    Friend WithEvents SecondaryLabel562 As Label
    Friend WithEvents Slash80 As Label
    Friend WithEvents SecondaryLabel80 As Label
    Friend WithEvents SecondaryLabel57 As Label
    Friend WithEvents SecondaryLabel106 As Label
    Friend WithEvents SecondaryLabel58 As Label
    Friend WithEvents StackPanelM4 As StackPanel
    Friend WithEvents SecondaryLabel42 As Label
    Friend WithEvents Slash180 As Label
    Friend WithEvents SecondaryLabel180 As Label
    Friend WithEvents SecondaryLabel518 As Label
    Friend WithEvents SecondaryLabel36 As Label
    Friend WithEvents Slash37 As Label
    Friend WithEvents SecondaryLabel37 As Label
    Friend WithEvents Slash112 As Label
    Friend WithEvents SecondaryLabel112 As Label
    Friend WithEvents Slash473 As Label
    Friend WithEvents SecondaryLabel473 As Label
    Friend WithEvents StackPanelM7 As StackPanel
    Friend WithEvents SecondaryLabel345 As Label
    Friend WithEvents SecondaryLabel40 As Label
    Friend WithEvents SecondaryLabel41 As Label
    Friend WithEvents SecondaryLabel88 As Label
    Friend WithEvents SecondaryLabel89 As Label
    Friend WithEvents SecondaryLabel46 As Label
    Friend WithEvents SecondaryLabel416 As Label
    Friend WithEvents StackPanelM8 As StackPanel
    Friend WithEvents SecondaryLabel48 As Label
    Friend WithEvents SecondaryLabel347 As Label
    Friend WithEvents Slash346 As Label
    Friend WithEvents SecondaryLabel346 As Label
    Friend WithEvents SecondaryLabel25 As Label
    Friend WithEvents SecondaryLabel343 As Label
    Friend WithEvents SecondaryLabel81 As Label
    Friend WithEvents StackPanelM10 As StackPanel
    Friend WithEvents SecondaryLabel66 As Label
    Friend WithEvents SecondaryLabel577 As Label
    Friend WithEvents SecondaryLabel173 As Label
    Friend WithEvents SecondaryLabel422 As Label
    Friend WithEvents ContentPanel13 As StackPanel
    Friend WithEvents ContentLabel86 As Label
    Friend WithEvents Slash85 As Label
    Friend WithEvents ContentLabel85 As Label
    Friend WithEvents CLabGen11 As Label
    Friend WithEvents Slash169 As Label
    Friend WithEvents ContentLabel169 As Label
    Friend WithEvents Slash170 As Label
    Friend WithEvents ContentLabel170 As Label
    Friend WithEvents ContentLabel90 As Label
    Friend WithEvents ContentLabel96 As Label
    Friend WithEvents ContentPanel5 As StackPanel
    Friend WithEvents ContentLabel433 As Label
    Friend WithEvents ContentLabel471 As Label
    Friend WithEvents ContentLabel38 As Label
    Friend WithEvents ContentLabel536 As Label
    Friend WithEvents Slash26 As Label
    Friend WithEvents ContentLabel26 As Label
    Friend WithEvents ContentPanel6 As StackPanel
    Friend WithEvents ContentLabel27 As Label
    Friend WithEvents ContentLabel28 As Label
    Friend WithEvents ContentLabel29 As Label
    Friend WithEvents ContentLabel31 As Label
    Friend WithEvents ContentPanel12 As StackPanel
    Friend WithEvents ContentLabel75 As Label
    Friend WithEvents Slash249 As Label
    Friend WithEvents ContentLabel249 As Label
    Friend WithEvents Slash516 As Label
    Friend WithEvents ContentLabel516 As Label
    Friend WithEvents ContentLabel76 As Label
    Friend WithEvents ContentLabel69 As Label
    Friend WithEvents ContentLabel70 As Label
    Friend WithEvents ContentPanel11 As StackPanel
    Friend WithEvents ContentLabel77 As Label
    Friend WithEvents ContentLabel79 As Label
    Friend WithEvents ContentLabel73 As Label
    Friend WithEvents Slash71 As Label
    Friend WithEvents ContentLabel71 As Label
    Friend WithEvents ContentLabel74 As Label
    Friend WithEvents Slash72 As Label
    Friend WithEvents ContentLabel72 As Label
    Friend WithEvents ContentPanel14 As StackPanel
    Friend WithEvents ContentLabel459 As Label
    Friend WithEvents Slash459 As Label
    Friend WithEvents ContentLabel84 As Label
    Friend WithEvents Slash250 As Label
    Friend WithEvents ContentLabel250 As Label
    Friend WithEvents ContentLabel176 As Label
    Friend WithEvents Slash91 As Label
    Friend WithEvents ContentLabel91 As Label
    Friend WithEvents ContentLabel118 As Label
    Friend WithEvents Slash179 As Label
    Friend WithEvents ContentLabel179 As Label
    Friend WithEvents Slash143 As Label
    Friend WithEvents ContentLabel143 As Label
    Friend WithEvents ContentPanel15 As StackPanel
    Friend WithEvents ContentLabel102 As Label
    Friend WithEvents ContentLabel103 As Label
    Friend WithEvents Slash450 As Label
    Friend WithEvents ContentLabel101 As Label
    Friend WithEvents ContentLabel117 As Label
    Friend WithEvents Slash543 As Label
    Friend WithEvents ContentLabel543 As Label
    Friend WithEvents Slash211 As Label
    Friend WithEvents ContentLabel211 As Label
    Friend WithEvents ContentPanel16 As StackPanel
    Friend WithEvents ContentLabel574 As Label
    Friend WithEvents Slash104 As Label
    Friend WithEvents ContentLabel104 As Label
    Friend WithEvents ContentLabel107 As Label
    Friend WithEvents ContentLabel108 As Label
    Friend WithEvents ContentLabel561 As Label
    Friend WithEvents Slash361 As Label
    Friend WithEvents ContentLabel361 As Label
    Friend WithEvents ContentLabel120 As Label
    Friend WithEvents ContentPanel17 As StackPanel
    Friend WithEvents LbPlus1 As Label
    Friend WithEvents ContentLabel50 As Label
    Friend WithEvents ContentLabel564 As Label
    Friend WithEvents ContentLabel47 As Label
    Friend WithEvents ContentLabel448 As Label
    Friend WithEvents ContentLabel340 As Label
    Friend WithEvents ContentPanel18 As StackPanel
    Friend WithEvents ContentLabel450 As Label
    Friend WithEvents ContentLabel348 As Label
    Friend WithEvents ContentLabel63 As Label
    Friend WithEvents Slash64 As Label
    Friend WithEvents CalcLabel64 As Label
    Friend WithEvents CalcLabel65 As Label
    Friend WithEvents CalcLabel49 As Label
    Friend WithEvents MinusStack19 As StackPanel
    Friend WithEvents Label72 As Label
    Friend WithEvents CalcLabel99 As Label
    Friend WithEvents Slash98 As Label
    Friend WithEvents CalcLabel98 As Label
    Friend WithEvents CalcLabel97 As Label
    Friend WithEvents Slash205 As Label
    Friend WithEvents CalcLabel205 As Label
    Friend WithEvents Slash521 As Label
    Friend WithEvents CalcLabel521 As Label
    Friend WithEvents CalcLabel344 As Label
    Friend WithEvents MinusStack20 As StackPanel
    Friend WithEvents Label73 As Label
    Friend WithEvents CalcLabel100 As Label
    Friend WithEvents CalcLabel105 As Label
    Friend WithEvents CalcLabel338 As Label
    Friend WithEvents Slash109 As Label
    Friend WithEvents CalcLabel109 As Label
    Friend WithEvents CalcLabel134 As Label
    Friend WithEvents Slash185 As Label
    Friend WithEvents CalcLabel185 As Label
    Friend WithEvents GrdShadowMS As Grid
    Friend WithEvents GrdGen2 As Grid
    Friend WithEvents MinusSignStack0 As StackPanel
    Friend WithEvents CLabGen5 As Label
    Friend WithEvents CLabGen6 As Label
    Friend WithEvents CLabGen4 As Label
    Friend WithEvents CalcLabel379 As Label
    Friend WithEvents MinusSignStack1 As StackPanel
    Friend WithEvents CalcLabel163 As Label
    Friend WithEvents CalcLabel514 As Label
    Friend WithEvents CalcLabel515 As Label
    Friend WithEvents CalcLabel428 As Label
    Friend WithEvents CalcLabel427 As Label
    Friend WithEvents CalcLabel535 As Label
    Friend WithEvents GrdPlus As Grid
    Friend WithEvents PlusStack1 As StackPanel
    Friend WithEvents LbPlus2 As Label
    Friend WithEvents PlusStack10 As StackPanel
    Friend WithEvents CalcLabel147 As Label
    Friend WithEvents CalcLabel439 As Label
    Friend WithEvents Slash159 As Label
    Friend WithEvents CalcLabel159 As Label
    Friend WithEvents PlusStack11 As StackPanel
    Friend WithEvents CalcLabel145 As Label
    Friend WithEvents Slash146 As Label
    Friend WithEvents CalcLabel146 As Label
    Friend WithEvents CalcLabel154 As Label
    Friend WithEvents PlusStack12 As StackPanel
    Friend WithEvents CalcLabel570 As Label
    Friend WithEvents PlusStack13 As StackPanel
    Friend WithEvents CalcLabel136 As Label
    Friend WithEvents CalcLabel148 As Label
    Friend WithEvents PlusStack16 As StackPanel
    Friend WithEvents LbPlus3 As Label
    Friend WithEvents CalcLabel247 As Label
    Friend WithEvents PlusStack15 As StackPanel
    Friend WithEvents CalcLabel151 As Label
    Friend WithEvents CalcLabel155 As Label
    Friend WithEvents PlusStack14 As StackPanel
    Friend WithEvents CalcLabel157 As Label
    Friend WithEvents Slashl74 As Label
    Friend WithEvents CalcLabel158 As Label
    Friend WithEvents PlusStack19 As StackPanel
    Friend WithEvents CalcLabel232 As Label
    Friend WithEvents CalcLabel187 As Label
    Friend WithEvents PlusStack18 As StackPanel
    Friend WithEvents CalcLabel213 As Label
    Friend WithEvents CalcLabel417 As Label
    Friend WithEvents PlusStack17 As StackPanel
    Friend WithEvents CalcLabel78 As Label
    Friend WithEvents CalcLabel184 As Label
    Friend WithEvents PlusStack9 As StackPanel
    Friend WithEvents CalcLabel138 As Label
    Friend WithEvents Slash390 As Label
    Friend WithEvents CalcLabel390 As Label
    Friend WithEvents CalcLabel144 As Label
    Friend WithEvents PlusStack2 As StackPanel
    Friend WithEvents Label121 As Label
    Friend WithEvents Slash537 As Label
    Friend WithEvents Label537 As Label
    Friend WithEvents Slash308 As Label
    Friend WithEvents Label308 As Label
    Friend WithEvents StackPanel3 As StackPanel
    Friend WithEvents Label131 As Label
    Friend WithEvents Slash132 As Label
    Friend WithEvents Label132 As Label
    Friend WithEvents Label130 As Label
    Friend WithEvents StackPanel4 As StackPanel
    Friend WithEvents Label133 As Label
    Friend WithEvents Label566 As Label
    Friend WithEvents StackPanel5 As StackPanel
    Friend WithEvents Label464 As Label
    Friend WithEvents Slash153 As Label
    Friend WithEvents Label153 As Label
    Friend WithEvents Label188 As Label
    Friend WithEvents StackPanel62 As StackPanel
    Friend WithEvents Label140 As Label
    Friend WithEvents CLabGen7 As Label
    Friend WithEvents Label149 As Label
    Friend WithEvents StackPanel8 As StackPanel
    Friend WithEvents Label135 As Label
    Friend WithEvents Label137 As Label
    Friend WithEvents StackPanel7 As StackPanel
    Friend WithEvents Label152 As Label
    Friend WithEvents Label142 As Label
    Friend WithEvents Label156 As Label
    Friend WithEvents GrdShadowPLUS As Grid
    Friend WithEvents GridA1 As Grid
    Friend WithEvents StackPanel1A2 As StackPanel
    Friend WithEvents Label236 As Label
    Friend WithEvents Label186 As Label
    Friend WithEvents Label189 As Label
    Friend WithEvents StackPanel1A1 As StackPanel
    Friend WithEvents LabelA1 As Label
    Friend WithEvents StackPanel1A7 As StackPanel
    Friend WithEvents Label208 As Label
    Friend WithEvents Label212 As Label
    Friend WithEvents Label420 As Label
    Friend WithEvents StackPanel1A6 As StackPanel
    Friend WithEvents Label204 As Label
    Friend WithEvents Slash354 As Label
    Friend WithEvents Label354 As Label
    Friend WithEvents Label610 As Label
    Friend WithEvents Label302 As Label
    Friend WithEvents StackPanel1A14 As StackPanel
    Friend WithEvents Label241 As Label
    Friend WithEvents Slash207 As Label
    Friend WithEvents Label207 As Label
    Friend WithEvents Label285 As Label
    Friend WithEvents Slash210 As Label
    Friend WithEvents Label210 As Label
    Friend WithEvents Label300 As Label
    Friend WithEvents Slash228 As Label
    Friend WithEvents Label228 As Label
    Friend WithEvents StackPanel1A8 As StackPanel
    Friend WithEvents Label351 As Label
    Friend WithEvents Slash350 As Label
    Friend WithEvents Label350 As Label
    Friend WithEvents Label222 As Label
    Friend WithEvents StackPanel1A9 As StackPanel
    Friend WithEvents Label223 As Label
    Friend WithEvents Label225 As Label
    Friend WithEvents Slash224 As Label
    Friend WithEvents Label224 As Label
    Friend WithEvents StackPanel1A10 As StackPanel
    Friend WithEvents Label226 As Label
    Friend WithEvents Label227 As Label
    Friend WithEvents Label233 As Label
    Friend WithEvents Label234 As Label
    Friend WithEvents StackPanel1A12 As StackPanel
    Friend WithEvents Label531 As Label
    Friend WithEvents Label530 As Label
    Friend WithEvents Label525 As Label
    Friend WithEvents StackPanel1A11 As StackPanel
    Friend WithEvents Label231 As Label
    Friend WithEvents Slash230 As Label
    Friend WithEvents Label230 As Label
    Friend WithEvents Label235 As Label
    Friend WithEvents StackPanel1A13 As StackPanel
    Friend WithEvents Label239 As Label
    Friend WithEvents Label237 As Label
    Friend WithEvents Label238 As Label
    Friend WithEvents RowPanel1A4 As StackPanel
    Friend WithEvents DisplayLabel197 As Label
    Friend WithEvents DisplayLabel229 As Label
    Friend WithEvents DisplayLabel199 As Label
    Friend WithEvents DisplayLabel200 As Label
    Friend WithEvents RowPanel1A3 As StackPanel
    Friend WithEvents DisplayLabel195 As Label
    Friend WithEvents Slash194 As Label
    Friend WithEvents DisplayLabel194 As Label
    Friend WithEvents DisplayLabel196 As Label
    Friend WithEvents DisplayLabel527 As Label
    Friend WithEvents RowPanel1A15 As StackPanel
    Friend WithEvents DisplayLabel242 As Label
    Friend WithEvents DisplayLabel306 As Label
    Friend WithEvents DisplayLabel423 As Label
    Friend WithEvents RowPanel1A16 As StackPanel
    Friend WithEvents DisplayLabel301 As Label
    Friend WithEvents DisplayLabel302 As Label
    Friend WithEvents DisplayLabel534 As Label
    Friend WithEvents Slash292 As Label
    Friend WithEvents DisplayLabel292 As Label
    Friend WithEvents RowPanel1A5 As StackPanel
    Friend WithEvents DisplayLabel201 As Label
    Friend WithEvents DisplayLabel202 As Label
    Friend WithEvents DisplayLabel203 As Label
    Friend WithEvents MainGrid2 As Grid
    Friend WithEvents ColumnPanel17 As StackPanel
    Friend WithEvents StatusLabel2 As Label
    Friend WithEvents DisplayLabel252 As Label
    Friend WithEvents DisplayLabel418 As Label
    Friend WithEvents ColumnPanel18 As StackPanel
    Friend WithEvents DisplayLabel264 As Label
    Friend WithEvents DisplayLabel257 As Label
    Friend WithEvents DisplayLabel419 As Label
    Friend WithEvents ColumnPanel19 As StackPanel
    Friend WithEvents DisplayLabel542 As Label
    Friend WithEvents DisplayLabel266 As Label
    Friend WithEvents DisplayLabel526 As Label
    Friend WithEvents DisplayLabel268 As Label
    Friend WithEvents ColumnPanel21 As StackPanel
    Friend WithEvents DisplayLabel269 As Label
    Friend WithEvents DisplayLabel270 As Label
    Friend WithEvents DisplayLabel111 As Label
    Friend WithEvents ColumnPanel20 As StackPanel
    Friend WithEvents DisplayLabel255 As Label
    Friend WithEvents DisplayLabel256 As Label
    Friend WithEvents DisplayLabel265 As Label
    Friend WithEvents DisplayLabel353 As Label
    Friend WithEvents Slash352 As Label
    Friend WithEvents DisplayLabel352 As Label
    Friend WithEvents ColumnPanel22 As StackPanel
    Friend WithEvents DisplayLabel281 As Label
    Friend WithEvents DisplayLabel284 As Label
    Friend WithEvents DisplayLabel283 As Label
    Friend WithEvents ColumnPanel23 As StackPanel
    Friend WithEvents DisplayLabel296 As Label
    Friend WithEvents DisplayLabel295 As Label
    Friend WithEvents DisplayLabel288 As Label
    Friend WithEvents ColumnPanel24 As StackPanel
    Friend WithEvents DisplayLabel289 As Label
    Friend WithEvents DisplayLabel304 As Label
    Friend WithEvents DisplayLabel539 As Label
    Friend WithEvents DisplayLabel286 As Label
    Friend WithEvents ColumnPanel25 As StackPanel
    Friend WithEvents DisplayLabel290 As Label
    Friend WithEvents DisplayLabel305 As Label
    Friend WithEvents DisplayLabel540 As Label
    Friend WithEvents DisplayLabel287 As Label
    Friend WithEvents ColumnPanel26 As StackPanel
    Friend WithEvents DisplayLabel541 As Label
    Friend WithEvents Slash291 As Label
    Friend WithEvents DisplayLabel291 As Label
    Friend WithEvents DisplayLabel307 As Label
    Friend WithEvents DisplayLabel282 As Label
    Friend WithEvents ColumnPanel28 As StackPanel
    Friend WithEvents DisplayLabel293 As Label
    Friend WithEvents DisplayLabel294 As Label
    Friend WithEvents DisplayLabel297 As Label
    Friend WithEvents ColumnPanel27 As StackPanel
    Friend WithEvents DisplayLabel299 As Label
    Friend WithEvents DisplayLabel298 As Label
    Friend WithEvents LstExtra As ListBox
    Friend WithEvents LabExtra As Label
    Friend WithEvents LabCustom As Label
    ''' <summary>
    ''' The full type name is needed here because System.Windows.Controls.Primitives is not
    ''' imported. The field also has the same name as its type.
    ''' </summary>
    Friend WithEvents Popup As System.Windows.Controls.Primitives.Popup
    Friend WithEvents ScrlList As ScrollViewer
    Friend WithEvents StkList As StackPanel
    ''' <summary>
    ''' VB.NET has no control arrays, so these 180 labels are separate fields. Looping over them by
    ''' number needs an array built from the fields or a lookup by name. If one is renamed or
    ''' removed, any list of them that is built by hand must change too.
    ''' </summary>
    Friend WithEvents LLab1 As Label
    Friend WithEvents LLab2 As Label
    Friend WithEvents LLab3 As Label
    Friend WithEvents LLab4 As Label
    Friend WithEvents LLab5 As Label
    Friend WithEvents LLab6 As Label
    Friend WithEvents LLab7 As Label
    Friend WithEvents LLab8 As Label
    Friend WithEvents LLab9 As Label
    Friend WithEvents LLab10 As Label
    Friend WithEvents LLab11 As Label
    Friend WithEvents LLab12 As Label
    Friend WithEvents LLab13 As Label
    Friend WithEvents LLab14 As Label
    Friend WithEvents LLab15 As Label
    Friend WithEvents LLab16 As Label
    Friend WithEvents LLab17 As Label
    Friend WithEvents LLab18 As Label
    Friend WithEvents LLab19 As Label
    Friend WithEvents LLab20 As Label
    Friend WithEvents LLab21 As Label
    Friend WithEvents LLab22 As Label
    Friend WithEvents LLab23 As Label
    Friend WithEvents LLab24 As Label
    Friend WithEvents LLab25 As Label
    Friend WithEvents LLab26 As Label
    Friend WithEvents LLab27 As Label
    Friend WithEvents LLab28 As Label
    Friend WithEvents LLab29 As Label
    Friend WithEvents LLab30 As Label
    Friend WithEvents LLab31 As Label
    Friend WithEvents LLab32 As Label
    Friend WithEvents LLab33 As Label
    Friend WithEvents LLab34 As Label
    Friend WithEvents LLab35 As Label
    Friend WithEvents LLab36 As Label
    Friend WithEvents LLab37 As Label
    Friend WithEvents LLab38 As Label
    Friend WithEvents LLab39 As Label
    Friend WithEvents LLab40 As Label
    Friend WithEvents LLab41 As Label
    Friend WithEvents LLab42 As Label
    Friend WithEvents LLab43 As Label
    Friend WithEvents LLab44 As Label
    Friend WithEvents LLab45 As Label
    Friend WithEvents LLab46 As Label
    Friend WithEvents LLab47 As Label
    Friend WithEvents LLab48 As Label
    Friend WithEvents LLab49 As Label
    Friend WithEvents LLab50 As Label
    Friend WithEvents LLab51 As Label
    Friend WithEvents LLab52 As Label
    Friend WithEvents LLab53 As Label
    Friend WithEvents LLab54 As Label
    Friend WithEvents LLab55 As Label
    Friend WithEvents LLab56 As Label
    Friend WithEvents LLab57 As Label
    Friend WithEvents LLab58 As Label
    Friend WithEvents LLab59 As Label
    Friend WithEvents LLab60 As Label
    Friend WithEvents LLab61 As Label
    Friend WithEvents LLab62 As Label
    Friend WithEvents LLab63 As Label
    Friend WithEvents LLab64 As Label
    Friend WithEvents LLab65 As Label
    Friend WithEvents LLab66 As Label
    Friend WithEvents LLab67 As Label
    Friend WithEvents LLab68 As Label
    Friend WithEvents LLab69 As Label
    Friend WithEvents LLab70 As Label
    Friend WithEvents LLab71 As Label
    Friend WithEvents LLab72 As Label
    Friend WithEvents LLab73 As Label
    Friend WithEvents LLab74 As Label
    Friend WithEvents LLab75 As Label
    Friend WithEvents LLab76 As Label
    Friend WithEvents LLab77 As Label
    Friend WithEvents LLab78 As Label
    Friend WithEvents LLab79 As Label
    Friend WithEvents LLab80 As Label
    Friend WithEvents LLab81 As Label
    Friend WithEvents LLab82 As Label
    Friend WithEvents LLab83 As Label
    Friend WithEvents LLab84 As Label
    Friend WithEvents LLab85 As Label
    Friend WithEvents LLab86 As Label
    Friend WithEvents LLab87 As Label
    Friend WithEvents LLab88 As Label
    Friend WithEvents LLab89 As Label
    Friend WithEvents LLab90 As Label
    Friend WithEvents LLab91 As Label
    Friend WithEvents LLab92 As Label
    Friend WithEvents LLab93 As Label
    Friend WithEvents LLab94 As Label
    Friend WithEvents LLab95 As Label
    Friend WithEvents LLab96 As Label
    Friend WithEvents LLab97 As Label
    Friend WithEvents LLab98 As Label
    Friend WithEvents LLab99 As Label
    Friend WithEvents LLab100 As Label
    Friend WithEvents LLab101 As Label
    Friend WithEvents LLab102 As Label
    Friend WithEvents LLab103 As Label
    Friend WithEvents LLab104 As Label
    Friend WithEvents LLab105 As Label
    Friend WithEvents LLab106 As Label
    Friend WithEvents LLab107 As Label
    Friend WithEvents LLab108 As Label
    Friend WithEvents LLab109 As Label
    Friend WithEvents LLab110 As Label
    Friend WithEvents LLab111 As Label
    Friend WithEvents LLab112 As Label
    Friend WithEvents LLab113 As Label
    Friend WithEvents LLab114 As Label
    Friend WithEvents LLab115 As Label
    Friend WithEvents LLab116 As Label
    Friend WithEvents LLab117 As Label
    Friend WithEvents LLab118 As Label
    Friend WithEvents LLab119 As Label
    Friend WithEvents LLab120 As Label
    Friend WithEvents LLab121 As Label
    Friend WithEvents LLab122 As Label
    Friend WithEvents LLab123 As Label
    Friend WithEvents LLab124 As Label
    Friend WithEvents LLab125 As Label
    Friend WithEvents LLab126 As Label
    Friend WithEvents LLab127 As Label
    Friend WithEvents LLab128 As Label
    Friend WithEvents LLab129 As Label
    Friend WithEvents LLab130 As Label
    Friend WithEvents LLab131 As Label
    Friend WithEvents LLab132 As Label
    Friend WithEvents LLab133 As Label
    Friend WithEvents LLab134 As Label
    Friend WithEvents LLab135 As Label
    Friend WithEvents LLab136 As Label
    Friend WithEvents LLab137 As Label
    Friend WithEvents LLab138 As Label
    Friend WithEvents LLab139 As Label
    Friend WithEvents LLab140 As Label
    Friend WithEvents LLab141 As Label
    Friend WithEvents LLab142 As Label
    Friend WithEvents LLab143 As Label
    Friend WithEvents LLab144 As Label
    Friend WithEvents LLab145 As Label
    Friend WithEvents LLab146 As Label
    Friend WithEvents LLab147 As Label
    Friend WithEvents LLab148 As Label
    Friend WithEvents LLab149 As Label
    Friend WithEvents LLab150 As Label
    Friend WithEvents LLab151 As Label
    Friend WithEvents LLab152 As Label
    Friend WithEvents LLab153 As Label
    Friend WithEvents LLab154 As Label
    Friend WithEvents LLab155 As Label
    Friend WithEvents LLab156 As Label
    Friend WithEvents LLab157 As Label
    Friend WithEvents LLab158 As Label
    Friend WithEvents LLab159 As Label
    Friend WithEvents LLab160 As Label
    Friend WithEvents LLab161 As Label
    Friend WithEvents LLab162 As Label
    Friend WithEvents LLab163 As Label
    Friend WithEvents LLab164 As Label
    Friend WithEvents LLab165 As Label
    Friend WithEvents LLab166 As Label
    Friend WithEvents LLab167 As Label
    Friend WithEvents LLab168 As Label
    Friend WithEvents LLab169 As Label
    Friend WithEvents LLab170 As Label
    Friend WithEvents LLab171 As Label
    Friend WithEvents LLab172 As Label
    Friend WithEvents LLab173 As Label
    Friend WithEvents LLab174 As Label
    Friend WithEvents LLab175 As Label
    Friend WithEvents LLab176 As Label
    Friend WithEvents LLab177 As Label
    Friend WithEvents LLab178 As Label
    Friend WithEvents LLab179 As Label
    Friend WithEvents LLab180 As Label
    Friend WithEvents BtReset As Button
    Friend WithEvents BtNextCall As Button
    Friend WithEvents BtUndoCall As Button
    Friend WithEvents ImgExploreFwd As Image
    Friend WithEvents ImgExploreBack As Image
    Friend WithEvents GrdChat As Grid
    Friend WithEvents ChatLab As Label
    Friend WithEvents ChatButton As Button
    Friend WithEvents ChatSync As Button
    Friend WithEvents Label57 As Label
    ''' <summary>
    ''' WPF makes radio buttons mutually exclusive by GroupName, or by shared parent when no
    ''' GroupName is set. Moving one of these to another panel can break that grouping.
    ''' </summary>
    Friend WithEvents OptChatNone As RadioButton
    Friend WithEvents OptChatConfirm As RadioButton
    Friend WithEvents OptChatFull As RadioButton
    Friend WithEvents OptChatCalls As RadioButton
    Friend WithEvents LbChatPerm As Label
    Friend WithEvents GrdImages As Grid
    Friend WithEvents ImgCombi As Image
    Friend WithEvents ImgCheckers As Image
    Friend WithEvents ImgDDD As Image
    Friend WithEvents ImgArrowS As Image
    Friend WithEvents ImgArrowN As Image
    Friend WithEvents ImgArrowE As Image
    Friend WithEvents ImgArrowW As Image
    Friend WithEvents ImgList As Image
    Friend WithEvents ImgLabels As Image
    Friend WithEvents ImgCheck As Image
    Friend WithEvents ImgBlank As Image
    Friend WithEvents ImgRight As Image
    Friend WithEvents ImgLeft As Image
    Friend WithEvents ImgDown As Image
    Friend WithEvents OptOff As Image
    Friend WithEvents OptOn As Image
    Friend WithEvents ImgUp As Image
    Friend WithEvents ColRed As Button
    Friend WithEvents ColYellow As Button
    Friend WithEvents ImgPlusRed As Image
    Friend WithEvents ImgLarger As Image
    Friend WithEvents ImgPlusGreen As Image
    Friend WithEvents ImgMinusRed As Image
    Friend WithEvents ImgMinusGreen As Image
    Friend WithEvents ImgSmaller As Image
    Friend WithEvents ImgMan2 As Image
    Friend WithEvents ImgMan1 As Image
    Friend WithEvents ImgMan4 As Image
    Friend WithEvents ImgMan3 As Image
    Friend WithEvents ImgMan5 As Image
    Friend WithEvents ImgMan7 As Image
    Friend WithEvents ImgMan6 As Image
    Friend WithEvents ImgMan8 As Image
    Friend WithEvents ImageStop As Image
    Friend WithEvents ImageGo As Image
    Friend WithEvents Image10 As Image
    Friend WithEvents ImgRunning As Image
    Friend WithEvents ImgPaused As Image
    Friend WithEvents Beeper As Rectangle
    Friend WithEvents GrdVoiceInput As Grid
    Friend WithEvents LbWinCmds As Label
    Friend WithEvents LbVoiceEnd As Label
    Friend WithEvents ImgVoicePause As Image
    Friend WithEvents ImgVoiceListen As Image
    Friend WithEvents GrdAsym1 As Grid
    Friend WithEvents YList As ListBox
    Friend WithEvents ZFormLabel As Label
    Friend WithEvents MFormLabel As Label
    Friend WithEvents ZModeLabel As Label
    Friend WithEvents YActLab0 As Label
    Friend WithEvents YActLab3 As Label
    Friend WithEvents YActLab1 As Label
    Friend WithEvents YActLab4 As Label
    Friend WithEvents YActLab7 As Label
    Friend WithEvents YActLab6 As Label
    Friend WithEvents YActLab5 As Label
    Friend WithEvents YActLab8 As Label
    Friend WithEvents YActLab2 As Label
    Friend WithEvents YZMCheck As CheckBox
    Friend WithEvents ZoneButton0 As Button
    Friend WithEvents Label52 As Label
    Friend WithEvents Label53 As Label
    Friend WithEvents GainSettingLabel As Label
    Friend WithEvents BaseSettingLabel As Label
    Friend WithEvents Label54 As Label
    Friend WithEvents GrdYShadow As Grid
    Friend WithEvents YClose As Button
    Friend WithEvents YSetup As Image
    Friend WithEvents ZoneImage5 As Image
    Friend WithEvents ZoneImage6 As Image
    Friend WithEvents ZoneImage7 As Image
    Friend WithEvents ZoneImage8 As Image
    Friend WithEvents ZPlaneImage1 As Image
    Friend WithEvents ZPlaneImage2 As Image
    Friend WithEvents ZPlaneImage3 As Image
    Friend WithEvents ZPlaneImage4 As Image
    Friend WithEvents YZLab0 As Button
    Friend WithEvents GrdRegion As Grid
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
    Friend WithEvents RegionLabel1 As Label
    Friend WithEvents RegionLabel0 As Label
    Friend WithEvents RegionLabel2 As Label
    Friend WithEvents YScroll1 As Button
    Friend WithEvents YScroll0 As Button
    Friend WithEvents YRegLab As Label
    Friend WithEvents YFind As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents YReg0 As Label
    Friend WithEvents BtYFlip As Button
    Friend WithEvents Label33 As Label
    Friend WithEvents Bt2CPClose As Button
    Friend WithEvents LbCPInfo As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents OptCheckers As RadioButton
    Friend WithEvents Opt3D As RadioButton
    Friend WithEvents BtFloorClose As Button
    Friend WithEvents OptExtCheckers As RadioButton
    Friend WithEvents OptExt3D As RadioButton
    Friend WithEvents ChkExternal As CheckBox
    Friend WithEvents GrdIcons1 As Grid
    Friend WithEvents Label99 As Label
    Friend WithEvents ImgScheme As Image
    Friend WithEvents ChkColNumbers As CheckBox
    Friend WithEvents BtRndColor As Button
    Friend WithEvents ChkColMark As CheckBox
    Friend WithEvents ChkIterate As CheckBox
    Friend WithEvents BtIconsClose As Button
    Friend WithEvents BtDefaultColors As Button
    Friend WithEvents GrdHexActives As Grid
    Friend WithEvents HexALab1 As Label
    Friend WithEvents HexALab2 As Label
    Friend WithEvents HexALab5 As Label
    Friend WithEvents HexALab6 As Label
    Friend WithEvents HexALab7 As Label
    Friend WithEvents HexALab8 As Label
    Friend WithEvents HexALab11 As Label
    Friend WithEvents HexALab12 As Label
    Friend WithEvents HexALab9 As Label
    Friend WithEvents HexALab10 As Label
    Friend WithEvents HexALab0 As Label
    Friend WithEvents HexALab14 As Label
    Friend WithEvents HexALab13 As Label
    Friend WithEvents HexALab15 As Label
    Friend WithEvents HexALab20 As Label
    Friend WithEvents HexArkLab0 As Label
    Friend WithEvents HexALab3 As Label
    Friend WithEvents HexALab4 As Label
    Friend WithEvents HexSLab5 As Label
    Friend WithEvents HexSLab4 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents HexCLabC As Label
    Friend WithEvents HexArkLab1 As Label
    Friend WithEvents HexSLab1 As Label
    Friend WithEvents HexSLab2 As Label
    Friend WithEvents GrdZActives As Grid
    Friend WithEvents RevTLab5 As Label
    Friend WithEvents RevTLab1 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents RevALab1 As Label
    Friend WithEvents RevALab2 As Label
    Friend WithEvents RevTLab2 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents RevBtClose As Button
    Friend WithEvents LstRevCalls As ListBox
    Friend WithEvents OptName As RadioButton
    Friend WithEvents OptKey As RadioButton
    Friend WithEvents OptKeyName As RadioButton
    Friend WithEvents OptVoiceCmd As RadioButton
    Friend WithEvents BtOptClose As Button
    Friend WithEvents Label43 As Label
    Friend WithEvents Label69 As Label
    Friend WithEvents OptRoutineName As RadioButton
    Friend WithEvents OptRoutineKey As RadioButton
    Friend WithEvents Label70 As Label
    Friend WithEvents LbCalls As Label
    Friend WithEvents ChkMS As CheckBox
    Friend WithEvents ChkPLUS As CheckBox
    Friend WithEvents BtCallOptClose As Button
    Friend WithEvents Grid1 As Grid
    Friend WithEvents BtCopyCalls As Button
    Friend WithEvents OptCopyCallsAll As RadioButton
    Friend WithEvents OptCopyCallsForm As RadioButton
    Friend WithEvents OptCopyCallsFASR As RadioButton
    Friend WithEvents ChkCopyCallsFam As CheckBox
    Friend WithEvents Label34 As Label
    Friend WithEvents ChkCopyCallsShorts As CheckBox
    Friend WithEvents OptCopyCallsAZ As RadioButton
    Friend WithEvents OptCopyCallsTO As RadioButton
    Friend WithEvents ChkCopyCallsMy As CheckBox
    Friend WithEvents Grid2 As Grid
    Friend WithEvents BtCopyVoiceActs As Button
    Friend WithEvents Label68 As Label
    Friend WithEvents BtCopyVoiceCalls As Button
    Friend WithEvents ChkOldProg As CheckBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents BtToolOptClose As Button
    Friend WithEvents Label25 As Label
    Friend WithEvents GrdFasr As Grid
    Friend WithEvents Label4 As Label
    Friend WithEvents RowLabel1 As Label
    Friend WithEvents RowLabel2 As Label
    Friend WithEvents RowLabel4 As Label
    Friend WithEvents RowLabel3 As Label
    Friend WithEvents RowLabel6 As Label
    Friend WithEvents RowLabel5 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents FLab1 As Label
    Friend WithEvents FLab0 As Label
    Friend WithEvents FLab2 As Label
    Friend WithEvents FLab3 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents StkHexPlace As StackPanel
    Friend WithEvents Label81 As Label
    Friend WithEvents Label82 As Label
    Friend WithEvents Rectangle1 As Rectangle
    Friend WithEvents Label8 As Label
    Friend WithEvents BtToolsClose As Button
    Friend WithEvents BtDatBase As Button
    Friend WithEvents BtDatVoice As Button
    Friend WithEvents BtDatRoutines As Button
    Friend WithEvents OptDatImport As RadioButton
    Friend WithEvents OptDatExport As RadioButton
    Friend WithEvents BtUpdate As Button
    Friend WithEvents BtRestore As Button
    Friend WithEvents BtBackup As Button
    Friend WithEvents ChkUpdate As CheckBox
    Friend WithEvents BtDatCalls As Button
    Friend WithEvents LbDatFromTo As Label
    Friend WithEvents LstActs As ListBox
    Friend WithEvents BtCloseActs As Button
    Friend WithEvents Label11 As Label
    Friend WithEvents BtCopyActList As Button
    Friend WithEvents BtMonitorClose As Button
    Friend WithEvents Label17 As Label
    Friend WithEvents LbChatClient As Label
    Friend WithEvents LbChatHelp As Label
    Friend WithEvents LbChatEnd As Label
    Friend WithEvents LbChatHost As Label
    Friend WithEvents LbChecker As Label
    Friend WithEvents LbStartAuto As Label
    Friend WithEvents LbEditor As Label
    Friend WithEvents Label61 As Label
    Friend WithEvents BtLearnClose As Button
    Friend WithEvents Label67 As Label
    Friend WithEvents LbMyEdit As Label
    Friend WithEvents ChkMyCalls As CheckBox
    Friend WithEvents ChkMyForms As CheckBox
    Friend WithEvents OptMyHide As RadioButton
    Friend WithEvents OptMyShow As RadioButton
    Friend WithEvents LbMyCalls As Label
    Friend WithEvents LbMyForms As Label
    Friend WithEvents ChkFlow As CheckBox
    Friend WithEvents Label63 As Label
    Friend WithEvents StkVar As StackPanel
    ''' <summary>
    ''' These twelve labels are separate fields, like the LLab labels above. Indexed access needs a
    ''' lookup built from them.
    ''' </summary>
    Friend WithEvents ToolBarTray1 As ToolBarTray
    Friend WithEvents ChatTxt As TextBox
    Friend WithEvents BordMStop As Border
    Friend WithEvents BtRoutStop As Image
    Friend WithEvents BtFloorCopy As Button
    Friend WithEvents Label51 As Label
    Friend WithEvents AutoModUp As CheckBox
    Friend WithEvents BtAutoClose As Button
    Friend WithEvents Label71 As Label
    Friend WithEvents AutoModOp As CheckBox
    Friend WithEvents AutoModOut As CheckBox
    Friend WithEvents AutoModGo As CheckBox
    Friend WithEvents AutoModFlow As CheckBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TextBlock1 As TextBlock
    Friend WithEvents AutoOptNo As RadioButton
    Friend WithEvents StkLbAuto As StackPanel
    Friend WithEvents Border2 As Border
    Friend WithEvents LbAutoReset As Label
    Friend WithEvents StackPanel10 As StackPanel
    Friend WithEvents StackPanel11 As StackPanel
    Friend WithEvents Label56 As Label
    Friend WithEvents Border3 As Border
    Friend WithEvents Image11 As Image
    Friend WithEvents Border4 As Border
    Friend WithEvents Image12 As Image
    Friend WithEvents AutoLessPlus As CheckBox
    Friend WithEvents AutoLessA As CheckBox
    Friend WithEvents AutoPref As CheckBox
    Friend WithEvents AutoMyCalls As CheckBox
    Friend WithEvents AutoMyForms As CheckBox
    Friend WithEvents PrefEnter As TextBox
    Friend WithEvents PrefAdd As Button
    Friend WithEvents PrefClose As Button
    Friend WithEvents PrefRem As Button
    Friend WithEvents PrefList As ListBox
    Friend WithEvents MyCallsClose As Button
    Friend WithEvents AutoMyList As ListBox
    Friend WithEvents ComAutoMyCalls As ComboBox
    Friend WithEvents Label74 As Label
    Friend WithEvents MyFormsClose As Button
    Friend WithEvents AutoMyFormsList As ListBox
    Friend WithEvents ComAutoMyForms As ComboBox
    Friend WithEvents Label75 As Label

End Class
