''' <summary>
''' Ordered license tiers; code compares them numerically, so order matters.
''' </summary>
Public Enum FENDEVEXLicense As Integer
    FENDEVEXViewer = 0
    FENDEVEXBasic = 1
    FENDEVEXAdvanced = 2
    FENDEVEXPro = 3
End Enum
