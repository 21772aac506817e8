' Holds one entity's values for its class's custom properties, keyed by property name and seeded
' in the constructor from every property set of the class. Writing a value through the indexer
' stores it and then calls the owning set's NotifyPropertyChanged with the old and new values.
Imports MainClassLibrary

Public Class CustomPropertyCollection
    Private dictPN_Vals As New Dictionary(Of String, Object)

    Default Public Property Item(propName As String) As Object
        Get
            Return dictPN_Vals(propName)
        End Get
        Set(value As Object)
            Dim oldValue As Object = dictPN_Vals(propName)
            ' The check compares references, so a distinct but equal boxed value still counts as a
            ' change and raises a notification.
            If oldValue Is value Then
                Exit Property
            Else
                Dim cps As CustomPropertySet = ent.EntityClass.CustomPropertySets(propName)
                ' The value is stored before notifying, so handlers already read the new value.
                dictPN_Vals(propName) = value
                cps.NotifyPropertyChanged(ent, propName, oldValue, value)
            End If
        End Set
    End Property

    Dim ent As eEntity

    Public Function ContainsPropName(ByVal pNm As String) As Boolean
        Return dictPN_Vals.ContainsKey(pNm)
    End Function

    Public Function GetPropName(ByVal obj As Object) As String
        Return dictPN_Vals.GetKey(obj)
    End Function

    Public Sub New(e As eEntity)
        ent = e
        For Each cps As CustomPropertySet In e.EntityClass.CustomPropertySets
            For Each pn As String In cps.PropertyNames
                ' A property name found in two sets makes Add throw.
                dictPN_Vals.Add(pn, cps(pn))
            Next
        Next
    End Sub
End Class
