' Cuts entities against boundary segments in two stages. Boundaries come either from boundary
' entities already selected when the command starts, or from a nested selector run in boundary
' mode. In both cases they collect in the boundaries list, which DrawTemp draws while the user
' picks targets. A second selector, filtered to unlocked IcCut entities, then picks the targets.
' Each target is cut against all collected boundaries, and originals are swapped for their pieces
' within one Open/Close of the entity list. EndTransaction empties boundaries, so nothing carries
' over to the next run.
Imports MainClassLibrary

Public Class tCut

    Inherits tTransactor
    Implements ItCommand

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    Private boundaries As New List(Of BoundarySegment)

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Cut")

        StatusMessage = "Cut entities: "

    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' Removes from the current selection any entity that does not pass FilterBoundaryEntities,
        ' so the entities that remain can be cast to IcBoundary below.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf CadPanel.FilterBoundaryEntities, False)

        'there may already be boundary entities select
        'at this point, get their boundaries and operate
        'the transactor directoy on the selected
        'entities

        If CadPanel.SelectedEntityCount > 0 Then

            Dim lBoundaryEnt As eEntity

            For Each lBoundaryEnt In CadPanel.SelectedEntities
                ' Each selected boundary entity adds all of its segments, resolved against that
                ' entity's own selection context.
                boundaries.AddRange(CType(lBoundaryEnt.EntityClass, IcBoundary).GetAllBoundaries(lBoundaryEnt, lBoundaryEnt.SelectionContext))
            Next

        End If

        ' This is also empty when entities were selected but none of them yielded any segments; in
        ' that case the user is asked for boundaries.
        If boundaries.Count > 0 Then

            SetSelector()

        Else 'no bounding entities selected

            ' The selection is cleared before the boundary selector starts, so entities left over
            ' from the narrowing above are not carried into it.
            CadPanel.DeselectEntities(False)

            ' The command suspends while the selector runs; SelectBoundaries_TransactionEnded
            ' resumes it.
            Suspend()

            'setup selection for cutting boundaries
            Dim s As tSelector = CadPanel.Selector

            SetConsolePrompt("Select cutting boundaries: ")
            ' The shared panel selector is switched to boundary mode; its SelectedBoundaries is
            ' read back in the callback.
            s.SelectionMode = tSelector.SelectionModeEnum.Boundaries
            s.BeginTransaction(New TransactionArgs(Me, _
                               New TransactorCallBack(AddressOf SelectBoundaries_TransactionEnded), Nothing))

        End If

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        ' Clearing here prevents segments from this run from being drawn or cut against in the
        ' next one.
        boundaries.Clear()

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Private Function FilterCuttableEntities(ByVal e As eEntity) As Boolean

        ' Accepts unlocked entities whose EntityClass implements IcCut, which lets the loop below
        ' cast to IcCut.
        Return Not e.IsLocked AndAlso GetType(IcCut).IsAssignableFrom(e.EntityClass.GetType)

    End Function

    Protected Overridable Sub SelectBoundaries_TransactionEnded(ByVal e As TransactionArgs)

        ' This resumes the command before either ending it or moving on to picking targets.
        [Resume](False, False)

        Dim tSel As tSelector = CadPanel.Selector

        ' An empty boundary selection fails the whole command rather than prompting again.
        If tSel.SelectedBoundaries.Count = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no boundaries selected.")
        Else
            boundaries.AddRange(tSel.SelectedBoundaries)
            ' Both ways of collecting boundaries end up here, leading into target selection.
            SetSelector()
        End If

    End Sub

    Private Sub SetSelector()

        'setup selection for cutting entities

        Suspend()

        ' The same panel selector is reused, now with an entity filter instead of boundary mode.
        Dim tSel As tSelector = CadPanel.Selector

        'unselect all entities
        CadPanel.DeselectEntities(False)

        SetConsolePrompt("Select entities to be cut: ")
        tSel.EntityFilter = AddressOf FilterCuttableEntities
        tSel.BeginTransaction(New TransactionArgs(Me, _
                              New TransactorCallBack(AddressOf SelectEntitiesToCut_TransactionEnded), Nothing, True))

    End Sub

    Protected Overridable Sub SelectEntitiesToCut_TransactionEnded(ByVal e As TransactionArgs)

        Dim tSel As tSelector = CType(e.Transactor, tSelector)

        [Resume](False, False)

        ' The targets are read from the panel's selection after the selector finishes.
        If CadPanel.SelectedEntityCount = 0 Then

            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected to be cut.")

        Else

            Dim voidEnts As New List(Of eEntity)
            Dim copiedEnts As New List(Of eEntity)
            Dim entCopy As List(Of eEntity)
            Dim entCutter As IcCut

            For Each ent As eEntity In CadPanel.SelectedEntities

                entCutter = CType(ent.EntityClass, IcCut)

                entCopy = New List(Of eEntity)

                ' Cut fills entCopy with the resulting pieces; only entities for which it returns
                ' True are replaced.
                If entCutter.Cut(ent, boundaries, entCopy) Then
                    voidEnts.Add(ent, False)
                    copiedEnts.AddRange(entCopy)
                End If

            Next

            'if the selected boundaries for tSel
            'contains boundary segments that 
            'intersect the cut entities, then 
            'update the entity is the layout list
            If copiedEnts.Count > 0 Then

                CadPanel.CurrentEntityList.Open()
                CadPanel.CurrentEntityList.RemoveRange(voidEnts)
                CadPanel.CurrentEntityList.AddRange(copiedEnts)
                CadPanel.CurrentEntityList.Close()

                EndTransaction(TransactorResultEnum.Successful, "successful.")

            Else 'no entities cut

                ' Entities were selected, but no cut succeeded against the collected boundaries.
                EndTransaction(TransactorResultEnum.Failed, "failed; no entities cut by selected boundaries.")

            End If

        End If

    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)

        If boundaries.Count > 0 Then

            ' Boundaries are drawn with the selected-temp pen, following the panel's
            ' alternate-color setting.
            BoundarySegment.Draw(boundaries, g, Layer.SelectedTempPen(CadPanel.DisplayAlternateColors), CadPanel)

        End If

        MyBase.DrawTemp(g)

    End Sub

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Interface ItCommand
    '*******************************

    Private lCommands() As String = {"Cut"}
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)

            lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)

        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Cut
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Cut entities using selected boundaries."
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

End Class
