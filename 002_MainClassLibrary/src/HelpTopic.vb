' Represents one help topic: a name, its content text and an optional image. Lowercase copies of
' the name and content are computed once at construction, so searches can compare them without
' lowercasing again.
Imports System.Drawing

Public Class HelpTopic
	Private lContent As String
	Private lContentLower As String
	Private lImage As Image
	Private lName As String
	Private lNameLower As String

	Public ReadOnly Property Content() As String
		Get
			Return lContent
		End Get
	End Property

	Public ReadOnly Property ContentLower() As String
		Get
			Return lContentLower
		End Get
	End Property

	Public ReadOnly Property Image() As Image
		Get
			Return lImage
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Return lName
		End Get
	End Property

	Public ReadOnly Property NameLower() As String
		Get
			Return lNameLower
		End Get
	End Property

	''' <summary>
	''' Both constructors call ToLower on name and content, so neither may be Nothing; this one
	''' leaves the image Nothing.
	''' </summary>
	Public Sub New(ByVal name As String, ByVal content As String)
		lName = name
		lNameLower = name.ToLower
		lContent = content
		lContentLower = content.ToLower
		lImage = Nothing
	End Sub

	Public Sub New(ByVal name As String, ByVal content As String, ByVal img As Image)
		lName = name
		lNameLower = name.ToLower
		lContent = content
		lContentLower = content.ToLower
		lImage = img
	End Sub

	''' <summary>
	''' Returns the name, so a list of topics displays their names.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Name
	End Function

End Class
