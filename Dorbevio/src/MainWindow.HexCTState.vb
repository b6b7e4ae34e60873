' Builds the on-screen state for a hex formation combined with a second, CT formation, then
' derives related data for the same screen. HexCTShowState reads stored positions from the
' HexForms and Formations tables and writes coordinates and facing into frame 0 of ExFrames, plus
' the VTag, VLeft and VTop arrays. HexCTGetActives and HexCTSetSmartActs fill the active-dancer
' flags and tags and finish with HexSyncLabs("C"). HexCTAdjust rewrites the couples' path across
' frames 1 to CallLen. HexCTShadow moves frame 0 toward the CT formation in four quarter steps
' kept in frames 269 to 272.
Imports System.Math
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.Speech
Imports System.Speech.Synthesis

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Fills frame 0 for hex slots 5, 6, 11 and 12 and the eight CT slots mapped through CTIndices.
    ''' It also sets CTNameLab(1) to CTNameLab(4), which HexCTGetActives later reads to build tags
    ''' 11 and 12.
    ''' </summary>
    Public Sub HexCTShowState()

        Dim x As Integer, x1 As Integer, i As Integer, dadA As OleDb.OleDbDataAdapter, ds As New DataSet, SQL As String = ""
        Dim dadc As OleDb.OleDbDataAdapter, dsc As New DataSet
        Dim stX As String, stPartner As String, dancer As Integer
        Dim stLast As String = "", HandState As String

        ' Any failure, such as a query that returns no row, jumps to the label and ends the sub
        ' quietly, leaving frame 0 partly written.
        On Error GoTo gotfirst

        If IsLoad = True Then
            Exit Sub
        End If

        ' A nonzero HexShad takes the place of HexForm as the formation to show.
        If HexShad = 0 Then
            x = HexForm
        Else
            x = HexShad
        End If

        SelectForm(x)

        SQL = "SELECT * FROM HexForms WHERE FormID = " & x & ";"
        dadA = New OleDb.OleDbDataAdapter(SQL, Connection)

        dadA.Fill(ds, "HexForms")

        ' x is both the column index and the dancer slot; column x holds dancer x and column x + 6
        ' holds its partner x + 6.
        For x = 5 To 6
            stX = ds.Tables("HexForms").Rows(0).Item(x).ToString
            stPartner = ds.Tables("HexForms").Rows(0).Item(x + 6).ToString
            ' Each stored position is ten characters: characters 1-4 are the first coordinate, 5-8
            ' the second, and 9-10 the facing on a 32-step scale.
            i = Mid(stX, 9, 2)

            ' Flipped turns the layout in quarter turns within a 6400 square and adds 8 facing
            ' steps per turn. For example, "1200340005" with Flipped = 1 becomes X 3400, Y 6400 -
            ' 1200 = 5200, facing 13.
            Select Case Flipped
                Case 0
                    ExFrames(0, x, 0) = Mid(stX, 1, 4)
                    ExFrames(0, x, 1) = Mid(stX, 5, 4)

                    ExFrames(0, x + 6, 0) = Mid(stPartner, 1, 4)
                    ExFrames(0, x + 6, 1) = Mid(stPartner, 5, 4)
                Case 1
                    ExFrames(0, x, 0) = Mid(stX, 5, 4)
                    ExFrames(0, x, 1) = 6400 - Mid(stX, 1, 4)

                    ExFrames(0, x + 6, 0) = Mid(stPartner, 5, 4)
                    ExFrames(0, x + 6, 1) = 6400 - Mid(stPartner, 1, 4)

                    i = i + 8

                Case 2
                    ExFrames(0, x, 0) = 6400 - Mid(stX, 1, 4)
                    ExFrames(0, x, 1) = 6400 - Mid(stX, 5, 4)

                    ExFrames(0, x + 6, 0) = 6400 - Mid(stPartner, 1, 4)
                    ExFrames(0, x + 6, 1) = 6400 - Mid(stPartner, 5, 4)

                    i = i + 16

                Case 3
                    ExFrames(0, x, 0) = 6400 - Mid(stX, 5, 4)
                    ExFrames(0, x, 1) = Mid(stX, 1, 4)

                    ExFrames(0, x + 6, 0) = 6400 - Mid(stPartner, 5, 4)
                    ExFrames(0, x + 6, 1) = Mid(stPartner, 1, 4)

                    i = i + 24

            End Select

            ' The hand-state character at position x selects a rotation name. Its first two
            ' characters name the dancer in slot x and its last two name the partner in slot x +
            ' 6.
            HandState = Mid(HexState, x, 1)
            stLast = HexGetRotName(HandState)

            ' A single subtraction of 32 is enough here, because the largest sum, 31 + 24, stays
            ' below 64.
            If i > 31 Then
                i -= 32
            End If
            ExFrames(0, x, 2) = i
            ExDancer(x) = Mid(stLast, 1, 2)
            ' The tag is the two-character name followed by a two-digit facing, for example "12"
            ' and 5 give "1205".
            VTag(x) = Mid(stLast, 1, 2) & Format(i, "00")
            VLeft(x) = ExFrames(0, x, 0)
            VTop(x) = ExFrames(0, x, 1)

            ' The partner faces the opposite way, which is 16 of the 32 steps. Facing 21 gives 37,
            ' which wraps to 5.
            i = i + 16

            If i > 31 Then
                i -= 32
            End If
            ExFrames(0, x + 6, 2) = i
            ExDancer(x + 6) = Right(stLast, 2)
            VTag(x + 6) = Right(stLast, 2) & Format(i, "00")

            VLeft(x + 6) = ExFrames(0, x + 6, 0)
            VTop(x + 6) = ExFrames(0, x + 6, 1)

        Next

        ' The CT formation is laid out in a smaller area: raw values are offset by 1000, and the
        ' flipped axes use 5400 minus the raw value.
        SQL = "SELECT * FROM Formations WHERE FormID = " & CTForm & ";"
        dadc = New OleDb.OleDbDataAdapter(SQL, Connection)

        dadc.Fill(dsc, "Forms")

        ' Columns 1 to 8 of the Formations row are written to whichever ExFrames slots CTIndices
        ' assigns to them.
        For x = 1 To 8
            stX = dsc.Tables("Forms").Rows(0).Item(x).ToString
            i = Mid(stX, 9, 2)

            Select Case CTFlip
                Case 0
                    ExFrames(0, CTIndices(x), 0) = Mid(stX, 1, 4) + 1000
                    ExFrames(0, CTIndices(x), 1) = Mid(stX, 5, 4) + 1000

                Case 1
                    ExFrames(0, CTIndices(x), 0) = Mid(stX, 5, 4) + 1000
                    ExFrames(0, CTIndices(x), 1) = 5000 - Mid(stX, 1, 4) + 400

                    i = i + 8

                Case 2
                    ExFrames(0, CTIndices(x), 0) = 5000 - Mid(stX, 1, 4) + 400
                    ExFrames(0, CTIndices(x), 1) = 5000 - Mid(stX, 5, 4) + 400

                    i = i + 16

                Case 3
                    ExFrames(0, CTIndices(x), 0) = 5000 - Mid(stX, 5, 4) + 400
                    ExFrames(0, CTIndices(x), 1) = Mid(stX, 1, 4) + 1000

                    i = i + 24

            End Select

            ' CT slots 1-4 take the first name of hand states 1-4, and slots 5-8 take the last
            ' name of the same four hand states.
            Select Case x
                Case 1 To 4
                    HandState = Mid(HexState, x, 1)
                    stLast = HexGetRotName(HandState)
                    ExDancer(CTIndices(x)) = Mid(stLast, 1, 2)
                    CTNameLab(x) = Mid(stLast, 1, 1)
                Case Else
                    HandState = Mid(HexState, x - 4, 1)
                    stLast = HexGetRotName(HandState)
                    ExDancer(CTIndices(x)) = Right(stLast, 2)
            End Select

            If i > 31 Then
                i -= 32
            End If

            ExFrames(0, CTIndices(x), 2) = i
            ' Here the tag is numeric. The name string converts implicitly, so "12" with facing 5
            ' gives 1205; a name that is not numeric raises an error and jumps to the handler.
            VTag(CTIndices(x)) = ExDancer(CTIndices(x)) * 100 + i
            VLeft(CTIndices(x)) = ExFrames(0, CTIndices(x), 0)
            VTop(CTIndices(x)) = ExFrames(0, CTIndices(x), 1)

        Next

        Exit Sub
gotfirst:

    End Sub


    ''' <summary>
    ''' Builds the active flags HexCCol and the tags HexCTag from Formations columns 9 to 20 of the
    ''' current CT form. It relies on CTNameLab(1-4) already set by HexCTShowState.
    ''' </summary>
    Private Sub HexCTGetActives()

        Dim dadc As OleDb.OleDbDataAdapter, dsc As New DataSet
        Dim x As Integer, SQL As String = ""
        Dim stY As String

        On Error GoTo gotit

        SQL = "SELECT * FROM Formations WHERE FormID = " & CTForm & ";"
        dadc = New OleDb.OleDbDataAdapter(SQL, Connection)

        dadc.Fill(dsc, "Forms")

        ' Tag 0 always names all four and tags 1 to 12 are cleared, so each call rebuilds the tags
        ' from scratch.
        HexCTag(0) = "1234"

        For x = 1 To 12    'set Test Tags
            HexCTag(x) = ""
        Next

        ' Flag 0 starts at 2 and drops to 1 when a partner is found to be out.
        HexCCol(0) = 2

        For x = 9 To 18
            Select Case x
                Case 2      'skip num box
                Case Else
                    If IsNothing(dsc.Tables("Forms").Rows(0).Item(x)) Then
                    Else
                        stY = dsc.Tables("Forms").Rows(0).Item(x).ToString

                        ' Columns 9-18 feed flags 1-10. A zero value marks the slot inactive;
                        ' otherwise the text becomes the slot's tag.
                        If Val(stY) = 0 Then
                            HexCCol(x - 8) = 0
                        Else
                            HexCTag(x - 8) = stY

                            ' A flag already at 2 is kept, so a manual setting survives the
                            ' rebuild and instead marks group 0 as split.
                            If HexCCol(x - 8) <> 2 Then
                                HexCCol(x - 8) = 1
                            Else
                                HexCCol(0) = 1  'still in (partner out)
                            End If
                        End If
                    End If

                    ' While the label shows "OUT4", flag 2 is forced back to 1 on every pass
                    ' through the loop.
                    If HexCLab2.Content.ToString = "OUT4" Then
                        HexCCol(2) = 1
                    End If
            End Select

        Next

        For x = 11 To 12
            If HexCCol(x) = 2 Then  'broken into two dancers
                HexCCol(0) = 1
                Exit For
            End If
        Next

        ' Columns 19 and 20 give the names of the two pending dancers; a zero value leaves the
        ' label at 0.
        For x = 5 To 6      'names of pending dancers
            CTNameLab(x) = 0
            If IsNothing(dsc.Tables("Forms").Rows(0).Item(x + 14)) Then

            Else
                stY = dsc.Tables("Forms").Rows(0).Item(x + 14).ToString

                If Val(stY) <> 0 Then
                    CTNameLab(x) = stY
                End If
            End If
        Next


        ' Group 13 stays at 2 only if each slot at 2 holds a two-character tag. A single dancer
        ' dancing with more than one other drops it to 1.
        If HexCCol(13) = 2 Then         'all actives in other tag
            For x = 1 To 10
                If HexCCol(x) = 2 Then  'partner's gone so not direct trade
                    If Len(HexCTag(x)) <> 2 Then   'but not two dancer just one dancing with more than 1
                        HexCCol(13) = 1
                        Exit For
                    End If
                End If
            Next
        End If

        ' Dancers 1-4 are appended by number to tag 11 or 12 by their label value. With labels 1,
        ' 2, 1, 2, tag 11 becomes "13" and tag 12 becomes "24".
        For x = 1 To 4
            Select Case CTNameLab(x)
                Case 1
                    HexCTag(11) = HexCTag(11) & CStr(x)
                Case 2
                    HexCTag(12) = HexCTag(12) & CStr(x)
            End Select
        Next

        HexSyncLabs("C")

        Exit Sub
gotit:

    End Sub

    ''' <summary>
    ''' Maps a numeric selection to the digits of ActCode and to one highlighted HexACol entry. A
    ''' value of 0 changes nothing.
    ''' </summary>
    Public Sub HexCTSetSmartActs(XNum As Integer) 'cooperates with manual exceptions

        Dim x As Integer, y As Integer

        On Error GoTo gotit

        If XNum = 0 Then
            Exit Sub
        End If

        ' Any entry left at 2 by an earlier call goes back to 1, so at most one entry set here is
        ' at 2 at a time.
        For x = 2 To 16
            If HexACol(x) = 2 Then      'reset antis
                HexACol(x) = 1
            End If
        Next

        ' Only the first character of ActCode is kept; the three digits after it are rebuilt
        ' below.
        ActCode = Mid(ActCode, 1, 1) & "000"
        AltActs = 0

        Select Case XNum

            Case 1      'all look inward
                y = 0
            Case 3 To 7     'five (lookup)
                Mid(ActCode, 2, 1) = CStr(XNum - 1)
                y = XNum - 1
            Case 70, 80     'lookin 1-4
                Mid(ActCode, 3, 2) = CStr(XNum)
                ' 70 and 80 write their two digits into positions 3-4 and highlight entry 9 or 10.
                ' For example, "A000" becomes "A070" with y = 9.
                y = (XNum \ 10) + 2
            Case Else       'lookout 1-4
                Mid(ActCode, 3, 2) = CStr(XNum)
                ' Any other value also writes positions 3-4 and picks entry XNum \ 10 + 6. For
                ' example, 20 gives "A020" and y = 8.
                y = (XNum \ 10) + 6


        End Select

        ' The value 1 leaves y at 0, so no entry is highlighted.
        If y > 0 Then
            HexACol(y) = 2
        End If

        HexSyncLabs("C")


        Exit Sub
gotit:

    End Sub

    ''' <summary>
    ''' Rewrites the path of couple slots 5, 6, 11 and 12 along one axis for frames 1 to CallLen.
    ''' The couples move 100 per frame for a lead-in, hold, then move back in the final frames so
    ''' they clear the opponents' furthest reach.
    ''' </summary>
    Private Sub HexCTAdjust()     'sort of a precursor

        Dim x As Integer, x1 As Integer, x2 As Integer, x3 As Integer, dadAdj As OleDb.OleDbDataAdapter, dsAdj As New DataSet, SQL As String = ""
        Dim minX As Integer, maxY As Integer, ThisMin As Integer, ThisMax As Integer, moveY As Integer

        Dim changeY As Integer, changeX As Integer
        Dim XYflip As Boolean

        On Error GoTo gotten

        ' Nothing is done without an end formation or for the listed CT forms.
        If CTEnd = 0 Then
            Exit Sub
        End If

        Select Case CTForm
            Case 28, 29, 79, 80, 101, 102
                Exit Sub

            Case Else

                SQL = "SELECT FormID, HexPos1, HexPos2 FROM Formations WHERE FormID = " & CTEnd & ";"
                dadAdj = New OleDb.OleDbDataAdapter(SQL, Connection)

                dadAdj.Fill(dsAdj, "Forms")


                ' HexPos1 and HexPos2 of the end form act as target coordinates; 0 in HexPos1
                ' means the move-back length is derived from the opponents' reach instead.
                x1 = dsAdj.Tables("Forms").Rows(0).Item(1)        'old
                x2 = dsAdj.Tables("Forms").Rows(0).Item(2)        'new

                ' The axis is X when couple slots 5 and 11 are further apart vertically than
                ' horizontally in frame 1; otherwise it is Y.
                If Abs(ExFrames(1, 5, 1) - ExFrames(1, 11, 1)) > Abs(ExFrames(1, 5, 0) - ExFrames(1, 11, 0)) Then
                    XYflip = True
                End If

                ' Despite its name, maxY here collects the smallest Y of the opponents (slots 1-4
                ' and 7-10), and a smaller Y than X also selects the X axis.
                minX = 3500
                maxY = 3500

                For x = 1 To 10
                    If x < 5 Or x > 6 Then 'Opponent names
                        If minX > ExFrames(1, x, 0) Then
                            minX = ExFrames(1, x, 0)
                        End If
                        If maxY > ExFrames(1, x, 1) Then
                            maxY = ExFrames(1, x, 1)
                        End If
                    End If
                Next

                If maxY < minX Then
                    XYflip = True
                End If

                'changeY = 1 = MAXY dancers less than center line
                ' COUPLE UP this end
                If XYflip = True Then
                    ' changeY gives the direction: slots 5 and 6 move by +changeY steps and slots
                    ' 11 and 12 by the opposite, depending on which side of the 3500 centre line
                    ' slot 11 starts.
                    If ExFrames(1, 11, 0) < 3500 Then
                        changeY = 1
                    Else
                        changeY = -1
                    End If
                Else
                    If ExFrames(1, 11, 1) > 3500 Then
                        changeY = 1
                    Else
                        changeY = -1
                    End If
                End If
                'changeX = 1 = MINX dancers less than center line

                minX = 7000
                ' Below, ThisMin is the opponents' furthest reach in frame 1, maxY their furthest
                ' over all frames, minX the nearest coordinate of the leading couple, and ThisMax
                ' the opponents' reach in the last frame.
                ThisMin = 0
                maxY = 0

                ' Both branches compute the same measures; this one reads X (index 0), the other
                ' reads Y, and the leading couple is swapped.
                If XYflip = True Then   'flipped orientation (couples face opponents)

                    For x = 1 To 10
                        If x < 5 Or x > 6 Then 'Opponent names
                            If ExFrames(1, x, 0) > ThisMin Then
                                ThisMin = ExFrames(1, x, 0)     'maximum X
                            End If
                        End If
                    Next

                    For x3 = 1 To CallLen
                        For x = 1 To 12
                            Select Case x
                                Case 5, 6, 11, 12   'couples
                                    Select Case changeY
                                        Case 1
                                            If (x = 5 Or x = 6) Then
                                                If ExFrames(x3, x, 0) < minX Then
                                                    minX = ExFrames(x3, x, 0)
                                                End If
                                            End If
                                        Case -1
                                            If x = 11 Or x = 12 Then
                                                If ExFrames(x3, x, 0) < minX Then
                                                    minX = ExFrames(x3, x, 0)
                                                End If
                                            End If
                                    End Select
                                Case Else
                                    If ExFrames(x3, x, 0) > maxY Then
                                        maxY = ExFrames(x3, x, 0)
                                    End If
                            End Select
                        Next x
                    Next

                    ' ThisMax starts at 0, so this holds the largest last-frame coordinate of the
                    ' opponents.
                    For x = 1 To 10
                        If x < 5 Or x > 6 Then 'save position at MAXY
                            If ExFrames(CallLen, x, 0) > ThisMax Then
                                ThisMax = ExFrames(CallLen, x, 0)
                            End If
                        End If
                    Next

                Else    'standard

                    For x = 1 To 10
                        If x < 5 Or x > 6 Then 'Opponent names
                            If ExFrames(1, x, 1) > ThisMin Then
                                ThisMin = ExFrames(1, x, 1)     'maximum X
                            End If
                        End If
                    Next

                    For x3 = 1 To CallLen
                        For x = 1 To 12
                            Select Case x
                                Case 5, 6, 11, 12   'couples
                                    Select Case changeY
                                        Case 1
                                            If x = 11 Or x = 12 Then
                                                If ExFrames(x3, x, 1) < minX Then
                                                    minX = ExFrames(x3, x, 1)
                                                End If
                                            End If
                                        Case -1
                                            If (x = 5 Or x = 6) Then
                                                If ExFrames(x3, x, 1) < minX Then
                                                    minX = ExFrames(x3, x, 1)
                                                End If
                                            End If
                                    End Select
                                Case Else
                                    If ExFrames(x3, x, 1) > maxY Then
                                        maxY = ExFrames(x3, x, 1)
                                    End If
                            End Select
                        Next x
                    Next

                    For x = 1 To 10
                        If x < 5 Or x > 6 Then 'save position at MAXY
                            If ExFrames(CallLen, x, 1) > ThisMax Then
                                ThisMax = ExFrames(CallLen, x, 1)
                            End If
                        End If
                    Next

                End If

                ' When the opponents come within 600 of the couple, ThisMin is reused as the
                ' lead-in frame count. For example, maxY 4200 and minX 4500 give (4800 - 4500) \
                ' 100 = 3 frames, and ThisMax = 4800.
                If maxY > ThisMin Then

                    If minX < maxY + 600 Then
                        ThisMin = (maxY + 600 - minX) \ 100
                        ThisMax = minX + ThisMin * 100
                    End If
                End If

                ' For x1 = 0, continuing that example, 4800 + 600 > 4500 gives moveY = (4800 -
                ' 4200 + 400) \ 100 = 10 frames of moving back.
                Select Case x1
                    Case 0
                        If ThisMax + 600 > minX Then
                            moveY = (ThisMax - maxY + 400) \ 100
                            If moveY < 0 Then
                                moveY = 0
                            End If
                        Else
                            If ThisMax > minX Then
                                moveY = (ThisMax - minX) \ 100
                            End If
                        End If
                    Case Else
                        ' Otherwise the move back covers the distance from the final reach to
                        ' HexPos1, or to HexPos2 on the X axis when that value is nonzero.
                        If XYflip = False Or x2 = 0 Then
                            moveY = (ThisMax - x1) \ 100
                        Else
                            moveY = (ThisMax - x2) \ 100
                        End If

                End Select

                ' The lead-in and move-back must both fit within the call, or the frames are left
                ' unchanged.
                If ThisMin + moveY > CallLen Then
                    Exit Sub

                End If


                ' Each frame is built from the one before, so offsets add up and replace the
                ' couples' own motion on that axis. With ThisMin 3, moveY 10 and CallLen 20,
                ' frames 1-3 add 100, frames 4-10 add 0, and frames 11-20 subtract 100.
                For x = 1 To CallLen

                    Select Case x
                        Case Is < ThisMin + 1
                            changeX = 100
                        Case Is < CallLen - moveY + 1
                            changeX = 0
                        Case Else
                            changeX = -100

                    End Select

                    ' On the X axis, slots 5 and 6 move by +changeY; on the Y axis they move by
                    ' -changeY, and slots 11 and 12 always move the opposite way.
                    Select Case XYflip
                        Case True
                            ExFrames(x, 5, 0) = ExFrames(x - 1, 5, 0) + changeX * changeY
                            ExFrames(x, 6, 0) = ExFrames(x - 1, 6, 0) + changeX * changeY

                            ExFrames(x, 11, 0) = ExFrames(x - 1, 11, 0) + changeX * changeY * -1
                            ExFrames(x, 12, 0) = ExFrames(x - 1, 12, 0) + changeX * changeY * -1
                        Case False
                            ExFrames(x, 5, 1) = ExFrames(x - 1, 5, 1) + changeX * changeY * -1
                            ExFrames(x, 6, 1) = ExFrames(x - 1, 6, 1) + changeX * changeY * -1

                            ExFrames(x, 11, 1) = ExFrames(x - 1, 11, 1) + changeX * changeY
                            ExFrames(x, 12, 1) = ExFrames(x - 1, 12, 1) + changeX * changeY

                    End Select

                Next

        End Select

        Exit Sub
