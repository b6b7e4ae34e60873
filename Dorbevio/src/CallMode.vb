''' <summary>
''' The values of ZMode while an asymmetric call is set up: the main formation, the Z and M
''' rotations, and the call split into its A and B parts.
''' </summary>
Public Enum CallMode
    Main = 0
    ZRot = 1
    MRot = 2
    CSpl = 3
End Enum
