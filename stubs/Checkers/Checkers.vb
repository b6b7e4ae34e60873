' Checkers.vb: a stand-in for Checkers.exe ("Checkers Mover"), the external checker board that
' Dorbevio starts from the Tools panel (LbChecker) out of its own folder. The original program can't
' be had; this one is written from Dorbevio's side of the exchange (WriteCheckers, WFromCheckers,
' ManOn and CloseAll in MainWindow) and keeps to the same two files beside the program:
' - ToCheckers.txt, written by Dorbevio: 2 characters that Dorbevio keeps from what the file held
'   (not read here), the dancer colours ICol 1-8 (2 characters each, for dancers 11, 21, 12, 22 ...
'   24), then 12 characters a dancer: x and y (4 digits each), the dancer (11-14 boys, 21-24 girls)
'   and the facing (0-31, 2 digits each); 114 characters in all. Dorbevio writes into it only when it
'   exists, so this program makes it ("11") when it is missing. Its start log goes into the same
'   file; a file that is not a position is passed over.
' - FromCheckers.txt, read by Dorbevio's manual mode (Import): the record that the moves started
'   from as a 114-character header, then 12 characters a dancer in the same form.
' The board shows the dancers of the last record; drag a dancer to move it, right-click it to turn
' it a quarter to the left (with Shift to the right). Every move writes FromCheckers.txt.

Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New CheckersForm)
    End Sub
End Module

