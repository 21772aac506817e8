Imports TormeVex.EditorBase
Imports MainClassLibrary
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.CadObjects.Entities.ClassSpecific
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' Edits the geometrical properties of the selection through the Lines variant of the shared
''' linear-property controls, and swaps in a nested PropertyEditorClass that builds the table view.
''' GetPropertyEditor gives that container a back-reference to this editor. Through it, the table
''' methods read BoundItems(0) as a GeometricalPropertiesCombiner. The table lists each combined
''' entity as a row and, when there are two or more, appends the combiner itself as a highlighted
''' combined row.
''' </summary>
Public Class EntityEditorIeLinear
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Geometrical"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(IeLinear)
        End Get
    End Property

#End Region

#Region " Protected "

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As Container)
        MyBase.GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
    End Sub

    Protected Overrides Function GetPropertyEditor() As Container
        Dim pe = New PropertyEditorClass()
        ' The table-view methods reach the bound combiner only through this back-reference, so it
        ' is set before the container is returned.
        pe.parentEndityEditor = Me
        Return pe
    End Function

#End Region

    Friend Class PropertyEditorClass
        Inherits EntityEditorClassSpecific.PropertyEditorClass

        Friend parentEndityEditor As EntityEditorIeLinear

        Protected Overrides Function GetTableViewCaption() As String
            ' Treats the first bound item as the combiner. With 3 entities, the caption reads "(3)
            ' selected entities" and mentions the combined last row.
            Dim gro As GeometricalPropertiesCombiner = CType(Me.parentEndityEditor.PropertyEditor.BoundItems(0), GeometricalPropertiesCombiner)
            If gro.EntityCount = 1 Then
                Return "Geometrical properties for selected entitiy."
            Else
                Return "Geometrical properties for (" & gro.EntityCount.ToString & ") selected entities. The last row represents combined properties."
            End If

        End Function

        Protected Overrides Function GetTableViewTitle() As String
            Dim gro As GeometricalPropertiesCombiner = CType(Me.parentEndityEditor.PropertyEditor.BoundItems(0), GeometricalPropertiesCombiner)

            If gro.EntityCount = 1 Then
                Return "Table View: Geometrical Entity"
            Else
                Return "Table View: Geometrical Entities"
            End If

        End Function

        ''' <summary>
        ''' Copies the combiner's entities into a new list while counting them. With 3 entities, itr
        ''' ends at 3, so the combiner is appended as a fourth row and highlightLastRow is set. With
        ''' one entity, the list holds just that entity and the flag is left as passed in.
        ''' </summary>
        Protected Overrides Sub GetTableViewItems(ByRef itms As System.Collections.IEnumerable, ByRef highlightLastRow As Boolean)
            Dim itr As Integer
            Dim gro As GeometricalPropertiesCombiner = CType(Me.parentEndityEditor.PropertyEditor.BoundItems(0), GeometricalPropertiesCombiner)
            Dim lst As List(Of Object) = New List(Of Object)

            Dim itm As Object
            For Each itm In gro.Entities
                lst.Add(itm)
                itr += 1
            Next
            If itr > 1 Then
                lst.Add(gro)
                highlightLastRow = True
            End If
            itms = lst
        End Sub

    End Class

End Class
