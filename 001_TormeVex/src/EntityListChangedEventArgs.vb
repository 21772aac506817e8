''' <summary>
''' Carries an old and a new Layout as event data; both are set once by the constructor and exposed
''' only through read-only properties.
''' </summary>
Public Class EntityListChangedEventArgs
    Inherits EventArgs


    Private lNewLayout As Layout

    Private lOldLayout As Layout

    Public ReadOnly Property NewLayout As Layout
        Get
            Return lNewLayout
        End Get
    End Property
    Public ReadOnly Property OldLayout As Layout
        Get
            Return lOldLayout
        End Get
    End Property
    Public Sub New(oldLayout As Layout, newLayout As Layout)


        lOldLayout = oldLayout
        lNewLayout = newLayout
    End Sub

End Class
