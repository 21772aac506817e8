''' <summary>
''' Lets the user pick block definitions and layouts from a CadPanel, opens the entity list of each
''' picked source, and lists the entities that pass the chosen filter. Entities selected in that
''' list go to the panel's shared entity editor, which this form docks into its right-hand panel.
''' UpdateEnts rebuilds the view each time: it closes every list recorded in sourcesOpen, then opens
''' and records the lists of the sources now selected, and OnClosed closes whatever is still open.
''' ShowDialog(cp) must run first, since UpdateEnts does nothing while cadPanel is Nothing. When the
''' editor's table removes rows, those entities are removed from their own entity lists.
''' </summary>
Public Class EntityBrowserForm
    Private cadPanel As CadPanel
    Private entEditor As EntityEditor

    Private Enum SourceTypeEnum
        Layout
        Block
    End Enum
#Region "Filter"


    ''' <summary>
    ''' Holds the sources whose entity lists the last UpdateEnts opened; each one is closed before
    ''' the view is rebuilt and when the form closes.
    ''' </summary>
    Private sourcesOpen As New List(Of Object)
    Private Sub lbSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbSource.SelectedIndexChanged
        UpdateEnts()
    End Sub

    Public Enum FilterTypeEnum
        None
        EntityType
        Layer
        [Text]
    End Enum
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.cobFilterType.SetUINames(GetType(FilterTypeEnum))
        Me.cobFilterType.SelectedEnumValue = FilterTypeEnum.None
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    Private Sub lbEntities_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbEntities.SelectedIndexChanged
        ' The array is sized to the selection count, so with nothing selected its upper bound is
        ' -1 and an empty array is passed on.
        Dim ents(Me.lbEntities.SelectedIndices.Count - 1) As eEntity
        Dim i As Integer
        For Each ent As eEntity In lbEntities.SelectedItems
            ents(i) = ent
            i += 1
        Next
        ' Detach from the current property editor before the selection change can replace it, so
        ' an old editor stops calling this form and the same editor is never subscribed twice.
        If Me.entEditor.selectedEditor IsNot Nothing _
            AndAlso Me.entEditor.selectedEditor.propertyEditor IsNot Nothing Then
            RemoveHandler Me.entEditor.selectedEditor.propertyEditor.TableViewListChanged, AddressOf TableViewListChanged
        End If
        Me.entEditor.UpdateForEntitySelection(ents)
        ' Subscribe to whichever property editor the new selection produced, if any.
        If Me.entEditor.selectedEditor IsNot Nothing _
            AndAlso Me.entEditor.selectedEditor.propertyEditor IsNot Nothing Then
            AddHandler Me.entEditor.selectedEditor.propertyEditor.TableViewListChanged, AddressOf TableViewListChanged
        End If
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        For Each so As Object In Me.sourcesOpen
            ' The type is checked at runtime because the two source types expose their lists
            ' through separate members.
            If GetType(BlockDefinition).IsAssignableFrom(so.GetType) Then
                With CType(so, BlockDefinition)
                    .entityList.Close()
                End With
            ElseIf GetType(Layout).IsAssignableFrom(so.GetType) Then
                With CType(so, Layout)
                    .EntityList.Close()
                End With
            End If
        Next
        Me.sourcesOpen.Clear()
        MyBase.OnClosed(e)
    End Sub

    Private Function PassesFilter(ent As eEntity) As Boolean
        ' With no filter type chosen, or an empty value, every entity passes.
        If Me.cobFilterType.SelectedEnumValue = FilterTypeEnum.None OrElse _
                Me.tbPropVal.Text = "" Then Return True
        Dim val As Object = Me.cobFilterType.SelectedEnumValue
        If val = FilterTypeEnum.Layer Then
            Return Me.tbPropVal.IsMatch(ent.Layer.Name)
        ElseIf val = FilterTypeEnum.EntityType Then
            Return Me.tbPropVal.IsMatch(ent.EntityClass.Name)
        ElseIf val = FilterTypeEnum.Text Then
            ' For the Text filter, an entity that does not implement IeText falls through to False
            ' and is hidden.
            If GetType(IeText).IsAssignableFrom(ent.GetType) Then
                Return Me.tbPropVal.IsMatch(CType(ent, IeText).Text)
            End If
        End If
        Return False
    End Function

    Public Overloads Function ShowDialog(cp As CadPanel) As DialogResult
        Me.cadPanel = cp
        ' The editor is hidden before it is moved into this form's Panel2.
        If cp.EntityEditor.IsShowing Then
            cp.EntityEditor.Hide()
        End If
        Me.entEditor = cp.EntityEditor
        Me.entEditor.Visible = True
        Me.SplitContainer1.Panel2.Controls.Add(Me.entEditor)

        For Each bd As BlockDefinition In Me.cadPanel.BlockDictionary
            Me.lbSource.Items.Add(bd)
        Next
        For Each ly As Layout In Me.cadPanel.LayoutDictionary
            Me.lbSource.Items.Add(ly)
        Next
        ' A lone source is preselected, which raises SelectedIndexChanged and fills the entity
        ' list right away.
        If Me.lbSource.Items.Count = 1 Then Me.lbSource.SelectedItem = Me.lbSource.Items(0)
        Return MyBase.ShowDialog(cp)
    End Function

    Private Sub TableViewListChanged(sender As Object, e As MainClassLibrary.ListChangedEventArgs)
        If e.ListChangedType = MainClassLibrary.ListChangedType.RemoveItems Then
            ' Deleting rows in the editor's table removes each of those entities from the list
            ' that holds it.
            For Each ent As eEntity In e.ItemsAddedOrRemoved
                ent.EntityList.Remove(ent)
            Next
        End If
    End Sub


    Private Sub tbPropName_CriteriaChanged(sender As Object, e As EventArgs)
        UpdateEnts()
    End Sub

    Private Sub tbPropVal_CriteriaChanged(sender As Object, e As EventArgs) Handles tbPropVal.CriteriaChanged
        UpdateEnts()
    End Sub

    Private Sub UpdateEnts()
        ' Nothing happens until ShowDialog has set the panel.
        If Me.cadPanel Is Nothing Then Return
        For Each so As Object In Me.sourcesOpen
            If GetType(BlockDefinition).IsAssignableFrom(so.GetType) Then
                With CType(so, BlockDefinition)
                    .entityList.Close()
                End With
            ElseIf GetType(Layout).IsAssignableFrom(so.GetType) Then
                With CType(so, Layout)
                    .EntityList.Close()
                End With
            End If
        Next
        Me.sourcesOpen.Clear()
        Me.lbEntities.Items.Clear()
        ' With no source selected, no list is opened and the entity list stays empty.
        If Me.lbSource.SelectedItem Is Nothing Then Return
        For Each ob As Object In Me.lbSource.SelectedItems
            ' The source is recorded before its list is opened, so the next rebuild or OnClosed
            ' will close it.
            Me.sourcesOpen.Add(ob)
            If GetType(BlockDefinition).IsAssignableFrom(ob.GetType) Then
                With CType(ob, BlockDefinition)
                    .entityList.Open()
                    For Each ent As eEntity In .entityList
                        If PassesFilter(ent) Then Me.lbEntities.Items.Add(ent)
                    Next
                End With
            ElseIf GetType(Layout).IsAssignableFrom(ob.GetType) Then
                With CType(ob, Layout)
                    .EntityList.Open()
                    For Each ent As eEntity In .EntityList
                        If PassesFilter(ent) Then Me.lbEntities.Items.Add(ent)
                    Next
                End With
            End If
        Next
    End Sub


End Class
