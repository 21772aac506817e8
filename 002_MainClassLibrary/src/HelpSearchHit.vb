''' <summary>
''' Stores one highlighted text span as a start index and a length. The constructor and the Length
''' setter both keep the exclusive end index equal to start plus length. Comparison uses the start
''' index alone, so length never affects the order.
''' </summary>
Public Structure HelpSearchHit
	Implements IComparable(Of HelpSearchHit)

	Private lEndIndex As Integer
	Private lLength As Integer
	Private lStartIndex As Integer

	Public ReadOnly Property EndIndex() As Integer
		Get
			Return lEndIndex
		End Get
	End Property

	Public Property Length() As Integer
		Get
			Return lLength
		End Get
		Set(ByVal value As Integer)
			lLength = value
			lEndIndex = lStartIndex + lLength
		End Set
	End Property

	Public ReadOnly Property StartIndex() As Integer
		Get
			Return lStartIndex
		End Get
	End Property

	Public Function CompareTo(ByVal other As HelpSearchHit) As Integer Implements IComparable(Of HelpSearchHit).CompareTo
		Return StartIndex.CompareTo(other.StartIndex)
	End Function

	Public Sub New(ByVal start As Integer, ByVal length As Integer)
		lStartIndex = start
		lLength = length
		lEndIndex = lStartIndex + lLength
	End Sub

End Structure
