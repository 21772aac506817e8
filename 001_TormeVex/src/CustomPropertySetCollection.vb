''' <summary>
''' Stores collection of CustomPropertySet
''' </summary>
''' <remarks></remarks>
Public Class CustomPropertySetCollection

    Implements IEnumerable(Of CustomPropertySet)

    ''' <summary>
    ''' Maps each property name to the one set that defines it. A name should belong to only one set
    ''' added to this collection.
    ''' </summary>
    Private dictPN_CPS As New MainClassLibrary.Dictionary(Of String, CustomPropertySet)
    Private customPropertySets As New List(Of CustomPropertySet)

    ''' <summary>
    ''' Count
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count As Integer
        Get
            Return customPropertySets.Count
        End Get
    End Property


    ''' <summary>
    ''' Index
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(index As Integer) As CustomPropertySet
        Get
            Return customPropertySets(index)
        End Get
    End Property

    ''' <summary>
    ''' Item by propName
    ''' </summary>
    ''' <param name="propName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(propName As String) As CustomPropertySet
        Get
            ' Check HasProperty first. The other lookups here call ContainsKey before indexing.
            Return dictPN_CPS(propName)
        End Get
    End Property

    ''' <summary>
    ''' Returns if PropertyName exists in collection
    ''' </summary>
    ''' <param name="propName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasProperty(propName As String) As Boolean
        Get
            Return dictPN_CPS.ContainsKey(propName)
        End Get
    End Property
    ''' <summary>
    ''' Add new value set
    ''' </summary>
    ''' <param name="cu">CustomPropertySet to be added to collection</param>
    ''' <remarks></remarks>
    Public Sub Add(cu As CustomPropertySet)
        ' The set goes into the list before its names are indexed. Names are taken from
        ' PropertyNames at this moment only.
        customPropertySets.Add(cu)
        Dim pn As String
        For Each pn In cu.PropertyNames
            dictPN_CPS.Add(pn, cu)
        Next
    End Sub

    ''' <summary>
    ''' Gets default value
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDefaultValue(propertyName As String) As Object
        If dictPN_CPS.ContainsKey(propertyName) Then
            ' The first indexer finds the set that owns the name. The second calls that set's
            ' default DefaultValue property, which returns Nothing if no default is stored.
            Return dictPN_CPS(propertyName)(propertyName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Getenumerator
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of CustomPropertySet) Implements System.Collections.Generic.IEnumerable(Of CustomPropertySet).GetEnumerator
        Return customPropertySets.GetEnumerator
    End Function

    ''' <summary>
    ''' GetEnumerator
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return customPropertySets.GetEnumerator
    End Function

    ''' <summary>
    ''' Gets the property type if defined in collection
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPropertyType(propertyName As String) As Type
        If dictPN_CPS.ContainsKey(propertyName) Then
            Return dictPN_CPS(propertyName).GetPropertyType(propertyName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets specific object reference
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="itemName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectReference(propertyName As String, itemName As String) As Object
        Dim cu As CustomPropertySet
        If dictPN_CPS.ContainsKey(propertyName) Then
            cu = dictPN_CPS(propertyName)
        Else
            Return Nothing
        End If

        ' Nothing is returned both for unknown names and for names that are not object references.
        If cu.IsObjectReferenceProperty(propertyName) Then
            Return cu.GetObjectReference(propertyName, itemName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Query if propertyName is a object reference property
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="montiorObjectChange">Determines if the object reference can directly report property changed</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsObjectReference(propertyName As String, ByRef montiorObjectChange As Boolean) As Boolean
        If dictPN_CPS.ContainsKey(propertyName) Then
            ' montiorObjectChange is assigned only when the name is known. Otherwise it keeps the
            ' value the caller passed in.
            montiorObjectChange = dictPN_CPS(propertyName).MonitorObjectChange(propertyName)
            Return dictPN_CPS(propertyName).IsObjectReferenceProperty(propertyName)
        End If

        Return False
    End Function

End Class