Public Class CheckersForm
    Inherits Form

    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private WithEvents Poll As New Timer With {.Interval = 500}
    ' The last record read from ToCheckers.txt, cut to its 114 characters.
    Private Header As String = ""
    ' The time ToCheckers.txt was written when that record was read: a new write of the same record
    ' (Dorbevio putting the board back after Cancel in manual mode) is read again.
    Private Written As Date
    Private X(8), Y(8), Dancer(8), Facing(8), Col(8) As Integer
    Private Drag As Integer
    Private ReadOnly Nose As New Pen(Color.Black, 3)
    ' Dorbevio's dancer colours 21 to 36 (GetColor), as RGB.
    Private ReadOnly Colours() As Integer = {&HFF88A8, &H80AFFF, &H40E0C0, &HFFF0A8, &HFFB0E4, &HC0FFD7, &HA4D2FF, &HFFFFE0,
                                             &H70C0CF, &HB0B0DF, &HEF80E0, &HF0A896, &HC000C0, &HC08080, &HA0A0C0, &HFFC0C0}

    Public Sub New()
        Text = "Checkers Mover (stand-in)"
        ClientSize = New Size(440, 440)
        DoubleBuffered = True
        BackColor = Color.Beige
        If Not File.Exists(Folder & "ToCheckers.txt") Then File.WriteAllText(Folder & "ToCheckers.txt", "11")
        Poll.Start()
    End Sub

    Private Sub Poll_Tick(sender As Object, e As EventArgs) Handles Poll.Tick
        Dim Rec As String, Stamp As Date
        If Drag > 0 Then Exit Sub
        Try
            Stamp = File.GetLastWriteTimeUtc(Folder & "ToCheckers.txt")
            If Stamp = Written Then Exit Sub
            Rec = File.ReadAllText(Folder & "ToCheckers.txt")
            If Rec.Length < 114 OrElse Not Rec.Substring(2, 112).All(AddressOf Char.IsDigit) Then Exit Sub
            Rec = Rec.Substring(0, 114)
            For n = 1 To 8
                Col(n) = CInt(Rec.Substring(n * 2, 2))
                X(n) = CInt(Rec.Substring(6 + n * 12, 4))
                Y(n) = CInt(Rec.Substring(10 + n * 12, 4))
                Dancer(n) = CInt(Rec.Substring(14 + n * 12, 2))
                Facing(n) = CInt(Rec.Substring(16 + n * 12, 2))
            Next
            Header = Rec
            Written = Stamp
        Catch ex As IOException
            ' A record that Dorbevio is writing just now is read at the next tick.
            Exit Sub
        End Try
        Invalidate()
    End Sub

    ' The board spans x and y from -300 to 4600 as Dorbevio's floor does for eight dancers.
    Private Function Unit() As Double
        Return Math.Min(ClientSize.Width, ClientSize.Height) / 4900
    End Function

    Private Function At(px As Integer, py As Integer) As Integer
        For n = 1 To 8
            If Math.Abs((X(n) + 300) * Unit() - px) < 250 * Unit() And Math.Abs((Y(n) + 300) * Unit() - py) < 250 * Unit() Then Return n
        Next
        Return 0
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics, u As Double = Unit(), r As Single = CSng(200 * u)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For k = 0 To 9
            g.DrawLine(Pens.Tan, CSng((200 + k * 500) * u), 0, CSng((200 + k * 500) * u), CSng(4900 * u))
            g.DrawLine(Pens.Tan, 0, CSng((200 + k * 500) * u), CSng(4900 * u), CSng((200 + k * 500) * u))
        Next
        If Header = "" Then
            g.DrawString("Waiting for Dorbevio (ToCheckers.txt)", Font, Brushes.Black, 10, 10)
            Return
        End If
        For n = 1 To 8
            Dim cx As Single = CSng((X(n) + 300) * u), cy As Single = CSng((Y(n) + 300) * u)
            Dim c As Color = Color.LightGray, t As Double = -Facing(n) * Math.PI / 16
            ' Colours go by dancer as on Dorbevio's floor: 11 the first, 21 the second ... 24 the eighth.
            Dim k As Integer = 2 * (Dancer(n) Mod 10) - 2 + Dancer(n) \ 10
            If k >= 1 And k <= 8 AndAlso Col(k) >= 21 And Col(k) <= 36 Then c = Color.FromArgb(255, Color.FromArgb(Colours(Col(k) - 21)))
            Using b As New SolidBrush(c)
                ' Boys (11-14) are squares and girls (21-24) circles, as on Dorbevio's floor.
                If Dancer(n) \ 10 = 1 Then g.FillRectangle(b, cx - r, cy - r, 2 * r, 2 * r) Else g.FillEllipse(b, cx - r, cy - r, 2 * r, 2 * r)
            End Using
            If Dancer(n) \ 10 = 1 Then g.DrawRectangle(Pens.Black, cx - r, cy - r, 2 * r, 2 * r) Else g.DrawEllipse(Pens.Black, cx - r, cy - r, 2 * r, 2 * r)
            ' Facing 0 looks up the board, 8 to the left: 32 steps a turn, counter-clockwise.
            g.DrawLine(Nose, cx, cy, cx + CSng(Math.Sin(t) * r * 1.4), cy - CSng(Math.Cos(t) * r * 1.4))
            g.DrawString(CStr(Dancer(n) Mod 10), Font, Brushes.Black, cx - 4, cy - 6)
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Dim n As Integer = At(e.X, e.Y)
        If n = 0 Or Header = "" Then Exit Sub
        If e.Button = MouseButtons.Left Then Drag = n
        If e.Button = MouseButtons.Right Then
            Facing(n) = (Facing(n) + If(ModifierKeys = Keys.Shift, 24, 8)) Mod 32
            Send()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If Drag = 0 Then Exit Sub
        ' Positions keep Dorbevio's step of 100 and stay within the four digits of the record.
        X(Drag) = Math.Max(0, Math.Min(9900, CInt(Math.Round((e.X / Unit() - 300) / 100)) * 100))
        Y(Drag) = Math.Max(0, Math.Min(9900, CInt(Math.Round((e.Y / Unit() - 300) / 100)) * 100))
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If Drag = 0 Then Exit Sub
        Drag = 0
        Send()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Invalidate()
    End Sub

    ' Writes the moved position for Dorbevio's manual mode: the record it started from, then the dancers.
    Private Sub Send()
        Dim s As String = Header
        For n = 1 To 8
            s &= Format(X(n), "0000") & Format(Y(n), "0000") & Format(Dancer(n), "00") & Format(Facing(n), "00")
        Next
        Try
            File.WriteAllText(Folder & "FromCheckers.txt", s)
            Text = "Checkers Mover (stand-in)"
        Catch ex As IOException
            Text = "Checkers Mover (stand-in): FromCheckers.txt is busy, move again"
        End Try
        Invalidate()
    End Sub

End Class
