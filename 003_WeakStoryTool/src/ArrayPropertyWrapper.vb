''' <summary>
''' Shows parallel Double() properties of an object as grid rows: row i holds element i of each
''' array, read from and written to the live arrays. Columns bind to "PropertyValue(name)".
''' </summary>
Public Class ArrayPropertyWrapper

    Private lObject As Object
    Private lBindableList As New MainClassLibrary.BindingList(Of Row)

    Public Event PropertyValueChanged As EventHandler

    ''' <summary>
    ''' One row per element of the first named array.
    ''' </summary>
    Public Sub New(ByVal obj As Object, ByVal ParamArray propertyNames() As String)
        lObject = obj
        Dim a As Double() = CallByName(obj, propertyNames(0), CallType.Get)
        For i As Integer = 0 To a.Length - 1
            lBindableList.Add(New Row(Me, i))
        Next
    End Sub

    Public ReadOnly Property BindableList As MainClassLibrary.BindingList(Of Row)
        Get
            Return lBindableList
        End Get
    End Property

    Public Class Row
        Private lWrapper As ArrayPropertyWrapper
        Private lIndex As Integer

        Friend Sub New(ByVal wrapper As ArrayPropertyWrapper, ByVal index As Integer)
            lWrapper = wrapper
            lIndex = index
        End Sub

        Public Property PropertyValue(ByVal name As String) As Double
            Get
                Dim a As Double() = CallByName(lWrapper.lObject, name, CallType.Get)
                Return a(lIndex)
            End Get
            Set(ByVal value As Double)
                Dim a As Double() = CallByName(lWrapper.lObject, name, CallType.Get)
                a(lIndex) = value
                lWrapper.OnPropertyValueChanged(New EventArgs)
            End Set
        End Property
    End Class

    Friend Sub OnPropertyValueChanged(ByVal e As EventArgs)
        RaiseEvent PropertyValueChanged(Me, e)
    End Sub

End Class
