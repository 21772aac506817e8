Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' Abstract class containing basic properties needed to create custom property in object proeprty grid
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CustomPropertySet

    ''' <summary>
    ''' Derived sets fill this list. CustomPropertySetCollection.Add reads it only once, so names
    ''' added after the set is added to a collection cannot be looked up by name there.
    ''' </summary>
    Protected lPropertyNames As New List(Of String)

    ''' <summary>
    ''' Specifies the object classes for which this custom property set applies
    ''' </summary>
    ''' <remarks></remarks>
    Private lAffectedClasses As List(Of eEntity.cEntity)
    ''' <summary>
    ''' Reference to cadpanel to which this customset belongs
    ''' </summary>
    ''' <remarks></remarks>
    Private lCadPanel As CadPanel

    ''' <summary>
    ''' Dictionary with default values
    ''' </summary>
    ''' <remarks></remarks>
    Protected defaultValues As New Dictionary(Of String, Object)

    Private lName As String

    ''' <summary>
    ''' Dictionary with <IReferenceDictionary> object providers
    ''' keys are propertyNames
    ''' </summary>
    ''' <remarks></remarks>
    Protected objectReferenceProviders As New Dictionary(Of String, IReferenceDictionary)


    ''' <summary>
    ''' Add propertyeditor
    ''' </summary>
    ''' <param name="pe"></param>
    ''' <remarks></remarks>
    Public MustOverride Sub AddPropertyEditors(ByRef pe As Container)

    ''' <summary>
    ''' Gets the type of supplied propertyName
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetPropertyType(propertyName As String) As Type

    ''' <summary>
    ''' Specifies the object classes for which this custom property set applies
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AffectedClasses As ReadOnlyList(Of eEntity.cEntity)
        Get
            ' Callers get a ReadOnlyList and cannot change which entity classes the set applies
            ' to.
            Return lAffectedClasses.ReadOnlyList
        End Get
    End Property

    ''' <summary>
    ''' Reference to cadpanel to which this customset belongs
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CadPanel As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    ''' <summary>
    ''' Gets default value for <paramref name="propertyName">
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <value></value>
    ''' <returns>Return null/nothing if not found</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property DefaultValue(propertyName As String) As Object
        Get
            ' Nothing comes back both for a missing name and for a stored Nothing default. Use
            ' HasDefaultValue to tell them apart.
            If defaultValues.ContainsKey(propertyName) Then
                Return defaultValues(propertyName)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns TRUE if this set has a default value provider for <paramref name="propertyName">
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasDefaultValue(propertyName As String) As Boolean
        Get
            Return defaultValues.ContainsKey(propertyName)
        End Get
    End Property


    ''' <summary>
    ''' Returns TRUE when <paramref name="propertyName"> is defined in this set
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasPropertyName(propertyName As String) As Boolean
        Get
            Return lPropertyNames.Contains(propertyName)
        End Get
    End Property

    ''' <summary>
    ''' Defines if property can be assigned
    ''' If set returns FALSE property is read-only
    ''' raised to check if property can be modified
    ''' declared as query 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsAssignable(propertyName As String) As Boolean
        Get
            ' The base class lets every name be assigned, even names not in this set. Override
            ' this to make a property read-only.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Name of the object to the program
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name As String
        Get
            Return lName
        End Get
    End Property

    ''' <summary>
    ''' Enumerable collection of all PropertyNames
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PropertyNames As ReadOnlyList(Of String)
        Get
            Return lPropertyNames.ReadOnlyList
        End Get
    End Property

    ''' <summary>
    ''' Ammount of properties stored in set
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PropertyNameCount As Integer
        Get
            Return lPropertyNames.Count
        End Get
    End Property

    ''' <summary>
    '''Determines if this value set should be displayed for the given range ob objects
    ''' </summary>
    ''' <param name="e">Object which needs to be tested if can be accepted as valueset</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FilterEntity(e As eEntity) As Boolean
        ' Matches on the exact EntityClass by list membership. A set built from an empty class
        ' list never matches. Passing Nothing for e throws NullReferenceException.
        Return lAffectedClasses.Contains(e.EntityClass)
    End Function

    ''' <summary>
    ''' Provides eEntity specific dependencies
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="dependencyList"></param>
    ''' <remarks></remarks>
    Protected Friend Overridable Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)

    End Sub

    ''' <summary>
    ''' Gets the specific object reference
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="itemName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetObjectReference(propertyName As String, itemName As String) As Object
        ' The dictionary indexer throws KeyNotFoundException when propertyName has no provider.
        ' Check IsObjectReferenceProperty first, as CustomPropertySetCollection.GetObjectReference
        ' does.
        Return objectReferenceProviders(propertyName).ItemByKey(itemName)
    End Function

    ''' <summary>
    ''' Returns if indicated propertyname stores object references
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsObjectReferenceProperty(propertyName As String) As Boolean
        Return objectReferenceProviders.ContainsKey(propertyName)
    End Function

    ''' <summary>
    ''' Specifies if object (data context) is diretly monitoring change of the object.
    ''' PropertyChanged occurs and cadpanel assures proper update of entity
    ''' false indicates that
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks>Should be declared as a query</remarks>
    Public Overridable Function MonitorObjectChange(propertyName As String) As Boolean
        ' By default no property reports its own changes.
        Return False
    End Function

    ''' <summary>
    ''' Creates new custom valueset
    ''' </summary>
    ''' <param name="cp"></param>
    ''' <param name="name"></param>
    ''' <param name="affectedClasses"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal cp As CadPanel, name As String, affectedClasses As eEntity.cEntity())
        Me.lCadPanel = cp
        Me.lName = name
        ' The array is copied into a new list, so later changes to the caller's array have no
        ' effect. A Nothing array throws ArgumentNullException.
        lAffectedClasses = New List(Of eEntity.cEntity)(affectedClasses)
    End Sub

    ''' <summary>
    ''' Overload for the EntityClass as Type
    ''' </summary>
    ''' <param name="cp"></param>
    ''' <param name="name"></param>
    ''' <param name="types"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal cp As CadPanel, name As String, types As Type())
        Me.lCadPanel = cp
        Me.lName = name

        ' One Type can map to several entity classes, and they are all added. Duplicates across
        ' types are kept. An empty types array leaves FilterEntity always returning FALSE.
        Dim ec As New List(Of eEntity.cEntity)
        Dim ty As Type
        For Each ty In types
            ec.AddRange(cp.GetEntityClasses(ty))
        Next
        lAffectedClasses = ec
    End Sub

    ''' <summary>
    ''' Raised when property change is confirmed for the supplied eEntity
    ''' </summary>
    ''' <param name="e">eEntity for which change is confirmed</param>
    ''' <param name="pn">propertyName for which change is confirmed</param>
    ''' <param name="oldValue">Old value</param>
    ''' <param name="newValue">New value</param>
    ''' <remarks></remarks>
    Public Overridable Sub NotifyPropertyChanged(e As eEntity, pn As String, oldValue As Object, newValue As Object)

    End Sub

    ''' <summary>
    ''' Nested interface, referenced from outside as CustomPropertySet.IFindReplace.
    ''' </summary>
    Public Interface IFindReplace

        ''' <summary>
        ''' Request if the specific IeEntity matches the search conditions / parameters provided by array of FindAndReplace Argugments
        ''' </summary>
        ''' <param name="e">IeEntity which needs to be searched for specified text</param>
        ''' <param name="c">Collection of findreplace arguments</param>
        ''' <returns>TRUE if IeEntity do comply with search conditions</returns>
        ''' <remarks></remarks>
        Function RequestMatches(e As IeEntity, c As FindTextArgsCollection) As Boolean

        ''' <summary>
        ''' Request the replacement of the indicated text with new text
        ''' </summary>
        ''' <param name="args"></param>
        ''' <remarks></remarks>
        Sub ReplaceText(args As FindTextArgsCollection.FindTextArgs)

    End Interface

End Class
