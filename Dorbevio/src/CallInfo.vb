''' <summary>
''' One call of the Calls table, as LoadCallArray fills it. CallArray holds one per CallID, so
''' CallArray(CallID) finds a call directly; a CallID with no row stays a blank CallInfo.
''' </summary>
Public Class CallInfo
    Public Fld0 As Integer      ' CallID
    Public Fld1 As Integer      ' CGroup
    Public Fld2 As Integer      ' Var (program)
    Public Fld3 As String       ' Short
    Public Fld4 As String       ' Name, the full form
    Public Fld5 As String       ' Beats
    Public Fld6 As String       ' spoken form: Spk, or Voice1 when SpkCheck is off
    Public Fld7 As Integer      ' Hex
    Public Fld8 As Boolean      ' HexZ
    Public Fld9 As String       ' Key
    Public Fld10 As Integer     ' Gen
    Public Fld11 As Boolean     ' in My Calls
    Public Fld12 As String      ' Flow
    Public Fld13 As String      ' Standard

    Public ReadOnly Property CallName As String
        Get
            Return Fld4
        End Get
    End Property
End Class
