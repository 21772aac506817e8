' Draws the panel through two buffers and registers commands, command categories, custom property
' sets and layer overrides. Regen paints every visible entity in view into buffer0. Refresh and
' Highlight copy buffer0 into buffer1, add temporary graphics such as labels, guidelines and
' highlights, and render buffer1 to the screen. CreateBuffers must run before any of these,
' because buffer0 renders into buffer1's Graphics. Registered commands are stored upper-cased and
' get toolbar buttons tagged with their transactor; FindPossibleCommands and GetCommandButton look
' them up.
Imports MainClassLibrary
Imports TormeVex.eEntity
Imports TormeVex.DrawContextEnum

Partial Public Class CadPanel
    Inherits Panel

    ''' <summary>
    ''' DrawOrigin also uses this value as the length, in pixels, of each origin axis arrow.
    ''' </summary>
    Public Const IO_ClassSpecificData As Int32 = 50

#Region "Events"

#End Region 'Events

#Region "Private Fields"
    ''' <summary>
    ''' Graphics of the control itself, which buffer1 renders onto; it is kept so the next
    ''' CreateBuffers call can dispose it before making a new one.
    ''' </summary>
    Private bufferTargetGraphics As Graphics

#End Region 'Private Fields

#Region "Methods"

    ''' <summary>
    ''' Registering the same override twice does nothing. Otherwise the override is set on each
    ''' affected entity class, replacing whatever override that class had. The panel then
    ''' regenerates so the new colours appear, and listeners are notified.
    ''' </summary>
    Public Sub AddLayerOverride(lor As ILayerColorOverride)
        If layerOverrides.ContainsKey(lor) Then Exit Sub

        For Each ec As cEntity In lor.GetAffectedClasses
            ec.LayerOverride = lor
        Next

        layerOverrides.Add(lor, lor.CadPanelPropertyName)
        Regen()
        RaiseEvent LayerOverridesChanged(Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Lookup ignores case because every key is stored upper-cased by RegisterCommand.
    ''' </summary>
    Public Function CommandIsRegistered(cmd As String) As Boolean
        Return lCommandRegistry.ContainsKey(cmd.ToUpper)
    End Function

    ''' <summary>
    ''' Rebuilds both buffers for the current DisplayRectangle, disposing any old ones first. A
    ''' reentrant call is ignored, or raises an exception while a debugger is attached.
    ''' </summary>
    Private Sub CreateBuffers()
        If IsDisposed OrElse Disposing Then Return
        If isCreatingBuffers Then
            If Debugger.IsAttached Then
                Throw New Exception("Redundant call to CreateBuffers method.")
            Else
                Exit Sub
            End If
        End If
        isCreatingBuffers = True

        If buffer0 IsNot Nothing Then
            buffer0.Dispose()
            buffer1.Dispose()
        End If

        If bufferTargetGraphics IsNot Nothing Then bufferTargetGraphics.Dispose()
        bufferTargetGraphics = CreateGraphics()
        buffer1 = lBufferedGraphicsContext.Allocate(bufferTargetGraphics, DisplayRectangle)
        buffer1.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        buffer1.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        ' buffer0 targets buffer1's Graphics rather than the screen, so buffer0.Render() copies
        ' the regenerated drawing into buffer1 and buffer1.Render() then puts the result on
        ' screen.
        buffer0 = lBufferedGraphicsContext.Allocate(buffer1.Graphics, DisplayRectangle)

        buffer0.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        buffer0.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        isCreatingBuffers = False
    End Sub

    ''' <summary>
    ''' Draws X and Y axis arrows at the world origin, rotated with the view. Example with the
    ''' origin at panel point (100,200) and no rotation: the Y arrow runs to (100,150) with head
    ''' points (95,155) and (105,155), and the X arrow runs to (150,200) with head points (145,205)
    ''' and (145,195).
    ''' </summary>
    Private Sub DrawOrigin(g As System.Drawing.Graphics)
        Const s As Single = 1
        Const originsize As Int32 = IO_ClassSpecificData
        Const arrowSize As Int32 = 5
        Dim rotOgn As PointF = ToPCS(New Vector2d)

        Dim ar0 As New PointF
        Dim ar1 As New PointF
        Dim ar2 As New PointF

        Dim stringFormats As New StringFormat
        Dim f As Font = Font
        Dim p As Pen = CursorCP.TrackingPen

        Dim state As System.Drawing.Drawing2D.GraphicsState = g.Save

        Dim t2 As New System.Drawing.Drawing2D.Matrix()
        ' lViewAngle is in radians, but Matrix.RotateAt expects degrees.
        Dim a As Single = lViewAngle * 180 / Math.PI
        t2.RotateAt(a, rotOgn)
        g.Transform = t2

        ar1.X = rotOgn.X
        ar1.Y = rotOgn.Y - s * originsize
        ar0.X = ar1.X - arrowSize * s
        ar0.Y = ar1.Y + s * arrowSize
        ar2.X = ar1.X + arrowSize * s
        ar2.Y = ar1.Y + s * arrowSize

        g.DrawLine(p, rotOgn, ar1)
        g.DrawLine(p, ar0, ar1)
        g.DrawLine(p, ar2, ar1)
        stringFormats.LineAlignment = StringAlignment.Far
        stringFormats.Alignment = StringAlignment.Center

        g.DrawString("Y", f, p.Brush, ar1, stringFormats)

        'x-dir
        ar1.X = rotOgn.X + s * originsize
        ar1.Y = rotOgn.Y

        ar0.X = ar1.X - arrowSize * s
        ar0.Y = ar1.Y + s * arrowSize
        ar2.X = ar1.X - arrowSize * s
        ar2.Y = ar1.Y - s * arrowSize

        g.DrawLine(p, rotOgn, ar1)
        g.DrawLine(p, ar0, ar1)
        g.DrawLine(p, ar2, ar1)
        stringFormats.LineAlignment = StringAlignment.Center
        stringFormats.Alignment = StringAlignment.Near

        g.DrawString("X", f, p.Brush, ar1, stringFormats)

        ' Restoring the saved state stops the rotation from carrying over to the page extents and
        ' entities that Regen draws next on the same Graphics.
        g.Restore(state)
        t2.Dispose()
        stringFormats.Dispose()
    End Sub

    ''' <summary>
    ''' Shows one entity highlighted with its grips without a full regen. If a Refresh is already in
    ''' progress, for example from a DrawTemp handler, it draws straight into buffer1 and leaves the
    ''' render to that Refresh. Otherwise it rebuilds buffer1 from buffer0 and renders it itself.
    ''' </summary>
    Public Sub Highlight(e As IeEntity, Optional context As DrawContextEnum = SelectedTemp)
        If suppressDrawInternal Then Exit Sub


        If Not AllowRefresh Then Exit Sub
        If isRefreshing Then
            If e.IsHidden Then Exit Sub

            Dim g As System.Drawing.Graphics = buffer1.Graphics
            Dim args As New DrawArgs(CurrentEntityList, g, Me, Me, DrawContextEnum.Highlight Or context, DisplayAlternateColors, BackColor) With {.ViewLimit = CurrentLayout.ViewLimit}
            eEntity.Draw(e, args)
            eEntity.DrawGrips(e, args)
            Exit Sub
        End If

        ' buffer0.Render() overwrites buffer1 with the clean regenerated image, which erases
        ' temporary drawing left by the previous refresh.
        isRefreshing = True
        buffer0.Render()

        Refresh0()

        Dim g1 As System.Drawing.Graphics = buffer1.Graphics
        Dim args1 As New DrawArgs(CurrentEntityList, g1, Me, Me, DrawContextEnum.Highlight Or context, DisplayAlternateColors, BackColor) With {.ViewLimit = CurrentLayout.ViewLimit}
        If Not e.IsHidden Then eEntity.Draw(e, args1)
        eEntity.DrawGrips(e, args1)

        Refresh1()
        isRefreshing = False
    End Sub

    ''' <summary>
    ''' Works like the single-entity overload, but returns without drawing when a refresh is already
    ''' in progress.
    ''' </summary>
    Public Sub Highlight(entities As System.Collections.IEnumerable, Optional context As DrawContextEnum = SelectedTemp)
        If suppressDrawInternal Then Exit Sub
        If isRefreshing Then Exit Sub

        If Not AllowRefresh Then Exit Sub

        isRefreshing = True

        buffer0.Render()

        Refresh0()

        Dim g As System.Drawing.Graphics = buffer1.Graphics
        Dim n As Int32 = 0
        Dim args As New DrawArgs(CurrentEntityList, g, Me, Me, DrawContextEnum.Highlight Or context, DisplayAlternateColors, BackColor) With {.ViewLimit = CurrentLayout.ViewLimit}
        For Each e1 As eEntity In entities
            If Not e1.IsHidden Then eEntity.Draw(e1, args)
            eEntity.DrawGrips(e1, args)
        Next

        Refresh1()
        isRefreshing = False

    End Sub

    ''' <summary>
    ''' Draws into the caller's Graphics only; nothing is rendered to the screen, so presenting the
    ''' result is up to the caller.
    ''' </summary>
    Public Sub Highlight(g As System.Drawing.Graphics, entities As System.Collections.IEnumerable, Optional context As DrawContextEnum = SelectedTemp)
        Dim n As Int32 = 0
        Dim args As New DrawArgs(CurrentEntityList, g, Me, Me, DrawContextEnum.Highlight Or context, DisplayAlternateColors, BackColor) With {.ViewLimit = CurrentLayout.ViewLimit}

        For Each e1 As eEntity In entities
            If Not e1.IsHidden Then eEntity.Draw(e1, args)
            eEntity.DrawGrips(e1, args)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds buffer1 from buffer0 and adds the temporary layer in this order: the selection bin
    ''' under the cursor, DrawTemp subscribers, the engaged cursor, then labels and guidelines, and
    ''' finally renders it. isRefreshing blocks reentry while subscribers draw.
    ''' </summary>
    Public Overrides Sub Refresh()
        If suppressDrawInternal Then Exit Sub
        If isRefreshing Then Exit Sub
        If Not AllowRefresh Then Exit Sub

        isRefreshing = True

        buffer0.Render()

        Dim g As System.Drawing.Graphics = buffer1.Graphics

        If lCurrentLayout.ShowSelectionBins Then
            lCurrentEntityList.spacialIndex.DrawBin(g, Me, CursorCP.LocationWCS)
        End If

        RaiseEvent DrawTemp(Me, New System.EventArgs, g)

        If lCursorCP.IsEngaged Then lCursorCP.DrawTemp(g)

        Refresh0()

        Refresh1()

        isRefreshing = False

    End Sub

    ''' <summary>
    ''' Adds labels and cursor guidelines to buffer1. Empty diagnostic and tracking labels are
    ''' skipped.
    ''' </summary>
    Private Sub Refresh0()
        Dim g As System.Drawing.Graphics = buffer1.Graphics

        labelCoordinates.Draw(g)
        lLabelStatus.Draw(g)
        If labelDiagnostics.Text <> "" Then labelDiagnostics.Draw(g)
        If lLabelTracking.Text <> "" Then lLabelTracking.Draw(g)

        If lCursorCP.DrawGuidelines Then
            If lCurrentTransactor Is Nothing OrElse Not lCurrentTransactor.SuppressGuidelines Then
                ' The guidelines are full-width and full-height lines through the mouse position
                ' in client coordinates, not through the snapped cursor location.
                Dim p As PointF = PointToClient(Cursor.Position)
                g.DrawLine(CursorCP.GuidelinePen, p.X, 0, p.X, Height)
                g.DrawLine(CursorCP.GuidelinePen, 0, p.Y, Width, p.Y)
            End If
        End If

    End Sub

    Protected Sub Refresh1()
        buffer1.Render()
        lConsole.Refresh()
    End Sub

    Public Sub Regen()
        Regen(False)
    End Sub

    ''' <summary>
    ''' Repaints every visible entity inside the current view into buffer0 and shows the result. If
    ''' the regen monitor is already active, a regen is running, so the call returns at once. Every
    ''' call clears rgnQueued, so a normal regen supersedes a queued one.
    ''' </summary>
    Private Sub Regen(focusOnCursor As Boolean)
        If isBringingFront Then Debugger.Break()
        rgnQueued = False
        If lRegenMonitor.IsMonitoring Then Exit Sub


        If lIsOpen Then Exit Sub
        If lSuppressDraw Then Exit Sub
        If suppressDrawInternal Then Exit Sub

        lRegenMonitor.BeginMonitoring()

Again:
        Dim g As System.Drawing.Graphics = buffer0.Graphics
        g.Clear(BackColor)

        ' Bins are drawn first, so they end up beneath everything else.
        If lCurrentLayout.ShowSelectionBins AndAlso CurrentLayout.ShowSelectionBins Then
            CurrentEntityList.spacialIndex.DrawBins(g, Me)
        End If

        If lShowOrigin Then
            DrawOrigin(g)
        End If

        If lCurrentLayout.ShowPrintArea Then lCurrentLayout.DrawPageExtents(g)
        Dim ndx As Int32 = 0

        Dim r As RectangleF = ToPCS(CurrentEntityList.Extents)
        Dim args As New DrawArgs(CurrentEntityList, g, Me, Me, Unselected, DisplayAlternateColors, BackColor) With {.ViewLimit = CurrentLayout.ViewLimit}
        Dim vl As IBox
        ' With a rotated view, the spatial query uses a rotated box, so entities at the corners of
        ' the rotated viewport are still found.
        If lViewAngle = 0 Then
            vl = lCurrentViewLimit
        Else
            vl = New BoxRotated(lCurrentViewLimit, lViewAngle)
        End If

        Dim ecl As ReadOnlyList(Of eEntity)

        If focusOnCursor AndAlso lRegenMonitor.IsMonitoring Then
            args.ViewTarget = lCursorCP.LocationWCS

            ecl = CurrentEntityList.spacialIndex.GetNearbyEntities(vl,
                                                                     args.ViewTarget, True, lRegenMonitor)
        Else
            ecl = CurrentEntityList.spacialIndex.GetNearbyEntities(vl, -1, lRegenMonitor)
        End If


        ' Selected entities are collected here and drawn again afterwards with the Highlight
        ' context, so they appear on top of unselected ones. Their grips are drawn last, on top of
        ' all entities.
        Dim sl As New List(Of eEntity)

        While ndx < ecl.Count
            Dim e As eEntity = ecl(ndx)
            If Not e.IsHidden Then
                eEntity.Draw(e, args)
                If e.IsSelected Then
                    sl.Add(e)
                End If
            End If

            ' Cancellation is checked after each entity, so a cancel request stops the regen at
            ' once and skips to Finish.
            If lRegenMonitor.CheckIfCanceled() Then
                GoTo Finish
            End If

            ndx += 1
        End While

        For Each e As eEntity In sl
            args.Context = DrawContextEnum.Highlight Or Selected
            eEntity.Draw(e, args)
            If lRegenMonitor.CheckIfCanceled() Then
                GoTo Finish
            End If
        Next

        For Each e As eEntity In sl

            eEntity.DrawGrips(e, args)
            If lRegenMonitor.CheckIfCanceled() Then
                GoTo Finish
            End If
        Next

' A canceled regen still shows what was drawn so far. AllowRefresh is only true around this call,
' because Refresh otherwise refuses to draw during a regen.
Finish:
        lAllowRefresh = True
        Refresh()
        lAllowRefresh = False

        If lRegenMonitor.IsCanceled Then 'restart regen
            isHandlingEvent = False 'A cancel event is simulated when comparing update temp events. Setting isHandlingEvent to false avoids an endless loop.
            ' DoEvents processes the pending input that caused the cancel before the regen
            ' restarts from a cleared buffer.
            Application.DoEvents()
            lRegenMonitor.Restart()
            GoTo Again
        End If

        lRegenMonitor.EndMonitoring()

        ' After a cursor-focused regen, a full regen is queued. The one-second timer is created
        ' once and keeps firing. Each tick performs the queued regen if one is pending and no
        ' regen is running, and that regen clears rgnQueued.
        If focusOnCursor Then
            rgnQueued = True
            If rgnTmr Is Nothing Then
                rgnTmr = New System.Timers.Timer
                rgnTmr.AutoReset = True
                rgnTmr.Interval = 1000
                AddHandler rgnTmr.Elapsed, AddressOf rgnTmr_Elapsed
                rgnTmr.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke from the timer. The checks are repeated because the
    ''' state may have changed while the call was being marshalled.
    ''' </summary>
    Private Sub RegenAsync()
        If Not rgnQueued Then Exit Sub
        If RegenMonitor.IsMonitoring Then Exit Sub
        If IsDisposed Then Exit Sub
        If Disposing Then Exit Sub

        Regen(False)
    End Sub

    Private Sub rgnTmr_Elapsed(sender As Object, e As System.EventArgs)
        If Not rgnQueued Then Exit Sub
        If RegenMonitor.IsMonitoring Then Exit Sub
        If IsDisposed Then Exit Sub
        If Disposing Then Exit Sub
        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so drawing must be
        ' marshalled back to the control's thread.
        Invoke(New IO1.GenericDelegate(AddressOf RegenAsync))
    End Sub

    ''' <summary>
    ''' Expands or collapses a command category on the toolbar. Checking appends the category's
    ''' buttons followed by a separator. Unchecking removes items starting at the first button.
    ''' </summary>
    Private Sub MenuButton_CheckedChanged(sender As Object, e As System.EventArgs)
        Dim b As ToolStripButton = CType(sender, ToolStripButton)
        Dim c As Integer = CInt(b.Tag)
        Dim tbs As List(Of ToolStripButton) = toolStripButtons(c)

        If b.Checked Then
            For Each tb In tbs
                lToolStrip.Items.Add(tb)
            Next
            If tbs.Count > 0 Then lToolStrip.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        ElseIf tbs.Count > 0 Then
            Dim ndx As Int32 = lToolStrip.Items.IndexOf(tbs(0))
            ' The loop runs Count+1 times, removing the buttons plus the trailing separator. For 3
            ' buttons it makes 4 removals at the same index. This relies on the buttons still
            ' sitting together as they were appended.
            For i As Integer = 0 To tbs.Count
                lToolStrip.Items.RemoveAt(ndx)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Maps each command name, upper-cased, to the transactor and creates its toolbar button. A
    ''' name already held by another transactor raises an exception naming both transactors.
    ''' </summary>
    Public Sub RegisterCommand(clt As ItCommand)
        Dim t As tTransactor = clt
        Dim s As String = ""

        For Each c In clt.Commands
            If lCommandRegistry.ContainsKey(c.ToUpper) Then
                Dim ct As ItCommand = lCommandRegistry(c.ToUpper)
                Throw New Exception("Transactors with conflicting commands: both of the transactors " & clt.Name & " and " & ct.Name & " are assigned the command, " & c.ToUpper & ".")
            End If
            s &= c.ToLower & ", "
            lCommandRegistry.Add(c.ToUpper, t)
        Next

        ' Builds the tooltip suffix from the lower-cased names. For commands "Line" and "L", the
        ' suffix is " (line, l)".
        If s <> "" Then
            s = " (" & s.Substring(0, s.Length - 2) & ")"
        End If


        Dim menuItem As New System.Windows.Forms.ToolStripButton

        menuItem.Text = t.Name
        menuItem.DisplayStyle = ToolStripItemDisplayStyle.Image
        menuItem.Image = clt.Icon
        menuItem.Name = t.Name
        ' The transactor in Tag is how GetCommandButton finds this button again.
        menuItem.Tag = clt
        menuItem.ToolTipText = clt.TipText & s

        AddHandler menuItem.MouseDown, AddressOf ToolStrip_MouseDown

        AddHandler clt.EnabledChanged, AddressOf CommandTransactor_EnabledChanged

        ' Category 0 buttons go straight onto the toolbar. Any other category must be registered
        ' first with RegisterCommandCategory, because its list is read by key from
        ' toolStripButtons.
        If clt.Category = 0 Then
            lToolStrip.Items.Add(menuItem)
        Else
            toolStripButtons(clt.Category).Add(menuItem)
        End If
    End Sub


    ''' <summary>
    ''' Adds a checkable category button and an empty list for its commands. The integer id in Tag
    ''' is read back by MenuButton_CheckedChanged. Registering the same id twice fails at
    ''' Dictionary.Add.
    ''' </summary>
    Public Sub RegisterCommandCategory(id As Integer, categoryName As String, iconBmp As System.Drawing.Bitmap)
        Dim arrowPts() As Point = {New Point(9, 12), New Point(15, 12), New Point(12, 15)}
        Dim c As New CategoryToolStripButton
        c.BaseImage = iconBmp
        c.UpdateImage()

        c.DisplayStyle = ToolStripItemDisplayStyle.Image
        c.Name = categoryName
        c.Tag = id
        c.ToolTipText = categoryName
        c.CheckOnClick = True
        lToolStrip.Items.Add(c)
        toolStripButtons.Add(id, New List(Of ToolStripButton))
        AddHandler c.CheckedChanged, AddressOf MenuButton_CheckedChanged
    End Sub

    ''' <summary>
    ''' The set is attached only to affected classes that allow custom properties; other classes are
    ''' skipped without notice.
    ''' </summary>
    Public Sub RegisterCustomProperty(cu As CustomPropertySet)
        lCustomPropertySets.Add(cu.Name, cu)

        For Each ec As cEntity In cu.AffectedClasses
            If ec.AllowCustomProperties Then ec.CustomPropertySets.Add(cu)
        Next ec
    End Sub

    ''' <summary>
    ''' Matches buttons by reference to the transactor in their Tag. A categorised button is found
    ''' in its category list even while the category is collapsed. Returns Nothing if no button
    ''' matches.
    ''' </summary>
    Public Function GetCommandButton(t As ItCommand) As ToolStripButton
        If t.Category = 0 Then
            For Each c As ToolStripItem In lToolStrip.Items
                If c.Tag Is t Then Return CType(c, ToolStripButton)
            Next
        Else
            For Each c As ToolStripItem In toolStripButtons(t.Category)
                If c.Tag Is t Then Return CType(c, ToolStripButton)
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty or unknown command returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetCommandTransactor(cmd As String) As ItCommand
        If cmd = "" OrElse Not lCommandRegistry.ContainsKey(cmd.ToUpper) Then
            Return Nothing
        Else
            Return lCommandRegistry(cmd.ToUpper)
        End If
    End Function

    Public Function GetEntityClass(className As String) As cEntity
        If entityClassRegistryByName.ContainsKey(className) Then
            Return entityClassRegistryByName(className)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Accepts either the entity class's own type or the entity type it describes; class types are
    ''' tried first.
    ''' </summary>
    Public Function GetEntityClass(classType As System.Type) As cEntity
        If entityClassRegistryBycType.ContainsKey(classType) Then
            Return entityClassRegistryBycType(classType)
        Else
            If entityClassRegistryByeType.ContainsKey(classType) Then
                Return entityClassRegistryByeType(classType)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns each registered class whose own type or entity type can be assigned to the given
    ''' type, so passing a base or interface type collects all matching classes.
    ''' </summary>
    Public Function GetEntityClasses(assignableFromType As Type) As cEntity()
        Dim cl As New List(Of cEntity)

        For Each ec As cEntity In entityClassRegistryBycType.Values
            If assignableFromType.IsAssignableFrom(ec.GetType) OrElse assignableFromType.IsAssignableFrom(ec.eType) Then
                cl.Add(ec)
            End If
        Next

        Return cl.ToArray

    End Function

    Public Function HasLayerOverride(lor As ILayerColorOverride) As Boolean
        Return layerOverrides.ContainsKey(lor)
    End Function

    ''' <summary>
    ''' Fills list with enabled commands matching the typed text, in this order: the exact match
    ''' first, then names that start with the text in registry order, then names that contain it,
    ''' sorted by transactor name. Example: "LI" yields LI, then LINE, then POLYLINE. The return
    ''' value is True when at least one command was found.
    ''' </summary>
    Friend Function FindPossibleCommands(text As String, ByRef list As UniqueList(Of ItCommand)) As Boolean
        Dim s As String = text.ToUpper
        Dim s2 As String = s & "*"

        ' These characters are removed from the Like pattern so user text cannot form character
        ' lists, single-character wildcards or digit wildcards.
        Const strng As String = "[]?#!"
        For Each c As Char In strng
            s2 = s2.Replace(c, "")
        Next

        list.Clear()
        Dim l2 As New List(Of ItCommand)

        For Each s1 As String In CommandRegistry.Keys
            If s1 = s Then
                Dim ct As ItCommand = CommandRegistry(s1)
                If ct.Enabled Then
                    If list.Contains(ct) Then list.Remove(ct)
                    ' The exact match is inserted at the front even if a prefix match already
                    ' added it, so it always comes first.
                    list.Insert(0, ct)
                End If

            ElseIf s1 Like s2 Then
                Dim ct As ItCommand = CommandRegistry(s1)
                If ct.Enabled Then
                    If Not list.Contains(ct) Then
                        list.Add(ct)
                    End If
                End If

            ElseIf s1 Like "*" & s2 Then
                Dim ct As ItCommand = CommandRegistry(s1)
                If ct.Enabled AndAlso Not l2.Contains(ct) Then
                    l2.Add(ct)
                End If
            End If
        Next
        l2.Sort(tTransactor.ComparerByName)

        list.AddRange(l2)
        Return list.Count > 0
    End Function

#End Region 'Methods

End Class
