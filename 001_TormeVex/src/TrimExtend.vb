' Two commands differing only in the name string each passes to tTrimExtend's constructor.
Imports MainClassLibrary
Public Class tExtend
	Inherits tTrimExtend
	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp, "Extend")
	End Sub
End Class
Public Class tTrim
	Inherits tTrimExtend
	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp, "Trim")
	End Sub
End Class 'tTrim
