' Face kinds: All is -1, Top through Back are 0 to 5, and Other is 6.
Namespace ViewModels.Visuals
Public Enum ModelFaceType
	All = -1
        Top
        Bottom
        Left
        Right
        Front
	Back
        Other
    End Enum

End Namespace
