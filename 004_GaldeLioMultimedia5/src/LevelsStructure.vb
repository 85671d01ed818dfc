''' <summary>
''' Left and right audio levels as a percentage of full scale (0 to 100). Two structures are Equal
''' when both levels match.
''' </summary>
Public Structure LevelsStructure
    Public LeftLevel As Single
    Public RightLevel As Single
End Structure
