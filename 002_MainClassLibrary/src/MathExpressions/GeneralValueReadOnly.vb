' Gives a read-only view of a GeneralValue: its getters pass straight through to the wrapped
' value, and array items come back wrapped in new read-only views. Assign and Clone hand callers a
' separate GeneralValue copy to change. The wrapper keeps a reference rather than a copy, so later
' changes to the underlying value show through it, and comparison and text both come from the
' wrapped value.
Namespace MathExpressions
    Public Class GeneralValueReadOnly
        Implements IComparable(Of GeneralValueReadOnly)

#Region "Internal class members"

        ''' <summary>
        ''' Friend, so library code can reach the wrapped value directly; it is shared with whoever
        ''' created the wrapper, not copied.
        ''' </summary>
        Friend gv As GeneralValue

#End Region

#Region "Public class methods (available to all callers)"

        ' Properties from the underlying GeneralValue that GeneralValueReadOnly exposes:

        Default Public ReadOnly Property ArrayItem(i As Integer, j As Integer) As GeneralValueReadOnly
            Get
                ' Every access builds a fresh wrapper around the item, so two reads of the same
                ' cell return different wrapper objects over the same underlying item.
                Return New GeneralValueReadOnly(gv(i, j))
            End Get
        End Property

        Public ReadOnly Property ArrayRowBound As Integer
            Get
                Return gv.ArrayRowBound
            End Get
        End Property

        Public ReadOnly Property ArrayColumnBound As Integer
            Get
                Return gv.ArrayColumnBound
            End Get
        End Property

        Public ReadOnly Property [Boolean] As Boolean
            Get
                Return gv.Boolean
            End Get
        End Property

        Public ReadOnly Property Number As Double
            Get
                Return gv.Number
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return gv.Text
            End Get
        End Property

        Public ReadOnly Property Units As Units
            Get
                Return gv.Units
            End Get
        End Property

        Public ReadOnly Property ValueType As ValueTypeEnum
            Get
                Return gv.ValueType
            End Get
        End Property

        ' Methods copying into or returning a GeneralValue:
        Public Shared Sub Assign(source As GeneralValueReadOnly, destination As GeneralValue)
            ' Lets callers copy the value out into their own GeneralValue without getting write
            ' access to the wrapped one.
            GeneralValue.Assign(source.gv, destination)
        End Sub

        ''' <summary>
        ''' The result is always a plain GeneralValue filled by GeneralValue.Assign, even when the
        ''' wrapped value is a GeneralValueGraphical.
        ''' </summary>
        Public Function Clone() As GeneralValue
            Dim copy As New GeneralValue
            GeneralValue.Assign(gv, copy)
            Return copy
        End Function

#End Region

#Region "Public class methods"

        Public Function CompareTo(other As GeneralValueReadOnly) As Integer Implements IComparable(Of MainClassLibrary.MathExpressions.GeneralValueReadOnly).CompareTo
            ' Ordering is delegated to the wrapped values; other must not be Nothing, because its
            ' gv is read directly.
            Return gv.CompareTo(other.gv)
        End Function

        Public Sub New(gv As GeneralValue)
            Me.gv = gv
        End Sub

        ''' <summary>
        ''' This overrides Object.ToString, so a call through an Object reference also returns
        ''' the wrapped value's text.
        ''' </summary>
        Overrides Function ToString() As String
            Return gv.ToString()
        End Function

#End Region

    End Class

End Namespace
