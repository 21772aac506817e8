''' <summary>
''' Layer commands for a CAD panel, each a class that supplies its typed aliases, category, icon and
''' tip text. Two kinds appear. Classes that inherit tTransactor and implement ItCommand do all
''' their work in BeginTransaction and end at once, except tLayerSetCurrent, which suspends, runs a
''' tGetKeyWord prompt and finishes in its callback. Classes that inherit tEditGeneric or
''' tEditGenericRecursive act on entities from CadPanel.SelectedEntities or from the list passed to
''' OperateOn. Every layer change follows the same order: open CadPanel.LayerDictionary, then Open,
''' set and Close each layer, then close the dictionary and build a counted status message.
''' </summary>
Public Class tLayerNew
    Inherits tTransactor
    Implements ItCommand
    ''' <summary>
    ''' Typed command names, with the full name first and the short alias second. The Commands
    ''' property returns this same array.
    ''' </summary>
    Private lCommands() As String = {"LayerNew", "nla"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            ' Every layer command in this file returns 7; only tMoveToCurrentLayer at the end uses
            ' 6.
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            ' The setter raises EnabledChanged on every assignment, even when the value does not
            ' change, so listeners can get repeated events.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_NewLayer
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Create new layer."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerNew")
        ' Prefix for this command's status text, assigned after the base constructor has run.
        lStatusMessage = "Create new layer: "
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' The base BeginTransaction runs first, so the transaction has started before any layer is
        ' created or made current.
        MyBase.BeginTransaction(e)
        Dim l As Layer
        ' CreateNewLayer is called with True, and the closing message below says that the
        ' layer-editing control is shown. The new layer becomes the current layer right away.
        l = CadPanel.LayerEditor.CreateNewLayer(True)
        CadPanel.CurrentLayer = l
        EndTransaction(TransactorResultEnum.Successful, "control for modifying layers shown.")
    End Sub
    ''' <summary>
    ''' Overrides the base to return True, so this command reports that no undo mark should be
    ''' placed for it.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property
