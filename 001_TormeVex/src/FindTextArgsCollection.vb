' Runs find and replace over the entities of a CadPanel, keeping one FindTextArgs per matched text
' and a current match that the user steps through. FindAll passes this collection to each
' candidate entity's class through RequestMatches, and TryMatch is the public entry that appends
' matches to the shared found list. FindNext, ReplaceCurrent and ReplaceAll first run FindAll when
' results are stale, then move the current match through SetCurrentEnt, which zooms to it and
' rebuilds the search log. Any change to the criteria clears the results, so the next call
' searches again. SetState(True) must be called before the current match is highlighted during
' temporary drawing.
Option Explicit On

Imports System.Drawing
Imports MainClassLibrary

Public Class FindTextArgsCollection
    Private lCadPanel As CadPanel

    ''' <summary>
    ''' The match shown to the user. Nothing means no match has been picked yet, even when lFound
    ''' holds matches.
    ''' </summary>
    Private lCurrentArgs As FindTextArgs
    ''' <summary>
    ''' Position of lCurrentArgs in lFound. It is not reset by Clear, so after a new search it can
    ''' hold an old value until SetCurrentEnt runs.
    ''' </summary>
    Private lCurrentArgsIndex As Integer
    Private lFindReplaceCriteria As FindReplaceCriteria
    ''' <summary>
    ''' Holds one entry per match, so an entity with several matching subitems appears more than
    ''' once.
    ''' </summary>
    Private lFound As New MainClassLibrary.List(Of FindTextArgs)(New FindTextArgs() {})
    ''' <summary>
    ''' True once FindAll has run. Every path that sets it back to False also empties lFound, which
    ''' is why FindAll can append without clearing first.
    ''' </summary>
    Private lFoundUpdated As Boolean
    ''' <summary>
    ''' Set by TryMatch on a bad pattern. While True, UpdateSearchLog leaves the error text in
    ''' lSearchLog; only Clear resets it.
    ''' </summary>
    Private lHasSyntaxError As Boolean
    Private lSearchLog As String
    Private lSearchMode As SearchModeEnum
    Private lSuppressZoom As Boolean

    Public Event FoundChanged As FoundEventHandler

    ''' <summary>
    ''' Runs only while SetState(True) has attached it, and redraws the current match in the
    ''' temporary selected style.
    ''' </summary>
    Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As EventArgs, ByVal g As Graphics)
        If lCurrentArgs IsNot Nothing Then
            lCadPanel.Highlight(lCurrentArgs.Entity, DrawContextEnum.SelectedTemp)
        End If
    End Sub

    Public Sub Clear()
        ' The flag is read before the reset so that FoundChanged is raised only when there were
        ' results to drop. Clearing an already empty collection raises nothing.
        Dim isUpdated As Boolean = lFoundUpdated

        lHasSyntaxError = False
        lFound.Clear()
        lCurrentArgs = Nothing
        lFoundUpdated = False

        UpdateSearchLog()

        If isUpdated Then
            RaiseEvent FoundChanged(Me, New FoundEventArgs(FoundChangeType.Cleared))
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return lFound.Count
        End Get
    End Property

    Public ReadOnly Property CurrentArgs() As FindTextArgsCollection.FindTextArgs
        Get
            Return lCurrentArgs
        End Get
    End Property

    Public Property CurrentArgsIndex As Integer
        Get
            Return lCurrentArgsIndex
        End Get
        Set(value As Integer)
            ' The index passed in must lie within Found. The stored index is recomputed from the
            ' list inside SetCurrentEnt.
            SetCurrentEnt(lFound(value))
        End Set
    End Property

    Public Sub FindAll()
        ' Results already exist, so a repeated call adds no duplicates. Criteria changes and Clear
        ' make the next call search again.
        If lFoundUpdated Then Return

        ' Collects the matching entities for selection and zoom extents, while the matches
        ' themselves accumulate in lFound.
        Dim foundList As New MainClassLibrary.List(Of eEntity)(New eEntity() {})

        Select Case lSearchMode
            ' Only this mode also selects the matched entities in the panel.
            Case SearchModeEnum.CurrentLayout
                For Each e As eEntity In lCadPanel.CurrentEntityList
                    If e.EntityClass.RequestMatches(e, Me) Then
                        foundList.Add(e)
                    End If
                Next

                If foundList.Count > 0 Then
                    lCadPanel.SelectEntities(foundList, True, Nothing, True, Nothing)
                End If
            ' Searches every layout in LayoutDictionary. This is the mode a new collection starts
            ' in, because its value is 0.
            Case SearchModeEnum.AllLayouts
                For Each lay As Layout In lCadPanel.LayoutDictionary
                    For Each e As eEntity In lay.EntityList
                        If e.EntityClass.RequestMatches(e, Me) Then
                            foundList.Add(e)
                        End If
                    Next
                Next
            Case SearchModeEnum.Selected
                Dim selArray() As eEntity = lCadPanel.SelectedEntities.ToArray
                For Each e As eEntity In selArray
                    If e.EntityClass.RequestMatches(e, Me) Then
                        foundList.Add(e)
                    End If
                Next
        End Select

        ' The zoom frames all matched entities, inflated by 20% of their diagonal. When zoom is
        ' suppressed or nothing matched, the panel only regenerates.
        If Not lSuppressZoom AndAlso lFound.Count > 0 Then
            Dim bounds As New BoundingBox
            BoundingBox.CalculateExtents(bounds, False, foundList)
            Box.Inflate(bounds, bounds.Diagonal * 0.2)
            lCadPanel.ZoomBox(bounds, False)
        Else
            lCadPanel.Regen()
        End If

        lFoundUpdated = True

        ' With a single match, that match becomes current at once. Several matches leave none
        ' current until FindNext is called.
        If Me.Count = 1 Then
            Me.FindNext()
        End If

        UpdateSearchLog()

        RaiseEvent FoundChanged(Me, New FoundEventArgs(FoundChangeType.FoundAll))
    End Sub

    Private Sub FindReplaceCriteria_Changed(ByVal sender As System.Object, ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        Me.Clear()
    End Sub

    Public Function FindNext() As Boolean
        ' The search runs with zoom suppressed so the view jumps to one match rather than to all
        ' of them. The flag is then set back to False whatever it was before.
        If Not lFoundUpdated Then
            lSuppressZoom = True
            FindAll()
            lSuppressZoom = False
        End If

        If lFound.Count = 0 Then Return False

        ' With no current match, the first match is chosen and the call returns True.
        If lCurrentArgs Is Nothing Then
            SetCurrentEnt(lFound(0))
            Return True
        End If

        Dim ind As Integer
        ind = lCurrentArgsIndex

        ' The call returns False only when nothing was found or the last match wraps to the first.
        ' With 3 matches and index 2, the index goes to 0 and the call returns False.
        If ind < lFound.Count - 1 Then
            ind += 1
            SetCurrentEnt(lFound(ind))
            Return True
        Else
            ind = 0
            SetCurrentEnt(lFound(ind))
            Return False
        End If
    End Function

    Public ReadOnly Property FindReplaceCriteria() As FindReplaceCriteria
        Get
            Return lFindReplaceCriteria
        End Get
    End Property

    Public ReadOnly Property Found() As ReadOnlyList(Of FindTextArgsCollection.FindTextArgs)
        Get
            Return lFound.ReadOnlyList
        End Get
    End Property

    Public ReadOnly Property FoundUpdated() As Boolean
        Get
            Return lFoundUpdated
        End Get
    End Property

    Public Sub New(ByVal cp As CadPanel)
        lCadPanel = cp
        lFindReplaceCriteria = New FindReplaceCriteria
        AddHandler lFindReplaceCriteria.Changed, AddressOf FindReplaceCriteria_Changed
    End Sub

    ''' <summary>
    ''' Replaces the text of one match. The entity's own list and the entity are opened only if
    ''' they were closed, and closed again afterwards. Classes implementing IcNotifyReplaceText are
    ''' notified before and after.
    ''' </summary>
    Private Sub Replace(ByVal args As FindTextArgs)
        Dim ent As IeEntity = args.Entity
        Dim c As eEntity.cEntity
        Dim listWasOpen As Boolean = ent.EntityList.IsOpen
        Dim entWasOpen As Boolean = ent.IsOpen

        If Not listWasOpen Then ent.EntityList.Open()
        If Not entWasOpen Then ent.Open()

        c = ent.EntityClass

        If GetType(IcNotifyReplaceText).IsAssignableFrom(c.GetType) Then
            Dim nc As IcNotifyReplaceText = c
            nc.NotifyReplacingText(args.Entity)
            c.ReplaceText(args)
            nc.NotifyReplacedText(args.Entity)
        Else
            c.ReplaceText(args)
        End If

        If Not entWasOpen Then ent.Close("")
        If Not listWasOpen Then ent.EntityList.Close()
    End Sub

    ''' <summary>
    ''' Zoom stays suppressed for the whole replace, so the FindAll here and the Clear afterwards
    ''' cause no zoom.
    ''' </summary>
    Public Sub ReplaceAll()
        lSuppressZoom = True
        If lFoundUpdated = False Then FindAll()

        Dim replaceCount As Integer = lFound.Count
        If replaceCount = 0 Then
            lSuppressZoom = False
            Return
        End If

        lCadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Waiting)
        ' Opens the panel if needed and closes it again at the end, so one open spans all edits.
        Dim wasOpen As Boolean = lCadPanel.IsOpen
        If Not wasOpen Then lCadPanel.Open()
        Dim txt As String
        Dim entList As EntityList = Nothing
        Dim listWasOpen As Boolean
        Dim c As eEntity.cEntity
        Dim openedLists As New System.Collections.Generic.List(Of EntityList)
        Dim openedEnts As New System.Collections.Generic.List(Of IeEntity)

        For Each args As FindTextArgs In lFound
            ' Entity lists are opened as the loop reaches a new one, and the lists this loop
            ' opened are closed after the last pass.
            If args.Entity.EntityList IsNot entList Then
                entList = args.Entity.EntityList
                listWasOpen = entList.IsOpen
                If Not listWasOpen Then
                    entList.Open()
                    openedLists.Add(entList)
                End If
            End If

            ' An entity with several matches is opened and notified only on its first pass.
            ' Entities that were already open get no replacing notification.
            If Not args.Entity.IsOpen Then
                args.Entity.Open()
                openedEnts.Add(args.Entity)
                c = args.Entity.EntityClass
                If GetType(IcNotifyReplaceText).IsAssignableFrom(c.GetType) Then
                    DirectCast(c, IcNotifyReplaceText).NotifyReplacingText(args.Entity)
                End If
            End If
        Next

        ' All replacements run only after every list and entity is open and every pre-notification
        ' has been sent.
        For Each args As FindTextArgs In lFound
            args.Entity.EntityClass.ReplaceText(args)
        Next

        For Each args As FindTextArgs In lFound
            ' Remove succeeds once per entity, so each entity this method opened gets one replaced
            ' notification and one Close, however many matches it had.
            If openedEnts.Remove(args.Entity) Then
                c = args.Entity.EntityClass
                If GetType(IcNotifyReplaceText).IsAssignableFrom(c.GetType) Then
                    DirectCast(c, IcNotifyReplaceText).NotifyReplacedText(args.Entity)
                End If
                args.Entity.Close("")
            End If
        Next

        For Each l As EntityList In openedLists
            l.Close()
        Next
        If Not wasOpen Then lCadPanel.Close()

        lCadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Default)
        ' Clear raises FoundChanged with Cleared because a search has completed. The count in the
        ' message still comes from the earlier total of matches, not entities.
        Me.Clear()
        txt = ""
        ' replaceCount counts matches, so one entity with two matching subitems is reported as two
        ' items.
        If replaceCount = 1 Then
            txt &= "Text replaced in one item."
        Else
            txt &= "Text replaced in (" & replaceCount.ToString & ") items."
        End If
        lCadPanel.Regen()

        MessageBox.Show(lCadPanel, txt, "Replacement complete.", MessageBoxButtons.OK, MessageBoxIcon.Information)

        lSuppressZoom = False
    End Sub

    Public Sub ReplaceCurrent()
        If lFoundUpdated = False Then
            lSuppressZoom = True
            FindAll()
            lSuppressZoom = False
        End If

        If Me.Count = 0 Then Return

        ' When no match is current, for example after a search with several results, nothing is
        ' replaced and a match is only made current below.
        If lCurrentArgs IsNot Nothing Then
            Replace(lCurrentArgs)
            ' Removing the replaced match shifts later entries down, so the old index now points
            ' at the next match. With 4 matches at index 1, the match that was at index 2 moves to
            ' index 1.
            lFound.Remove(lCurrentArgs)
            UpdateSearchLog()
        End If

        If lCurrentArgsIndex < lFound.Count Then
            SetCurrentEnt(lFound(lCurrentArgsIndex))
            RaiseEvent FoundChanged(Me, New FoundEventArgs(FoundChangeType.ReplacedCurrent))
        ElseIf lFound.Count > 0 Then
            SetCurrentEnt(lFound(0))
            RaiseEvent FoundChanged(Me, New FoundEventArgs(FoundChangeType.ReplacedCurrent))
        Else
            Me.Clear()
        End If
    End Sub

    Private Sub SetCurrentEnt(ByVal args As FindTextArgs)
        lCurrentArgs = args
        ' IndexOf keeps the stored index in step with the list, even after ReplaceCurrent removes
        ' entries.
        lCurrentArgsIndex = lFound.IndexOf(args)
        UpdateSearchLog()

        If Not lSuppressZoom Then
            If args.Entity.EntityList IsNot lCadPanel.CurrentEntityList Then
                ' An entity in another list with no layout cannot be shown, so the method returns
                ' without zooming.
                If args.Entity.Layout Is Nothing Then Return
                lCadPanel.CurrentLayout = args.Entity.Layout
            End If

            Dim bounds As BoxAligned
            Dim factor As Double = 0.2

            ' A subitem box gets padding of 80% of its diagonal, and a whole entity gets 20%. The
            ' padding is never less than twice the list's annotation scale. For example, a
            ' diagonal of 1 with scale 1 gives Max(0.8, 2) = 2.
            If args.SubItemBounds Is Nothing Then
                bounds = args.Entity.BoundingBox.Clone
            Else
                Dim tbox As IBox = args.SubItemBounds
                bounds = New BoxAligned(tbox.Location, tbox.Width, tbox.Height)
                factor = 0.8
            End If

            Dim d As Double = Math.Max(bounds.Diagonal * factor, args.Entity.EntityList.AnnotationScale * 2)
            Box.Inflate(bounds, d)
            lCadPanel.ZoomBox(bounds, False)
        End If
    End Sub

    ''' <summary>
    ''' Turning off detaches the highlight and drops the results without raising FoundChanged. It
    ''' leaves lHasSyntaxError as it is.
    ''' </summary>
    Public Sub SetState(ByVal active As Boolean)
        If active Then
            AddHandler lCadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
        Else
            RemoveHandler lCadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
            lFound.Clear()
            lCurrentArgs = Nothing
            lFoundUpdated = False
            UpdateSearchLog()
        End If
    End Sub

    Public Property SearchMode() As SearchModeEnum
        Get
            Return lSearchMode
        End Get
        Set(ByVal Value As SearchModeEnum)
            lSearchMode = Value
        End Set
    End Property

    Public Function TryMatch(ByVal txt As String, ByVal e As IeEntity, _
        ByVal subItemTag As Object, ByVal description As String) As Boolean
        ' Passing no bounds makes SetCurrentEnt zoom to the whole entity's bounding box.
        Return TryMatch(txt, e, subItemTag, Nothing, description)
    End Function

    Public Function TryMatch(ByVal txt As String, ByVal e As IeEntity, _
        ByVal subItemTag As Object, ByVal subItemBounds As Box, ByVal description As String) As Boolean
        Dim f As FindReplaceCriteria = lFindReplaceCriteria
        Dim match As System.Text.RegularExpressions.Match = Nothing
        Dim ex As Exception = Nothing

        ' A successful match appends to lFound. A failure that reports an exception is treated as
        ' a pattern error rather than as no match.
        If MainClassLibrary.FindReplaceCriteria.IsMatch(txt, lFindReplaceCriteria, match, ex) Then
            lFound.Add(New FindTextArgs(Me, txt, e, subItemTag, subItemBounds, description, match))
            Return True
        ElseIf ex Is Nothing = False Then
            lHasSyntaxError = True
            ' This text stays visible because UpdateSearchLog returns early while the error flag
            ' is set.
            lSearchLog = "Invalid regex pattern: " & ex.Message
            Return False
        Else
            Return False
        End If
    End Function

    Public Property SuppressZoom As Boolean
        Get
            Return lSuppressZoom
        End Get
        Set(ByVal value As Boolean)
            lSuppressZoom = value
        End Set
    End Property

    Private Sub UpdateSearchLog()
        If lHasSyntaxError = True Then Return
        Dim txt As String = ""

        ' Before any search the log is empty. After a search it gives the count, and, when a match
        ' is current, its 1-based position, entity class, subitem, matched text and replacement
        ' preview.
        If lFoundUpdated Then
            If lFound.Count = 0 Then
                txt &= "No items found." & vbLf
            ElseIf lFound.Count = 1 Then
                txt &= "One item found." & vbLf
            Else
                If lCurrentArgs Is Nothing Then
                    txt &= lFound.Count.ToString & " items found." & vbLf
                Else
                    txt &= "Higlighting item " & (lFound.IndexOf(lCurrentArgs) + 1).ToString _
                        & " of " & lFound.Count.ToString & " items found." & vbLf & vbLf
                End If
            End If

            If lCurrentArgs IsNot Nothing Then
                txt &= "Entity type: " & vbLf & lCurrentArgs.Entity.EntityClass.Name & vbLf & vbLf

                If lCurrentArgs.SubItemTag IsNot Nothing Then
                    txt &= "Subitem: " & vbLf & lCurrentArgs.Description & vbLf & vbLf
                End If

                ' Matches made without a regex show the whole text. Otherwise only the matched
                ' part is shown.
                If lCurrentArgs.RegexMatch Is Nothing Then
                    txt &= "Matched: " & vbLf & lCurrentArgs.Text & vbLf & vbLf
                Else
                    txt &= "Matched: " & vbLf & lCurrentArgs.RegexMatch.Value & vbLf & vbLf
                End If

                txt &= "Preview of replace result: " & vbLf
                ' Reading NewText computes the replacement on first use, which can show an error
                ' box while the log is being built.
                txt &= lCurrentArgs.NewText
            End If
        Else
            txt = ""
        End If

        lSearchLog = txt
    End Sub

    Public ReadOnly Property HasSyntaxError As Boolean
        Get
            Return lHasSyntaxError
        End Get
    End Property

    Public ReadOnly Property SearchLog() As String
        Get
            Return lSearchLog
        End Get
    End Property

    Public Class FoundEventArgs
        Inherits EventArgs
        Private lChangeType As FoundChangeType

        Public Sub New(ByVal changeType As FoundChangeType)
            lChangeType = changeType
        End Sub

        Public ReadOnly Property ChangeType As FoundChangeType
            Get
                Return lChangeType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Describes one match: the entity, an optional subitem tag with bounds and description, the
    ''' full text, and the regex match. Its NewText is computed lazily from the owner's current
    ''' criteria.
    ''' </summary>
    Public Class FindTextArgs
        Private lDescription As String
        Private lEntity As IeEntity
        Private lNewText As String
        Private parentCollection As FindTextArgsCollection
        Private lRegexMatch As System.Text.RegularExpressions.Match
        Private lSubItemBounds As IBox
        Private lSubItemTag As Object
        Private lText As String

        Friend Sub New(ByVal c As FindTextArgsCollection, _
                       ByVal text As String, _
                       ByVal e As IeEntity, _
                       ByVal subItem As Object, _
                       ByVal subItemBounds As IBox, _
                       ByVal description As String, _
                       ByVal match As System.Text.RegularExpressions.Match)
            lEntity = e
            lSubItemTag = subItem
            lSubItemBounds = subItemBounds
            lDescription = description
            lRegexMatch = match
            lText = text
            parentCollection = c
        End Sub

        Public ReadOnly Property Description() As String
            Get
                Return lDescription
            End Get
        End Property

        Public ReadOnly Property Entity() As IeEntity
            Get
                Return lEntity
            End Get
        End Property

        ''' <summary>
        ''' Becomes True only when the computed text differs from lText. A result equal to the
        ''' original is therefore computed again on each read of NewText.
        ''' </summary>
        Dim hasNewText As Boolean
        Public ReadOnly Property NewText() As String
            Get
                If hasNewText = False Then
                    Replace(Me)
                End If
                Return lNewText
            End Get
        End Property

        Private Shared Sub Replace(ByVal args As FindTextArgs)
            Dim s As String = ""

            ' On failure, the error text from the library call is shown in a message box owned by
            ' the parent's panel.
            If MainClassLibrary.FindReplaceCriteria.Replace(args.lText, args.parentCollection.FindReplaceCriteria, args.lNewText, s) = False Then
                MessageBox.Show(args.parentCollection.lCadPanel, "Find/replace error: " & s, "Find/Replace Error" _
                    , MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            args.hasNewText = (args.lNewText = args.lText) = False
        End Sub

        Public ReadOnly Property RegexMatch() As System.Text.RegularExpressions.Match
            Get
                Return lRegexMatch
            End Get
        End Property

        Public ReadOnly Property SubItemBounds() As IBox
            Get
                Return lSubItemBounds
            End Get
        End Property

        Public ReadOnly Property SubItemTag As Object
            Get
                Return lSubItemTag
            End Get
        End Property

        ''' <summary>
        ''' Lists the entity class, the subitem description when a tag is set, and the matched value
        ''' when a regex match exists.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String = ""
            s &= "Entity: " & Me.Entity.EntityClass.Name & " "
            If SubItemTag IsNot Nothing Then
                s &= "Subitem: " & Me.Description & " "
            End If
            If RegexMatch IsNot Nothing Then
                s &= "Matched """ & RegexMatch.Value & """"
            End If
            Return s
        End Function

        Public ReadOnly Property Text As String
            Get
                Return lText
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Cleared is raised by Clear, FoundAll by FindAll, and ReplacedCurrent by ReplaceCurrent while
    ''' matches remain.
    ''' </summary>
    Public Enum FoundChangeType
        Cleared = 0
        FoundAll = 1
        ReplacedCurrent = 2
    End Enum

    Public Delegate Sub FoundEventHandler(ByVal sender As Object, ByVal e As FindTextArgsCollection.FoundEventArgs)

    ''' <summary>
    ''' AllLayouts scans every layout, CurrentLayout scans the current entity list and selects what
    ''' matches, and Selected scans only the selected entities.
    ''' </summary>
    Public Enum SearchModeEnum
        AllLayouts = 0
        CurrentLayout = 1
        Selected = 2
    End Enum
End Class
