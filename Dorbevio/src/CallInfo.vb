''' <summary>
''' One call of the Calls table, as LoadCallArray fills it. CallArray holds one per CallID, so
''' CallArray(CallID) finds a call directly; a CallID with no row stays a blank CallInfo.
''' </summary>
Public Class CallInfo
    Public CallID As Integer
    Public CGroup As Integer
    Public Program As Integer       ' Var
    Public ShortName As String      ' Short
    Public FullName As String       ' Name
    Public Beats As String
    Public Spoken As String         ' Spk, or Voice1 when SpkCheck is off
    Public Hex As Integer
    Public HexZ As Boolean
    Public Key As String
    Public Gen As Integer
    Public InMyCalls As Boolean     ' in My Calls
    Public Flow As String
    Public Standard As String

    Public ReadOnly Property CallName As String
        Get
            Return FullName
        End Get
    End Property
End Class