End Class
Public Class tLayerLock
    Inherits tEditGenericRecursive
    Private lCommands() As String = {"LayerLock", "lk"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 7
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon16_Lock
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Lock layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerLock", "Lock layers: ")
    End Sub
    ''' <summary>
    ''' Receives the entities gathered by tEditGenericRecursive. Unlike tLayerOff and tLayerFreeze,
    ''' it ignores sc, so each entity's own Layer is locked even when it was reached inside a nested
    ''' container.
    ''' </summary>
    Protected Overrides Sub OperateOn(ByVal ents As MainClassLibrary.ReadOnlyList(Of eEntity), ByVal sc As SelectionContext, ByRef retMsg As String)
        Dim ll As New List(Of Layer)
        Dim l As Layer
        For Each e As eEntity In ents
            ' Skips duplicate layers and layers that are already locked, so ll holds each layer
            ' that needs locking once, in the order it was first seen.
            If Not ll.Contains(e.Layer) AndAlso Not e.Layer.IsLocked Then ll.Add(e.Layer)
        Next
        ' When nothing needs locking, retMsg keeps whatever value the caller passed in, and the
        ' dictionary is never opened.
        If ll.Count > 0 Then
            retMsg = ""
            ' The dictionary is opened around the whole loop, and each layer is opened and closed
            ' around its own change. Keep this nesting if more properties are set here.
            CadPanel.LayerDictionary.Open()
            For Each l In ll
                l.Open()
                l.IsLocked = True
                l.Close()
                retMsg &= l.Name & ", "
            Next
            CadPanel.LayerDictionary.Close()
            ' Removes the trailing ", " left by the loop. For example, layers A and B give "A, B,
            ' " (6 characters), which becomes "A, B" and then "(2) layers locked: A, B".
            retMsg = retMsg.Substring(0, retMsg.Length - 2)
            ' Chooses the singular or plural wording. The count comes from ll, so duplicates and
            ' already-locked layers are not counted.
            If ll.Count = 1 Then
                retMsg = "(1) layer locked: " & retMsg
            Else
                retMsg = "(" & ll.Count.ToString & ") layers locked: " & retMsg
            End If
        End If
    End Sub
End Class
Public Class tLayerLockAll
    Inherits tTransactor
    Implements ItCommand
    Private lCommands() As String = {"LayerLockAll", "lka"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_LayerLockAll
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Lock all layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerLockAll")
        lStatusMessage = "Lock all layers: "
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' No selection is needed; every layer in the dictionary is locked, whatever its current
        ' state.
        MyBase.BeginTransaction(e)
        With CadPanel.LayerDictionary
            .Open()
            For Each l As Layer In CadPanel.LayerDictionary
                l.Open()
                l.IsLocked = True
                l.Close()
            Next
            .Close()
        End With
        ' Always ends as Successful. An empty dictionary still gives "all layers locked."
        EndTransaction(TransactorResultEnum.Successful, "all layers locked.")
    End Sub
End Class
Public Class tLayerUnlock
    Inherits tEditGeneric
    Private lCommands() As String = {"LayerUnlock", "uk"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 7
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon16_Unlock
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Unlock layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerUnlock", "Unlock layers: ")
    End Sub
    ''' <summary>
    ''' tEditGeneric variant that reads CadPanel.SelectedEntities directly instead of taking a list
    ''' parameter.
    ''' </summary>
    Protected Overrides Sub OperateOnSelected()
        Dim ll As New List(Of Layer), l As Layer
        For Each e As eEntity In CadPanel.SelectedEntities
            ' Already-unlocked layers are not filtered out, so the count includes them. For
            ' example, entities on layers A, A and B give "(2) layers unlocked." even if B was
            ' never locked.
            If Not ll.Contains(e.Layer) Then ll.Add(e.Layer)
        Next
        ' With an empty selection the dictionary is left unopened and the message reads "(0)
        ' layers unlocked."
        If ll.Count > 0 Then
            CadPanel.LayerDictionary.Open()
            For Each l In ll
                l.Open()
                l.IsLocked = False
                l.Close()
            Next
            CadPanel.LayerDictionary.Close()
        End If
        Dim msg
        msg = "(" & ll.Count.ToString & ")"
        If ll.Count = 1 Then
            msg &= " layer"
        Else
            msg &= " layers"
        End If
        msg &= " unlocked."
        ' Ends as Successful in every case, including when no layers were found.
        EndTransaction(TransactorResultEnum.Successful, msg)
    End Sub
End Class
Public Class tLayerUnlockAll
    Inherits tTransactor
    Implements ItCommand
    Private lCommands() As String = {"LayerUnlockAll", "uka"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_LayerUnlockAll
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Unlock all layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerUnlockAll")
        ' Status prefix set after the base constructor, in the same way as the lock-all command.
        lStatusMessage = "Unlock all layers: "
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Mirror of tLayerLockAll: IsLocked is cleared on every layer in the dictionary, with the
        ' same Open/Close nesting.
        With CadPanel.LayerDictionary
            .Open()
            For Each l As Layer In CadPanel.LayerDictionary
                l.Open()
                l.IsLocked = False
                l.Close()
            Next
            .Close()
        End With
        ' Always reports success, whatever the number of layers.
        EndTransaction(TransactorResultEnum.Successful, "all layers unlocked.")
    End Sub
End Class
Public Class tLayerSetCurrent
    Inherits tTransactor
    Implements ItCommand
    Private lCommands() As String = {"LayerSetCurrent", "las"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_SetCurrentLayer
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Set current layer."
        End Get
    End Property
    ''' <summary>
    ''' Prompt object created once in the constructor and reused for every run of this command. Its
    ''' keyword list is refreshed each time BeginTransaction starts.
    ''' </summary>
    Private getLayer As tGetKeyWord
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerSetCurrent")
        lStatusMessage = "Set current layer: "
        getLayer = New tGetKeyWord(cp)
        ' ProcessSelection and SelectSingle let the user either type a layer keyword or pick one
        ' entity. Both paths are handled in GetLayer_TransactionEnded.
        getLayer.ConsolePrompt = "Select layer or pick entity on layer: "
        getLayer.ProcessSelection = True
        getLayer.SelectSingle = True
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Suspends this transaction before the prompt starts, so the prompt's transaction runs
        ' while this one waits. The command only finishes when GetLayer_TransactionEnded calls
        ' EndTransaction.
        Suspend()
        ' Keywords are rebuilt from CadPanel on each run, so layers created since construction can
        ' be chosen.
        getLayer.SetKeyWords(tGetKeyWord.GetLayerKeyWordArgs(CadPanel))
        ' Passes this command as the parent and GetLayer_TransactionEnded as the callback that
        ' receives the prompt's result.
        getLayer.BeginTransaction(New TransactionArgs(Me, AddressOf GetLayer_TransactionEnded, Nothing))
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TormeVex.TransactorResultEnum, ByVal returnMessage As String)
        ' Only forwards to the base implementation. It is kept as an override point for ending
        ' this command.
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Sub GetLayer_TransactionEnded(ByVal a As TransactionArgs)
        ' Maps each prompt outcome to this command's result. A prompt failure is reported to the
        ' user as "no entities selected."
        Select Case a.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Case TransactorResultEnum.Successful
                Dim l As Layer
                ' Decides the result by the runtime type of ReturnValue. A typed keyword gives a
                ' Layer, and a picked entity gives an entity list. The comparison is exact type
                ' equality, so a subclass of Layer would fall to Case Else.
                Select Case getLayer.ReturnValue.GetType
                    Case GetType(Layer)
                        l = getLayer.ReturnValue
                    Case GetType(MainClassLibrary.List(Of eEntity))
                        Dim el As MainClassLibrary.List(Of eEntity)
                        el = getLayer.ReturnValue
                        ' Uses the layer of the first picked entity. SelectSingle was set in the
                        ' constructor, so one entity is expected.
                        l = el(0).Layer
                    Case Else
                        EndTransaction(TransactorResultEnum.Failed, "no layer selected.")
                        ' Leaves right after ending as Failed, so the unassigned l below is never
                        ' used.
                        Exit Sub
                End Select
                ' The chosen layer becomes current no matter what its off, frozen or locked state
                ' is.
                CadPanel.CurrentLayer = l
                EndTransaction(TransactorResultEnum.Successful, "current layer is '" & l.Name & "'.")
        End Select
    End Sub
End Class
Public Class tLayerOff
    Inherits tEditGenericRecursive
    Private lCommands() As String = {"LayerOff", "of"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 7
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon16_LightOff
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Turn layers off."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerOff", "Turn off layers: ")
    End Sub
    ''' <summary>
    ''' Like tLayerLock.OperateOn, but this version tries to find the layer of an entity reached
    ''' through a nested container before turning it off.
    ''' </summary>
    Protected Overrides Sub OperateOn(ByVal ents As MainClassLibrary.ReadOnlyList(Of eEntity), ByVal sc As SelectionContext, ByRef retMsg As String)
        Dim ll As New List(Of Layer)
        Dim l As Layer = Nothing
        ' Interface type used below to test whether an entity's class can resolve nested layers.
        Dim ec As Type = GetType(IcNestedLayer)
        For Each e As eEntity In ents
            l = e.Layer
            ' IsAssignableFrom is true when the EntityClass object implements IcNestedLayer. The
            ' nested lookup runs only when a SelectionContext was also provided; otherwise l stays
            ' as the entity's own Layer.
            If ec.IsAssignableFrom(e.EntityClass.GetType) AndAlso sc IsNot Nothing Then
                ' Calls GetNestedEntLayer with the entity, the context and l to get the layer that
                ' applies inside the nesting.
                DirectCast(e.EntityClass, IcNestedLayer).GetNestedEntLayer(e, sc, l)
            End If
            If Not ll.Contains(l) Then
                If Not e.Layer.IsOff Then ll.Add(l)
            End If
        Next
        ' When no layer qualifies, retMsg keeps the caller's value and the dictionary is not
        ' opened.
        If ll.Count > 0 Then
            retMsg = ""
            CadPanel.LayerDictionary.Open()
            For Each l In ll
                l.Open()
                l.IsOff = True
                l.Close()
                retMsg &= l.Name & ", "
            Next
            CadPanel.LayerDictionary.Close()
            ' Same trimming as in the lock command. For example, a single layer "Walls, " becomes
            ' "Walls", and then "(1) layer turned off: Walls".
            retMsg = retMsg.Substring(0, retMsg.Length - 2)
            If ll.Count = 1 Then
                retMsg = "(1) layer turned off: " & retMsg
            Else
                retMsg = "(" & ll.Count.ToString & ") layers turned off: " & retMsg
            End If
        End If
    End Sub
End Class
Public Class tLayerOn
    Inherits tTransactor
    Implements ItCommand
    Private lCommands() As String = {"LayerOn", "on"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_LayerOn
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Turn on all layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerOn")
        lStatusMessage = "Turn on all layers: "
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Turns on every layer in the dictionary, not just those of selected entities, as the tip
        ' text says.
        With CadPanel.LayerDictionary
            .Open()
            For Each l As Layer In CadPanel.LayerDictionary
                l.Open()
                l.IsOff = False
                l.Close()
            Next
            .Close()
        End With
        ' Always ends as Successful, even with an empty dictionary.
        EndTransaction(TransactorResultEnum.Successful, "all layers turned on.")
    End Sub
End Class
Public Class tLayerFreeze
    Inherits tEditGenericRecursive
    Private lCommands() As String = {"LayerFreeze", "fr"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 7
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon16_Snowflake
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Freeze layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerFreeze", "Freeze layers: ")
    End Sub
    ''' <summary>
    ''' Same layer resolution as tLayerOff. Entities reached through a SelectionContext whose class
    ''' implements IcNestedLayer are frozen on their nested layer.
    ''' </summary>
    Protected Overrides Sub OperateOn(ByVal ents As MainClassLibrary.ReadOnlyList(Of eEntity), ByVal sc As SelectionContext, ByRef retMsg As String)
        Dim l As Layer
        Dim ll As New List(Of Layer)
        Dim ec As Type = GetType(IcNestedLayer)
        For Each e As eEntity In ents
            l = e.Layer
            If ec.IsAssignableFrom(e.EntityClass.GetType) AndAlso sc IsNot Nothing Then
                DirectCast(e.EntityClass, IcNestedLayer).GetNestedEntLayer(e, sc, l)
            End If
            If Not ll.Contains(l) Then
                ' Skips layers that are already frozen and duplicates, so the count covers only
                ' layers that actually change.
                If Not l.IsFrozen Then ll.Add(l)
            End If
        Next
        If ll.Count > 0 Then
            retMsg = ""
            CadPanel.LayerDictionary.Open()
            For Each l In ll
                l.Open()
                l.IsFrozen = True
                l.Close()
                retMsg &= l.Name & ", "
            Next
            CadPanel.LayerDictionary.Close()
            ' Removes the trailing separator. Three layers X, Y and Z give "(3) layers frozen: X,
            ' Y, Z".
            retMsg = retMsg.Substring(0, retMsg.Length - 2)
            If ll.Count = 1 Then
                retMsg = "(1) layer frozen: " & retMsg
            Else
                retMsg = "(" & ll.Count.ToString & ") layers frozen: " & retMsg
            End If
        End If
    End Sub
End Class
Public Class tLayerThaw
    Inherits tTransactor
    Implements ItCommand
    Private lCommands() As String = {"LayerThaw", "th"}
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 7
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Private lEnabled As Boolean = True
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_LayerThaw
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Thaw all layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerThaw")
        lStatusMessage = "Thaw all layers: "
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Clears IsFrozen on every layer in the dictionary, using the same nesting of dictionary
        ' and layer Open and Close calls.
        With CadPanel.LayerDictionary
            .Open()
            For Each l As Layer In CadPanel.LayerDictionary
                l.Open()
                l.IsFrozen = False
                l.Close()
            Next
            .Close()
        End With
        ' Always reports success, whatever the number of layers.
        EndTransaction(TransactorResultEnum.Successful, "all layers thawed.")
    End Sub
End Class
Public Class tLayerIsolate
    Inherits tEditGeneric
    Private lCommands() As String = {"LayerIsolate", "lai"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 7
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_LayerIso
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Isolate layers."
        End Get
    End Property
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "LayerIsolate", "Isolate layers: ")
    End Sub
    ''' <summary>
    ''' Isolates the layers of the selected entities by turning every other layer off.
    ''' </summary>
    Protected Overrides Sub OperateOnSelected()
        Dim ll As New List(Of Layer), l As Layer
        For Each e As eEntity In CadPanel.SelectedEntities
            ' Collects distinct layers from the selection. Unlike the lock command, locked layers
            ' are not skipped.
            If Not ll.Contains(e.Layer) Then ll.Add(e.Layer)
        Next
        If ll.Count > 0 Then
            Dim nXu As Layer = Nothing
            CadPanel.LayerDictionary.Open()
            For Each l In CadPanel.LayerDictionary
                l.Open()
                ' Sets IsOff on every layer in the dictionary. Selected layers get False, so a
                ' selected layer that was off comes back on, and all other layers are turned off.
                l.IsOff = Not ll.Contains(l)
                l.Close()
                ' After each layer is updated, nXu remembers it if it is now on, not frozen and
                ' not locked. Because later matches overwrite earlier ones, nXu ends as the last
                ' such layer in dictionary order.
                If Not l.IsOff AndAlso Not l.IsFrozen AndAlso Not l.IsLocked Then nXu = l
            Next
            CadPanel.LayerDictionary.Close()
            ' The current layer changes only if it was just turned off and some selected layer
            ' qualifies. For example, with A and B selected and C current, C goes off and the
            ' current layer becomes B, provided B is unlocked and not frozen. If no layer
            ' qualifies, the current layer stays as it is even though it is now off.
            If nXu IsNot Nothing AndAlso CadPanel.CurrentLayer.IsOff Then
                CadPanel.CurrentLayer = nXu
            End If
        End If
        Dim msg
        ' The count is the number of selected layers. An empty selection changes nothing and
        ' reports "(0) layers isolated."
        msg = "(" & ll.Count.ToString & ")"
        If ll.Count = 1 Then
            msg &= " layer"
        Else
            msg &= " layers"
        End If
        msg &= " isolated."
        EndTransaction(TransactorResultEnum.Successful, msg)
    End Sub
End Class
Public Class tMoveToCurrentLayer
    Inherits tEditGenericRecursive
    ''' <summary>
    ''' Shared, so all instances use one alias array. The command name given to the base constructor
    ''' differs from the first alias here.
    ''' </summary>
    Private Shared lCommands() As String = {"tMoveToCurrentLayer", "mola"}
    Public Overrides ReadOnly Property Category As Integer
        Get
            ' Category 6, the only command in this file that does not use 7.
            Return 6
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_CopyToCurrentLayer
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Move entities to current layer."
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            ' Returns a delegate to Filter, so only entities that pass
            ' CadPanel.FilterEntityUnlocked are offered for selection.
            Return AddressOf Filter
        End Get
    End Property
    Private Function Filter(ByVal e As eEntity) As Boolean
        Return CadPanel.FilterEntityUnlocked(e)
    End Function
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "MoveToCurrentLayer", "Move entities to current layer: ")
    End Sub
    Protected Overrides Sub OperateOn(ByVal ents As MainClassLibrary.ReadOnlyList(Of eEntity), ByVal sc As SelectionContext, ByRef retMsg As String)
        ' The entity list is opened around the loop, and each entity is opened and closed around
        ' its layer change. This is the entity-level version of the dictionary and layer nesting
        ' used above.
        CadPanel.CurrentEntityList.Open()
        For Each e As eEntity In ents
            e.Open()
            ' Every entity is given the current layer at the time OperateOn runs, even entities
            ' that are already on it.
            e.Layer = CadPanel.CurrentLayer
            e.Close()
        Next
        CadPanel.CurrentEntityList.Close()
        ' Counts every entity passed in, including those already on the current layer. For
        ' example, four entities give "(4) entities moved to current layer."
        retMsg = "(" & ents.Count.ToString & ") entities moved to current layer."
    End Sub
End Class
