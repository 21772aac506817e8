' Keeps the panel's Layout objects, supplying a default layout, naming new ones from a prefix and
' allowing undo. Before the current layout is removed or replaced, the panel's current layout
' moves to a neighbour; after removal, each removed layout's entity list is emptied. Writing with
' an entity filter exposes that filter through a Friend field during the base write.
Imports MainClassLibrary
Imports MainClassLibrary.XYZ
Imports System.IO

''' <summary>
''' Container for layout objects.
''' </summary>
Public Class LayoutDictionary
    Inherits ReferenceDictionary(Of Layout)

    Friend writeFilter As EntityFilter

    Public Overrides ReadOnly Property IOPropertyNames() As String()
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property SupportUndo As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Any layout may be removed, and msg is left as it was passed in.
    ''' </summary>
    Protected Overrides Function CanRemoveInternal(item As Layout, Optional ByRef msg As String = "") As Boolean
        Return True
    End Function
    Protected Overrides Function GetDefaultItems() As Layout()
        return {New Layout(Me, "Default Layout")}
    End Function
    ''' <summary>
    ''' Layouts are read and written as a single class whatever the file version.
    ''' </summary>
    Public Overrides Function GetIOMode(fileVersion As System.Version) As IOModeEnum
        Return IOModeEnum.SingleClass
    End Function
    Public Overrides Function GetNewItem() As IReference
        Dim item = New Layout(Me, GetValidName)
        ' Copies the annotation scale from the last layout, so the list must hold at least one
        ' item here.
        item.AnnotationScale = Last.AnnotationScale
        Return item
    End Function
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "LayoutDictionary")
        lNamePrefix = "Layout"
    End Sub
    Protected Overrides Sub OnListChanged(e As MainClassLibrary.ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ListChangedType.AddItems
            Case ListChangedType.RemoveItems
                'Make sure and clear back pointer to this list
                For Each it As Layout In e.ItemsAddedOrRemoved
                    it.EntityList.Open()
                    it.EntityList.Clear()
                    it.EntityList.Close()
                Next
        End Select
        MyBase.OnListChanged(e)
    End Sub
    Protected Overrides Sub OnListChanging(e As MainClassLibrary.ListChangedEventArgs)
        MyBase.OnListChanging(e)

        ' A change that a base handler has cancelled needs no move of the current layout.
        If e.Cancel Then Exit Sub

        Select Case e.ListChangedType
            Case ListChangedType.RemoveItems
                If Not e.ItemsAddedOrRemoved.Contains(CadPanel.CurrentLayout) Then Exit Sub

                Dim idx = IndexOf(CadPanel.CurrentLayout)

                ' Move to the layout just before the current one, or to the next one when the
                ' current is first. For example, current at index 3 gives index 2, and 0 gives 1.
                If idx > 0 Then idx -= 1 Else idx += 1

                CadPanel.CurrentLayout = list(idx)
            Case ListChangedType.ReplaceItem
                ' When the current layout is the one replaced, the current layout moves to a
                ' neighbour by the same index rule as removal.
                If e.OldReplacedItem IsNot CadPanel.CurrentLayout Then Exit Sub

                Dim idx = IndexOf(CadPanel.CurrentLayout)

                If idx > 0 Then idx -= 1 Else idx += 1

                CadPanel.CurrentLayout = list(idx)
        End Select
    End Sub
    Public Overloads Sub Write(sw As TextWriter, ioContext As IOContextEnum, entitySpaceFilter As FilterReference, entityFilter As EntityFilter)
        ' The filter is kept in the field only while the base Write runs, then reset to Nothing.
        writeFilter = entityFilter
        Write(sw, ioContext, entitySpaceFilter)
        writeFilter = Nothing
    End Sub

End Class