gotten:
    End Sub

    ''' <summary>
    ''' Moves frame 0 of the eight CT slots toward the CT formation's stored positions, saving the
    ''' start and three intermediate steps in frames 269 to 272.
    ''' </summary>
    Sub HexCTShadow()

        Dim x As Integer, x1 As Integer, dadAux As OleDb.OleDbDataAdapter, dsAux As New DataSet, SQL As String = ""
        Dim stX As String = ""
        Dim stage_x(8) As Integer, stage_y(8) As Integer
        Dim old_x(8) As Integer, old_y(8) As Integer
        Dim delta_x(12) As Integer, delta_y(12) As Integer

        On Error GoTo gotshad

        SQL = "SELECT * FROM Formations WHERE FormID = " & CTForm & ";"
        dadAux = New OleDb.OleDbDataAdapter(SQL, Connection)

        dadAux.Fill(dsAux, "Forms")

        ' The coordinates use the same CTFlip transform as HexCTShowState, so the target matches
        ' what that sub would place.
        For x = 1 To 8
            stX = dsAux.Tables("Forms").Rows(0).Item(x).ToString

            Select Case CTFlip
                Case 0
                    stage_x(x) = Mid(stX, 1, 4) + 1000
                    stage_y(x) = Mid(stX, 5, 4) + 1000

                Case 1
                    stage_x(x) = Mid(stX, 5, 4) + 1000
                    stage_y(x) = 5000 - Mid(stX, 1, 4) + 400

                Case 2
                    stage_x(x) = 5000 - Mid(stX, 1, 4) + 400
                    stage_y(x) = 5000 - Mid(stX, 5, 4) + 400

                Case 3
                    stage_x(x) = 5000 - Mid(stX, 5, 4) + 400
                    stage_y(x) = Mid(stX, 1, 4) + 1000

            End Select

            ' The delta is measured from whatever frame 0 holds now, so frame 0 must already
            ' contain the positions to move from.
            delta_x(CTIndices(x)) = stage_x(x) - ExFrames(0, CTIndices(x), 0)
            delta_y(CTIndices(x)) = stage_y(x) - ExFrames(0, CTIndices(x), 1)
        Next

        For x = 1 To 8
            ExFrames(269, CTIndices(x), 2) = ExFrames(0, CTIndices(x), 2)
            ExFrames(269, CTIndices(x), 0) = ExFrames(0, CTIndices(x), 0)
            ExFrames(269, CTIndices(x), 1) = ExFrames(0, CTIndices(x), 1)

            ' Each step adds a quarter of the delta, using integer division that truncates toward
            ' zero, and the facing is copied unchanged.
            For x1 = 270 To 272
                ExFrames(x1, CTIndices(x), 2) = ExFrames(269, CTIndices(x), 2)

                ExFrames(x1, CTIndices(x), 0) = ExFrames(x1 - 1, CTIndices(x), 0) + delta_x(CTIndices(x)) \ 4
                ExFrames(x1, CTIndices(x), 1) = ExFrames(x1 - 1, CTIndices(x), 1) + delta_y(CTIndices(x)) \ 4
            Next
            'final step is applied to the zero index
            ExFrames(0, CTIndices(x), 2) = ExFrames(269, CTIndices(x), 2)
            ' The fourth quarter lands in frame 0. A delta of 1003 moves 250 per step, so frame 0
            ' ends 3 short of the target.
            ExFrames(0, CTIndices(x), 0) = ExFrames(272, CTIndices(x), 0) + delta_x(CTIndices(x)) \ 4
            ExFrames(0, CTIndices(x), 1) = ExFrames(272, CTIndices(x), 1) + delta_y(CTIndices(x)) \ 4

        Next
        Exit Sub

gotshad:

    End Sub


End Class
