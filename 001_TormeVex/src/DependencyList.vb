''' <summary>
''' Stores collection of dependencies
''' </summary>
''' <remarks></remarks>
Public Class DependencyList
    ''' <summary>
    ''' Keyed by DependencyType value. The constructor creates the only three keys, and the Filter
    ''' functions index them without checking.
    ''' </summary>
    Protected dictionaries As New Dictionary(Of Integer, MainClassLibrary.UniqueList(Of String))

    ''' <summary>
    ''' Adds a new dependency
    ''' </summary>
    ''' <param name="dependencyType">Dependency type <see cref="TormeVex.DependencyType.LayerRef">DependencyType.LayerRef</see> or <see cref="TormeVex.DependencyType.TextStyleRef">DependencyType.TextStyleRef</see></param>
    ''' <param name="name">Name of object (Layer or TextStyle Name)</param>
    ''' <returns>TRUE if dependency was added</returns>
    ''' <remarks></remarks>
    Public Function AddDependency(dependencyType As Integer, name As String) As Boolean
        ' Any other type skips this branch and returns FALSE, the default value of a Boolean
        ' function.
        If dictionaries.ContainsKey(dependencyType) Then
            Return dictionaries(dependencyType).Add(name)
        End If

    End Function

    ''' <summary>
    ''' Initializes a new instance
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub New()
        Dim v As Integer

        ' Adding a kind here also needs a matching filter and Write call in WriteDependencyData.
        For Each v In {DependencyType.BlockDefinitionRef, DependencyType.LayerRef, DependencyType.TextStyleRef}
            dictionaries.Add(v, New MainClassLibrary.UniqueList(Of String))
        Next
    End Sub
    ''' <summary>
    ''' Writes out the dependency data in file
    ''' </summary>
    ''' <param name="tw">TextWriteObject to which object writes data</param>
    ''' <param name="ioContext">IO Context</param>
    ''' <remarks></remarks>
    Protected Friend Overridable Sub WriteDependencyData(cp As CadPanel, tw As System.IO.TextWriter, ioContext As IOContextEnum)
        'writes dependency data
        cp.LayerDictionary.Write(tw, ioContext, New FilterReference(AddressOf FilterLayer))
        ' The filters return TRUE only for names already collected, so all dependencies must be
        ' added before this is called.
        cp.TextStyleDictionary.Write(tw, ioContext, New FilterReference(AddressOf FilterTextStyle))
        cp.BlockDictionary.Write(tw, ioContext, New FilterReference(AddressOf FilterBlock))
    End Sub

    Public Function FilterBlock(block As IReference) As Boolean
        ' Blocks are matched by Name only. A block whose name was never added is left out.
        Return dictionaries(DependencyType.BlockDefinitionRef).Contains(block.Name)
    End Function

    ''' <summary>
    ''' Function which returns FALSE if layer shouldn't be exported
    ''' </summary>
    ''' <param name="layer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FilterLayer(layer As IReference) As Boolean
        'checks if layer is is in the dependency list. if not returns failure
        Return dictionaries(DependencyType.LayerRef).Contains(layer.Name)
    End Function

    ''' <summary>
    ''' Function which returns FALSE if textStyle shouldn't be exported
    ''' </summary>
    ''' <param name="textStyle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FilterTextStyle(textStyle As IReference) As Boolean
        'Checks if textStyle is in the dependency list. if not returns failure
        Return dictionaries(DependencyType.TextStyleRef).Contains(textStyle.Name)
    End Function

End Class
