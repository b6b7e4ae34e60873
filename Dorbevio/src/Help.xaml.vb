' Displays XPS help and Callerlab definition documents in a viewer next to a clickable chapter
' list, and keeps the window instance alive between uses by hiding it rather than closing it.
' ShowHelp opens the file with its associated program, loads it into HelpView, and calls
' ListChapters, which refills LstLinks for that file and sets the title and EndMark. It then
' preselects an entry by text or by ID. Selecting an entry drives the viewer's own find controls,
' located through FindVisualChildByName, to jump to that entry's heading. The shared IsLoad flag
' keeps the selection handler idle while the list is being rebuilt.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Speech.Synthesis
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports SharpGL
Imports SharpGL.OpenGL
Imports System.Windows.Media.Media3D
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows.Xps.Packaging

Partial Public Class HelpWindow
	''' <summary>
	''' Set True once ListChapters has filled the chapter list.
	''' </summary>
	Dim HelpLoaded As Boolean
	''' <summary>
	''' Text that ListChapters sets near the end of the current document. The selection handler
	''' searches forward to it first, so the following backward search for a title starts from
	''' there.
	''' </summary>
	Dim EndMark As String
	''' <summary>
	''' Captured once when this window is constructed. Later changes to
	''' Application.Current.MainWindow are not picked up, and every message box in this class goes
	''' through this reference.
	''' </summary>
	Dim Main As MainWindow = Application.Current.MainWindow

	''' <summary>
	''' Clears Topmost and calls Show on Help each time the Loaded event fires.
	''' </summary>
	Private Sub Help_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Help.Topmost = False
		Help.Show()
	End Sub

	''' <summary>
	''' Unless ShutDown is True, the close is cancelled and the window is only hidden. This keeps
	''' the same instance, and its controls, available for the next ShowHelp call. Errors are
	''' ignored so a failure in HideHelp cannot block the cancel.
	''' </summary>
	Private Sub Help_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
		On Error Resume Next
		If ShutDown = False Then
			HideHelp()
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Loads the document named by source from crtdir and optionally selects an entry in it. A
	''' non-empty txt selects the first entry whose title matches ignoring case. Otherwise a
	''' non-zero id selects the first entry with that ID. When both are empty or zero, nothing is
	''' preselected.
	''' </summary>
	Public Sub ShowHelp(source As String, id As Integer, txt As String)
		' Any runtime error shows the "Could not find" message and then resumes at the statement
		' after the one that failed. It does not leave the method.
		On Error GoTo Err_

		Dim Document As XpsDocument
		Dim ITEM As Integer

		' The file is handed to the operating system with the argument "0". This runs before the
		' existence check below, so a missing file first raises an error here. That error shows
		' the Err_ message, and execution then resumes at the ChkShowHelp test.
		Dim oProcessJob As New System.Diagnostics.ProcessStartInfo()
		oProcessJob.FileName = crtdir & source
		oProcessJob.Arguments = CStr(0)
		System.Diagnostics.Process.Start(oProcessJob)

		' The viewing-choice prompt applies only to the main help file, and only while the
		' ChkShowHelp option is checked.
		If Help.ChkShowHelp.IsChecked And source = "Help.xps" Then
			Msg = "Please select how to view HELP"
			Call Main.CallMessage(1, 12, 3, "ShowHelp", "")
			' MsgCode is read after the message call. A value of 3 unchecks the option and returns
			' before the in-window viewer is loaded.
			If MsgCode = 3 Then
				Help.ChkShowHelp.IsChecked = False
				Exit Sub
			End If
		End If

		' Without this check, constructing the XpsDocument on a missing path would fall into the
		' generic Err_ handler. Here the user gets a message about refreshing the installation and
		' the method returns.
		Dim flexists As Boolean = My.Computer.FileSystem.FileExists(crtdir & source)
		If flexists Then
			Document = New XpsDocument(crtdir & source, System.IO.FileAccess.Read)
		Else
			Msg = "Cannot find the " & source & " file. Run the upgrade from http://www.downloads.example/download.html "
			Msg = Msg & "to refresh your installation (personal data will not be affected)."
			Call Main.CallMessage(1, 2, 2, "Save Routine", "")
			Exit Sub
		End If

		' The fixed document sequence replaces whatever HelpView showed before. FitToWidth then
		' scales the pages to the viewer's current width.
		HelpView.Document = Document.GetFixedDocumentSequence()
		HelpView.FitToWidth()

		' The chapter list is rebuilt for every call, even when the same source is shown again.
		' ListChapters also sets EndMark, which the selection handler needs before any entry is
		' selected below.
		ListChapters(source)
		Help.Visibility = Visibility.Visible
		Help.WindowState = WindowState.Normal
		If txt <> "" Then
			'Locate The help file having a certain code
			For ITEM = 0 To LstLinks.Items.Count - 1
				' The match is made on the whole title, not a prefix. For example, txt "swing"
				' matches "4. Swing" only if that is the full title, so the caller must pass the
				' exact list text.
				If UCase(CType(LstLinks.Items(ITEM), ListItem).ListItemNme) = UCase(txt) Then
					LstLinks.SelectedIndex = ITEM
					LstLinks.ScrollIntoView(LstLinks.Items(ITEM))
					Exit For
				End If
			Next
		ElseIf id <> 0 Then
			'Locate The help file having a certain code
			For ITEM = 0 To LstLinks.Items.Count - 1
				' Several entries share an ID, such as 27 and 30 in the Advance list, and the
				' first one in list order wins. In Help.xps every entry has ID 0, so an id lookup
				' never matches there.
				If CType(LstLinks.Items(ITEM), ListItem).ListItemID = id Then
					' Setting SelectedIndex raises LstLinks_SelectionChanged, which performs the
					' actual search in the document. ListChapters has already reset IsLoad to
					' False, so the handler does not bail out.
					LstLinks.SelectedIndex = ITEM
					LstLinks.ScrollIntoView(LstLinks.Items(ITEM))
					Exit For
				End If
			Next
		End If
		' Stops normal flow from running into the error handler below.
		Return

Err_:
		Msg = "Could not find " & source & " Please make sure that this file exists in the Dorbevio application folder."
		Call Main.CallMessage(1, 2, 2, "Show Help", "")
		' Resumes after the statement that failed. A failure in the middle of the method therefore
		' still lets the remaining steps run.
		Resume Next

	End Sub
	''' <summary>
	''' Hides the window but keeps it alive. Errors are suppressed so hiding succeeds even if the
	''' viewer is in an odd state.
	''' </summary>
	Public Sub HideHelp()
		On Error Resume Next
		' The viewer's document is dropped when the window hides. The next ShowHelp loads it
		' again.
		HelpView.Document = Nothing
		Help.Visibility = Visibility.Hidden
	End Sub

	''' <summary>
	''' Fills LstLinks with the table of contents for a known file name. It also sets the window
	''' title and the EndMark text used by the search. An unrecognised source leaves the list empty
	''' and keeps the previous title and EndMark.
	''' </summary>
	Private Sub ListChapters(source As String)
		On Error Resume Next
		' Clearing and refilling the list can fire SelectionChanged. With IsLoad True, the handler
		' returns without searching.
		IsLoad = True
		LstLinks.Items.Clear()
		Select Case source
			Case "Help.xps"
				Help.Title = "Dorbevio Help"
				EndMark = "©"
				LstLinks.Items.Add(New ListItem(0, "", "1  Dorbevio Licensing"))
				LstLinks.Items.Add(New ListItem(0, "", "2  Getting Started"))
				LstLinks.Items.Add(New ListItem(0, "", "3  Managing the Square"))
				LstLinks.Items.Add(New ListItem(0, "", "3.1  Formations"))
				LstLinks.Items.Add(New ListItem(0, "", "3.2  Active Dancers"))
				LstLinks.Items.Add(New ListItem(0, "", "3.3  Calling"))
				LstLinks.Items.Add(New ListItem(0, "", "3.4  The Call Explorer"))
				LstLinks.Items.Add(New ListItem(0, "", "4  Routines"))
				LstLinks.Items.Add(New ListItem(0, "", "4.1  Record and Play Routines"))
				LstLinks.Items.Add(New ListItem(0, "", "4.2  Load Routines"))
				LstLinks.Items.Add(New ListItem(0, "", "4.3  Save Routines"))
				LstLinks.Items.Add(New ListItem(0, "", "4.4  Insert/Remove Calls"))
				LstLinks.Items.Add(New ListItem(0, "", "4.5  Use Modules"))
				LstLinks.Items.Add(New ListItem(0, "", "4.6  Reverse Calling"))
				LstLinks.Items.Add(New ListItem(0, "", "4.7  Special Properties"))
				LstLinks.Items.Add(New ListItem(0, "", "4.8  Copy and Print Routines"))
				LstLinks.Items.Add(New ListItem(0, "", "4.9  Text to Calls"))
				LstLinks.Items.Add(New ListItem(0, "", "5  Audio Features"))
				LstLinks.Items.Add(New ListItem(0, "", "5.1  The Music Player"))
				LstLinks.Items.Add(New ListItem(0, "", "5.2  Speak Calls"))
				LstLinks.Items.Add(New ListItem(0, "", "6  Speech Recognition"))
				LstLinks.Items.Add(New ListItem(0, "", "6.1  First Steps"))
				LstLinks.Items.Add(New ListItem(0, "", "6.2  Calling with Voice"))
				LstLinks.Items.Add(New ListItem(0, "", "6.3  Mini Modules"))
				LstLinks.Items.Add(New ListItem(0, "", "6.4  Adding Patter"))
				LstLinks.Items.Add(New ListItem(0, "", "7  Tools"))
				LstLinks.Items.Add(New ListItem(0, "", "7.1  Data Tools"))
				LstLinks.Items.Add(New ListItem(0, "", "7.2  The Checker Mover"))
				LstLinks.Items.Add(New ListItem(0, "", "8  The Rectangle Display"))
				LstLinks.Items.Add(New ListItem(0, "", "8.1  Rectangle Formations"))
				LstLinks.Items.Add(New ListItem(0, "", "8.2  Navigating the Rectangle"))
				LstLinks.Items.Add(New ListItem(0, "", "8.3  Technical Aspects"))
				LstLinks.Items.Add(New ListItem(0, "", "9  Manual Mode"))
				LstLinks.Items.Add(New ListItem(0, "", "10  Asymmetric Mode"))
				LstLinks.Items.Add(New ListItem(0, "", "10.1  An Easy Example"))
				LstLinks.Items.Add(New ListItem(0, "", "10.2  How to use Calls"))
				LstLinks.Items.Add(New ListItem(0, "", "10.3  Calling to Half the Square"))
				LstLinks.Items.Add(New ListItem(0, "", "10.4  Giving 2 different Calls"))
				LstLinks.Items.Add(New ListItem(0, "", "10.5  Return to Symmetric (Normalizing)"))
				LstLinks.Items.Add(New ListItem(0, "", "10.6  Asymmetric Arrangements"))
				LstLinks.Items.Add(New ListItem(0, "", "11  Combi Mode"))
				LstLinks.Items.Add(New ListItem(0, "", "12  The Call Editor"))
				LstLinks.Items.Add(New ListItem(0, "", "13  Dorbevio.Net"))
				LstLinks.Items.Add(New ListItem(0, "", "14  2-Couple Mode"))
				LstLinks.Items.Add(New ListItem(0, "", "15  The Choreo Collection"))
				LstLinks.Items.Add(New ListItem(0, "", "16  Learning with Dorbevio"))
				LstLinks.Items.Add(New ListItem(0, "", "16.1  Defining Call Repertoire"))
				LstLinks.Items.Add(New ListItem(0, "", "16.2  The Flow Monitor"))

			Case "Definitions_MS.xps"
				Help.Title = "Callerlab Mainstream Definitions"
				EndMark = "This appendix is still undergoing review and approval."
				LstLinks.Items.Add(New ListItem(0, "", "Basic Program  Part 1 Definitions"))
				' Blank entries act as spacers between sections. Selecting one does nothing
				' because the handler exits on an empty title.
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(1, "", "1. Circle Left / Circle Right"))
				LstLinks.Items.Add(New ListItem(2, "", "2. Forward And Back"))
				LstLinks.Items.Add(New ListItem(3, "", "3. Dosado / Dosado to a Wave"))
				LstLinks.Items.Add(New ListItem(4, "", "4. Swing"))
				LstLinks.Items.Add(New ListItem(5, "", "5. Promenade Family"))
				LstLinks.Items.Add(New ListItem(6, "", "6. Allemande Left"))
				LstLinks.Items.Add(New ListItem(7, "", "7. Arm Turns"))
				LstLinks.Items.Add(New ListItem(8, "", "8. Right and Left Grand Family"))
				LstLinks.Items.Add(New ListItem(9, "", "9. Left-Hand Star / Right-Hand Star"))
				LstLinks.Items.Add(New ListItem(10, "", "10. Pass Thru"))
				LstLinks.Items.Add(New ListItem(11, "", "11. Half Sashay Family"))
				LstLinks.Items.Add(New ListItem(12, "", "12. Turn Back Family"))
				LstLinks.Items.Add(New ListItem(13, "", "13. Separate"))
				LstLinks.Items.Add(New ListItem(14, "", "14. Split Two"))
				LstLinks.Items.Add(New ListItem(15, "", "15. Courtesy Turn"))
				LstLinks.Items.Add(New ListItem(16, "", "16. Ladies Chain Family"))
				LstLinks.Items.Add(New ListItem(17, "", "17. Do Paso"))
				LstLinks.Items.Add(New ListItem(18, "", "18. Lead Right"))
				LstLinks.Items.Add(New ListItem(19, "", "19. Veer Left / Veer Right"))
				LstLinks.Items.Add(New ListItem(20, "", "20. Bend the Line"))
				LstLinks.Items.Add(New ListItem(21, "", "21. Circulate Family"))
				LstLinks.Items.Add(New ListItem(22, "", "22. Right and Left Thru"))
				LstLinks.Items.Add(New ListItem(23, "", "23. Grand Square"))
				LstLinks.Items.Add(New ListItem(24, "", "24. Star Thru"))
				LstLinks.Items.Add(New ListItem(25, "", "25. California Twirl"))
				LstLinks.Items.Add(New ListItem(26, "", "26. Walk Around the Corner"))
				LstLinks.Items.Add(New ListItem(27, "", "27. See Saw"))
				LstLinks.Items.Add(New ListItem(28, "", "28. Square Thru (1,2,3,4) / Left Square Thru (1,2,3,4)"))
				LstLinks.Items.Add(New ListItem(29, "", "29. Circle to a Line"))
				LstLinks.Items.Add(New ListItem(30, "", "30. Dive Thru"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(0, "", "Basic Program  Part 2 Definitions"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(31, "", "31. Wheel Around"))
				LstLinks.Items.Add(New ListItem(32, "", "32. Thar Family"))
				LstLinks.Items.Add(New ListItem(33, "", "33. Slip the Clutch"))
				LstLinks.Items.Add(New ListItem(34, "", "34. Shoot the Star / Shoot the Star Full Around"))
				LstLinks.Items.Add(New ListItem(35, "", "35. Box the Gnat"))
				LstLinks.Items.Add(New ListItem(36, "", "36. *Trade Family"))
				LstLinks.Items.Add(New ListItem(37, "", "37. *Ocean Wave Family"))
				LstLinks.Items.Add(New ListItem(38, "", "38. Alamo Style"))
				LstLinks.Items.Add(New ListItem(39, "", "39. *Swing Thru / Left Swing Thru"))
				LstLinks.Items.Add(New ListItem(40, "", "40. *Run / Cross Run"))
				LstLinks.Items.Add(New ListItem(41, "", "41. Pass the Ocean"))
				LstLinks.Items.Add(New ListItem(42, "", "42. *Extend (from 1/4 Tag only)"))
				LstLinks.Items.Add(New ListItem(43, "", "43. *Wheel And Deal"))
				LstLinks.Items.Add(New ListItem(44, "", "44. *Double Pass Thru"))
				LstLinks.Items.Add(New ListItem(45, "", "45. First Couple Go Left/Right, Next Couple Go Left/Right"))
				LstLinks.Items.Add(New ListItem(46, "", "46. Zoom"))
				LstLinks.Items.Add(New ListItem(47, "", "47. *Flutterwheel / Reverse Flutterwheel"))
				LstLinks.Items.Add(New ListItem(48, "", "48. *Sweep a Quarter"))
				LstLinks.Items.Add(New ListItem(49, "", "49. *Trade By"))
				LstLinks.Items.Add(New ListItem(50, "", "50. *Touch 1/4"))
				LstLinks.Items.Add(New ListItem(51, "", "51. Ferris Wheel"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(0, "", "Mainstream Program Definitions"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(52, "", "52. Cloverleaf "))
				LstLinks.Items.Add(New ListItem(53, "", "53. Turn Thru"))
				LstLinks.Items.Add(New ListItem(54, "", "54. *Eight Chain Thru / Eight Chain 1, 2, 3, etc"))
				LstLinks.Items.Add(New ListItem(55, "", "55. Pass to the Center"))
				LstLinks.Items.Add(New ListItem(56, "", "56. *Single Hinge / Couples Hinge"))
				LstLinks.Items.Add(New ListItem(57, "", "57. Centers In"))
				LstLinks.Items.Add(New ListItem(58, "", "58. Cast Off 3/4"))
				LstLinks.Items.Add(New ListItem(59, "", "59. Spin the Top"))
				LstLinks.Items.Add(New ListItem(60, "", "60. *Walk And Dodge"))
				LstLinks.Items.Add(New ListItem(61, "", "61. Slide Thru"))
				LstLinks.Items.Add(New ListItem(62, "", "62. *Fold / Cross Fold"))
				LstLinks.Items.Add(New ListItem(63, "", "63. *Dixie Style to an Ocean Wave"))
				LstLinks.Items.Add(New ListItem(64, "", "64. *Spin Chain Thru"))
				LstLinks.Items.Add(New ListItem(65, "", "65. *Tag the Line (In/Out/Left/Right)"))
				LstLinks.Items.Add(New ListItem(66, "", "66. *Half Tag "))
				LstLinks.Items.Add(New ListItem(67, "", "67. *Scoot Back"))
				LstLinks.Items.Add(New ListItem(68, "", "68. *Recycle (from a wave only)"))

			Case "Definitions_PLUS.xps"
				Help.Title = "Callerlab Plus Definitions"
				EndMark = "in basic ocean wave styling"
				LstLinks.Items.Add(New ListItem(1, "", "ACEY DEUCEY"))
				LstLinks.Items.Add(New ListItem(2, "", "ALL 8 SPIN THE TOP"))
				LstLinks.Items.Add(New ListItem(3, "", "(ANYTHING) & ROLL"))
				LstLinks.Items.Add(New ListItem(4, "", "(ANYTHING) & SPREAD"))
				LstLinks.Items.Add(New ListItem(5, "", "CHASE RIGHT"))
				LstLinks.Items.Add(New ListItem(6, "", "COORDINATE"))
				LstLinks.Items.Add(New ListItem(7, "", "CROSSFIRE"))
				LstLinks.Items.Add(New ListItem(8, "", "CUT THE DIAMOND"))
				LstLinks.Items.Add(New ListItem(9, "", "DIAMOND CIRCULATE"))
				LstLinks.Items.Add(New ListItem(10, "", "DIXIE GRAND"))
				LstLinks.Items.Add(New ListItem(11, "", "EXPLODE  AND  ... (Anything)"))
				LstLinks.Items.Add(New ListItem(12, "", "EXPLODE THE WAVE"))
				LstLinks.Items.Add(New ListItem(13, "", "FAN THE TOP"))
				LstLinks.Items.Add(New ListItem(14, "", "FLIP THE DIAMOND"))
				LstLinks.Items.Add(New ListItem(15, "", "FOLLOW YOUR NEIGHBOR"))
				LstLinks.Items.Add(New ListItem(16, "", "GRAND SWING THRU"))
				LstLinks.Items.Add(New ListItem(17, "", "LINEAR CYCLE"))
				LstLinks.Items.Add(New ListItem(18, "", "LOAD THE BOAT"))
				LstLinks.Items.Add(New ListItem(19, "", "PEEL OFF"))
				LstLinks.Items.Add(New ListItem(20, "", "PEEL THE TOP"))
				LstLinks.Items.Add(New ListItem(21, "", "PING PONG CIRCULATE"))
				LstLinks.Items.Add(New ListItem(22, "", "RELAY THE DEUCEY"))
				LstLinks.Items.Add(New ListItem(23, "", "SINGLE CIRCLE TO A WAVE"))
				LstLinks.Items.Add(New ListItem(24, "", "SPIN CHAIN & EXCHANGE THE GEARS"))
				LstLinks.Items.Add(New ListItem(25, "", "SPIN CHAIN THE GEARS"))
				LstLinks.Items.Add(New ListItem(26, "", "TEACUP CHAIN"))
				LstLinks.Items.Add(New ListItem(27, "", "3/4 TAG THE LINE"))
				LstLinks.Items.Add(New ListItem(28, "", "TRACK II"))
				LstLinks.Items.Add(New ListItem(29, "", "TRADE THE WAVE"))

			Case "Definitions_A.xps"
				Help.Title = "Callerlab Advance Definitions"
				EndMark = "only the outsides would Face Right"
				' Section headings and concept entries here carry ID 0, so only the numbered calls
				' can be reached by an id lookup.
				LstLinks.Items.Add(New ListItem(0, "", "A-1 Definitions"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(0, "", "Any Hand Concept"))
				LstLinks.Items.Add(New ListItem(0, "", "As Couples Concept"))
				LstLinks.Items.Add(New ListItem(1, "", "Brace Thru"))
				LstLinks.Items.Add(New ListItem(2, "", "Cast a Shadow"))
				LstLinks.Items.Add(New ListItem(3, "", "Chain Reaction"))
				LstLinks.Items.Add(New ListItem(4, "", "Clover and (Anything)"))
				LstLinks.Items.Add(New ListItem(5, "", "Cross Clover and (Anything)"))
				LstLinks.Items.Add(New ListItem(6, "", "Cross Over Circulate"))
				LstLinks.Items.Add(New ListItem(7, "", "Cross Trail Thru"))
				LstLinks.Items.Add(New ListItem(8, "", "Cycle and Wheel"))
				LstLinks.Items.Add(New ListItem(9, "", "Double Star Thru"))
				LstLinks.Items.Add(New ListItem(10, "", "Triple Star Thru"))
				LstLinks.Items.Add(New ListItem(11, "", "Ends Bend"))
				LstLinks.Items.Add(New ListItem(12, "", "Explode and (Anything)"))
				LstLinks.Items.Add(New ListItem(13, "", "Explode the Line"))
				LstLinks.Items.Add(New ListItem(14, "", "Fractional Tops "))
				LstLinks.Items.Add(New ListItem(15, "", "Grand Follow Your Neighbor"))
				LstLinks.Items.Add(New ListItem(16, "", "Horseshoe Turn"))
				LstLinks.Items.Add(New ListItem(17, "", "Lockit"))
				LstLinks.Items.Add(New ListItem(18, "", "Mix"))
				LstLinks.Items.Add(New ListItem(19, "", "Pair Off"))
				LstLinks.Items.Add(New ListItem(20, "", "Partner Hinge"))
				LstLinks.Items.Add(New ListItem(21, "", "Partner Tag"))
				LstLinks.Items.Add(New ListItem(22, "", "Pass In/Out"))
				LstLinks.Items.Add(New ListItem(23, "", "Pass the Sea"))
				LstLinks.Items.Add(New ListItem(24, "", "Quarter In/Out"))
				LstLinks.Items.Add(New ListItem(25, "", "Quarter Thru / Three Quarter Thru"))
				LstLinks.Items.Add(New ListItem(27, "", "Grand Quarter Thru / Grand Three Quarter Thru"))
				LstLinks.Items.Add(New ListItem(27, "", "Right (Left) Roll to a Wave"))
				LstLinks.Items.Add(New ListItem(28, "", "Scoot and Dodge"))
				LstLinks.Items.Add(New ListItem(29, "", "Six-Two Acey Deuce"))
				LstLinks.Items.Add(New ListItem(30, "", "Split Square Chain Thru"))
				LstLinks.Items.Add(New ListItem(30, "", "Split Square Thru"))
				LstLinks.Items.Add(New ListItem(31, "", "Square Chain Thru"))
				LstLinks.Items.Add(New ListItem(32, "", "Step and Slide"))
				LstLinks.Items.Add(New ListItem(33, "", "Swap Around / Reverse Swap Around"))
				LstLinks.Items.Add(New ListItem(34, "", "Transfer the Column"))
				LstLinks.Items.Add(New ListItem(35, "", "Triple Cross/Double Cross"))
				LstLinks.Items.Add(New ListItem(36, "", "Triple Scoot"))
				LstLinks.Items.Add(New ListItem(37, "", "Triple Trade"))
				LstLinks.Items.Add(New ListItem(38, "", "Turn and Deal "))
				LstLinks.Items.Add(New ListItem(39, "", "Wheel Thru / Left Wheel Thru"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(0, "", "A-2 Definitions"))
				LstLinks.Items.Add(New ListItem(0, "", ""))
				LstLinks.Items.Add(New ListItem(51, "", "All 4 Couples / All 8 Concepts"))
				LstLinks.Items.Add(New ListItem(52, "", "All 4 Couples Chase Right"))
				LstLinks.Items.Add(New ListItem(52, "", "All 4 Couples Right and Left Thru"))
				LstLinks.Items.Add(New ListItem(54, "", "All 4 Couples Star Thru, etc."))
				LstLinks.Items.Add(New ListItem(55, "", "All 8 Dixie Style To A Wave"))
				LstLinks.Items.Add(New ListItem(56, "", "All 8 Mix"))
				LstLinks.Items.Add(New ListItem(57, "", "All 8 Swing Thru"))
				LstLinks.Items.Add(New ListItem(58, "", "All 8 Walk and Dodge"))
				LstLinks.Items.Add(New ListItem(59, "", "Checkmate the Column"))
				LstLinks.Items.Add(New ListItem(60, "", "Diamond Chain Thru"))
				LstLinks.Items.Add(New ListItem(61, "", "Hourglass Circulate"))
				LstLinks.Items.Add(New ListItem(62, "", "Cut the Hourglass"))
				LstLinks.Items.Add(New ListItem(63, "", "Flip the Hourglass"))
				LstLinks.Items.Add(New ListItem(64, "", "In/Out Roll Circulate"))
				LstLinks.Items.Add(New ListItem(65, "", "Mini-Busy"))
				LstLinks.Items.Add(New ListItem(66, "", "Motivate"))
				LstLinks.Items.Add(New ListItem(67, "", "Pass and Roll"))
				LstLinks.Items.Add(New ListItem(68, "", "Pass and Roll Your Neighbor"))
				LstLinks.Items.Add(New ListItem(69, "", "Peel and Trail"))
				LstLinks.Items.Add(New ListItem(70, "", "Recycle"))
				LstLinks.Items.Add(New ListItem(71, "", "Remake Family"))
				LstLinks.Items.Add(New ListItem(72, "", "Scoot and Weave"))
				LstLinks.Items.Add(New ListItem(73, "", "Scoot Chain Thru"))
				LstLinks.Items.Add(New ListItem(74, "", "Single Wheel"))
				LstLinks.Items.Add(New ListItem(75, "", "Slip / Slide / Swing / Slither"))
				LstLinks.Items.Add(New ListItem(76, "", "Spin the Windmill"))
				LstLinks.Items.Add(New ListItem(77, "", "Split/Box Counter Rotate"))
				LstLinks.Items.Add(New ListItem(78, "", "Split/Box Transfer"))
				LstLinks.Items.Add(New ListItem(79, "", "Swing and Mix"))
				LstLinks.Items.Add(New ListItem(80, "", "Switch the Wave"))
				LstLinks.Items.Add(New ListItem(81, "", "Switch to a Diamond/Hourglass"))
				LstLinks.Items.Add(New ListItem(82, "", "Trade Circulate"))
				LstLinks.Items.Add(New ListItem(83, "", "Trail Off"))
				LstLinks.Items.Add(New ListItem(84, "", "Transfer and (Anything)"))
				LstLinks.Items.Add(New ListItem(85, "", "Zig Zag / Zag Zig"))
		End Select
		' Re-enables the selection handler now that the list is complete.
		IsLoad = False
		HelpLoaded = True
	End Sub
	''' <summary>
	''' Jumps to an entry's heading using the viewer's built-in find controls. It first searches
	''' forward for EndMark to move the search position near the document end. It then searches
	''' backward for the entry title, landing on the last occurrence before that point. For example,
	''' a title that appears both in a contents page and in the body is found in the body.
	''' </summary>
	Private Sub LstLinks_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LstLinks.SelectionChanged

		On Error Resume Next

		' When nothing is selected (for example after the list is cleared), SelectedIndex is -1
		' and the lookup fails; On Error Resume Next skips the assignment, EntryTitle stays Nothing,
		' and VB compares Nothing equal to "", so the handler exits below.
		Dim EntryTitle As String = CType(LstLinks.Items(LstLinks.SelectedIndex), ListItem).ListItemNme
		' Headings typed into the list as spacers have empty titles and are skipped here, as is
		' any selection made while ListChapters is running.
		If IsLoad Or (EntryTitle = "") Then Exit Sub

		' The find box and buttons are parts of the viewer's template, so they exist only once
		' HelpView has built its visual tree. Each step below is skipped if its control is not
		' found.
		Dim FindBox As TextBox = FindVisualChildByName(Of TextBox)(HelpView, "FindTextBox")
		If Not IsNothing(FindBox) Then
			FindBox.Text = EndMark
		End If

		Dim FindNext As Button = FindVisualChildByName(Of Button)(HelpView, "FindNextButton")
		If Not IsNothing(FindNext) Then
			' Raising ClickEvent directly runs the button's click handling without user input.
			FindNext.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
		End If

		If Not IsNothing(FindBox) Then
			' The title must be placed in the box only after the forward search, because the same
			' box supplies the text for both searches.
			FindBox.Text = EntryTitle
		End If

		Dim FindPrevious As Button = FindVisualChildByName(Of Button)(HelpView, "FindPreviousButton")
		If Not IsNothing(FindPrevious) Then FindPrevious.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))

	End Sub

	''' <summary>
	''' Searches the visual tree below parent, depth first, and returns the first element whose Name
	''' equals name. Each child's own Name is tested before its descendants. Nothing is returned for
	''' a null parent, an empty name, or no match.
	''' </summary>
	Private Function FindVisualChildByName(Of T As DependencyObject)(parent As DependencyObject, name As String) As T
		On Error Resume Next
		' Confirm Parameters
		If ((parent Is Nothing) OrElse String.IsNullOrEmpty(name)) Then
			Return Nothing
		End If

		Dim FoundChild As T

		For i As Integer = 0 To (VisualTreeHelper.GetChildrenCount(parent) - 1)

			Dim childof As DependencyObject = VisualTreeHelper.GetChild(parent, i)

			Dim childname As String

			' TryCast yields Nothing for a non-string value, and the comparison below then fails
			' unless name is empty, which was already excluded.
			childname = TryCast(childof.GetValue(FrameworkElement.NameProperty), String)

			If (childname = name) Then
				' The search ends at the first element with that name. If that element is not of
				' type T, TryCast returns Nothing and no later element is tried.
				Return TryCast(childof, T)
			Else

				' Recursion goes down each branch fully before the next sibling is checked. For
				' example, a match inside the first child's subtree is returned before the second
				' child is examined.
				FoundChild = FindVisualChildByName(Of T)(childof, name)

				If (Not FoundChild Is Nothing) Then
					Return FoundChild
				End If
			End If
		Next
		Return Nothing
	End Function

End Class
