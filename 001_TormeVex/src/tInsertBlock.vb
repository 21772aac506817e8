' Three block commands, each a transactor that chains prompt transactors. Each step calls Suspend
' and starts a prompt with a callback, and every callback calls Resume before branching on the
' result. tDefineBlock collects unlocked, block-eligible entities, a name, an optional redefine
' confirmation and an insertion point. It then moves the selection into a new or redefined
' BlockDefinition and puts one block reference in its place. tInsertBlock takes a definition, then
' a point, a scale and an angle, and updates a preview reference that DrawTemp draws. tChangeBlock
' assigns one definition to the selected editable block references.
Imports MainClassLibrary

Public Class tDefineBlock
    Inherits tTransactor
    Implements ItCommand

    ''' <summary>
    ''' The final name used to build the block. GetName also offers it as the default for the name
    ''' prompt on the next run.
    ''' </summary>
    Private blockName As String
    ''' <summary>
    ''' True only when the entities were picked through the selector during this run, so
    ''' EndTransaction deselects them. A preselection is left selected.
    ''' </summary>
    Private hasPostSelected As Boolean
    ''' <summary>
    ''' Reset to False on every accepted name and set True only after a Yes to the redefine prompt.
    ''' GetPoint_TransactionEnded reads it to choose between redefining and adding.
    ''' </summary>
    Private overwrite As Boolean
    Private tGetName As tGetText
    Private tGetOverwrite As tGetKeyWord
    Private tGetPoint As tGetPoint

    ''' <summary>
    ''' Holds an existing name while the redefine question is pending. It is copied into blockName
    ''' only after a Yes, so a No leaves blockName unchanged.
    ''' </summary>
    Private lTempName As String

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)
        ' Drops locked and non-block-eligible entities from the preselection before counting it. A
        ' preselection that is entirely ineligible therefore falls through to interactive
        ' selection.
        cadpanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterEntities), False)
        ' With nothing left selected, the selector runs with the same filter and
        ' Selector_TransactionEnded continues the command.
        If cadpanel.SelectedEntityCount = 0 Then
            Suspend()
            With cadpanel.Selector
                .EntityFilter = New EntityFilter(AddressOf FilterEntities)
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            hasPostSelected = False
            GetName()
        End If

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        ' Only what this command had the user select is deselected. This runs for every result,
        ' before the base ends the transaction.
        If hasPostSelected Then cadpanel.DeselectEntities(True)

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Private Function FilterEntities(ByVal e As eEntity) As Boolean

        ' Locked entities and entities whose class disallows blocks are excluded.
        If e.IsLocked Then Return False
        If Not e.EntityClass.AllowAddToBlock Then Return False
        Return True

    End Function

    Private Sub GetOverwrite_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful
                ' Only a Yes proceeds to the insertion point; any other successful answer ends as
                ' canceled.
                If tGetOverwrite.ReturnValue = Windows.Forms.DialogResult.Yes Then
                    overwrite = True
                    Suspend()
                    tGetPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing))
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If

        End Select

    End Sub

    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful
                Dim s As String

                ' A confirmed redefinition takes the name held in lTempName.
                If overwrite Then blockName = lTempName

                ' The new definition is built against the panel's block dictionary, but it is
                ' added to the dictionary only in the non-redefine branch below.
                Dim block As New BlockDefinition(cadpanel.BlockDictionary, blockName)
                Dim eb As eBlockReference
                Dim errMsg As String = ""

                ' The entity list and the block are both opened before adding. On failure both are
                ' closed in reverse order and nothing is removed from the drawing.
                cadpanel.CurrentEntityList.Open()
                block.Open()

                ' The insertion point is passed as the block's base, and the same point becomes
                ' the new reference's translation below.
                If Not block.AddEntities(cadpanel.SelectedEntities, tGetPoint.ReturnValue, errMsg) Then
                    block.Close()
                    cadpanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Failed, "block, " & blockName & ", not defined: " & errMsg & ".")
                    Exit Sub
                End If

                block.Close()

                cadpanel.BlockDictionary.Open()

                ' On redefinition the freshly built entities go into the stored definition. The
                ' code then continues with that stored object, so the new reference uses the
                ' definition already kept under that name.
                If overwrite Then
                    Dim existing As BlockDefinition = cadpanel.BlockDictionary(blockName)
                    existing.ReplaceEntities(block)
                    block = existing
                    s = ", redefined."
                Else
                    cadpanel.BlockDictionary.Add(block)
                    s = ", defined."
                End If

                ' The source entities leave the drawing only after they were added to the block,
                ' while the entity list is still open.
                cadpanel.CurrentEntityList.RemoveRange(cadpanel.SelectedEntities)

                cadpanel.BlockDictionary.Close()

                ' The reference is given its definition and translation and closed before it is
                ' added to the still open entity list.
                eb = New eBlockReference(cadpanel.CurrentEntityList)
                eb.Open()
                eb.BlockDefinition = block
                Vector2d.Assign(tGetPoint.ReturnValue, eb.Transform.TranslationVector)

                eb.Close()
                cadpanel.CurrentEntityList.Add(eb)


                cadpanel.CurrentEntityList.Close()

                EndTransaction(TransactorResultEnum.Successful, "block, " & blockName & s)

        End Select

    End Sub

    ''' <summary>
    ''' Shows the name prompt with the previous blockName as its default. It is reached both from
    ''' BeginTransaction and from Selector_TransactionEnded.
    ''' </summary>
    Private Sub GetName()

        tGetName.DefaultValue = blockName

        Suspend()
        tGetName.BeginTransaction(New TransactionArgs(Me, AddressOf GetName_TransactionEnded, Nothing))

    End Sub

    Private Sub GetName_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Failed, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful

                overwrite = False

                'Check if block name already exists:

                If cadpanel.BlockDictionary.ContainsKey(tGetName.ReturnValue) Then

                    lTempName = tGetName.ReturnValue
                    tGetOverwrite.ConsolePrompt = "Block, " & tGetName.ReturnValue & ", already exists; redefine it? "
                    Suspend()
                    tGetOverwrite.BeginTransaction(New TransactionArgs(Me, AddressOf GetOverwrite_TransactionEnded, Nothing))

                Else

                    blockName = tGetName.ReturnValue
                    Suspend()
                    tGetPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing))

                End If

        End Select

    End Sub

#Region "Constructors"

    ''' <summary>
    ''' Builds the three prompts once, and every run reuses them. The keyword prompt gets Yes/No
    ''' choices from MessageBoxButtons.YesNo, which match the DialogResult.Yes test in
    ''' GetOverwrite_TransactionEnded.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "DefineBlock")

        tGetName = New tGetText(cp)
        tGetName.ConsolePrompt = "Enter block name: "

        tGetOverwrite = New tGetKeyWord(cp)
        tGetOverwrite.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))

        tGetPoint = New tGetPoint(cp)
        tGetPoint.ConsolePrompt = "Enter insertion point: "

        lStatusMessage = "Define new block: "

    End Sub

#End Region

    ''' <summary>
    ''' An empty selection ends as failed. Otherwise the picked entities are marked for deselection
    ''' at the end and the name prompt follows.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)

        Dim s As tSelector = CType(e.Transactor, tSelector)
        If cadpanel.SelectedEntityCount = 0 Then
            [Resume](False, False)
            EndTransaction(TransactorResultEnum.Failed, "no entities selected.")
        Else
            hasPostSelected = True
            [Resume](True, False)
            GetName()
        End If

    End Sub

#Region "ItCommand Implementation"

    Private lCommands() As String = {"DefineBlock", "b"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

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
            Return My.Resources.Icon_DefBlock
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Define Block"
        End Get
    End Property

#End Region

End Class 'tDefineBlock

Public Class tInsertBlock
    Inherits tTransactor
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' The reference being built. It stays open from InitBlockDef until GetAngle_TransactionEnded
    ''' closes it. EndTransaction clears it so DrawTemp stops drawing the preview.
    ''' </summary>
    Private lBlock As eBlockReference
    Private lGetAngle As tGetAngle
    Private lGetDef As tGetKeyWord
    Private lGetPoint As tGetPoint
    Private lGetScale As tGetDistance
    Private lNewBlockName As String

    ''' <summary>
    ''' When set before BeginTransaction, the definition prompt is skipped and this definition is
    ''' used. Nothing in the class clears it after a run.
    ''' </summary>
    Private lPreSelectedDefinition As BlockDefinition
    Public Property PreSelectedDefinition As BlockDefinition
        Get
            Return lPreSelectedDefinition
        End Get
        Set(value As BlockDefinition)
            lPreSelectedDefinition = value
        End Set
    End Property

    ''' <summary>
    ''' Reports the block reference class, looked up through the panel, as the one entity kind this
    ''' creator makes.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {cadpanel.GetEntityClass(GetType(eBlockReference.cBlockReference))}
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' Both checks run before any prompt. An empty block dictionary or a locked current layer
        ' ends the command as failed.
        If cadpanel.BlockDictionary.Count = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no blocks defined.")
            Exit Sub
        End If

        If cadpanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "failed; current layer is read-only.")
            Exit Sub
        End If

        If PreSelectedDefinition Is Nothing Then
            GetDef()
        Else
            InitBlockDef(lPreSelectedDefinition)
        End If

    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)

        MyBase.DrawTemp(g)

        ' The preview is drawn through the normal draw call with the panel's alternate-colour
        ' setting and back colour, so it looks like a placed reference while point, scale and
        ' angle are chosen.
        If lBlock IsNot Nothing Then eEntity.Draw(lBlock, New DrawArgs(lBlock.EntityList, g, cadpanel, cadpanel, DrawContextEnum.Normal, cadpanel.DisplayAlternateColors, cadpanel.BackColor))

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        ' Cleared for every result before the base ends the transaction, so no preview is left
        ' behind.
        lBlock = Nothing
        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Private Sub GetDef()

        Suspend()
        ' The keyword list is rebuilt from the panel on each run, so definitions added since the
        ' last run are offered.
        Dim kws As New tGetKeyWord.KeyWordCollection
        tGetKeyWord.GetBlockDefKeyWordArgs(cadpanel, kws)
        lGetDef.SetKeyWords(kws)
        lGetDef.BeginTransaction(New TransactionArgs(Me, AddressOf GetDef_TransactionEnded, Nothing))

    End Sub

    Private Sub GetDef_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)

        Select Case e.Result

            Case TransactorResultEnum.Successful
                InitBlockDef(lGetDef.ReturnValue)

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Failed, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

        End Select

    End Sub

    Private Sub GetPoint()

        Suspend()
        ' The handler is attached only for this prompt and removed in the callback, so
        ' PointChanged moves the preview only during this step.
        AddHandler lGetPoint.PointChanged, AddressOf Point_Changed
        lGetPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing, True))

    End Sub

    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)
        RemoveHandler lGetPoint.PointChanged, AddressOf Point_Changed

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Failed, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful

                ' The accepted point replaces whatever the last PointChanged set.
                Vector2d.Assign(lGetPoint.ReturnValue, lBlock.Transform.TranslationVector)

                GetScale()

        End Select

    End Sub

    Private Sub GetScale()

        ' The scale and angle prompts both take the insertion point, held in the reference's
        ' translation, as their base point.
        lGetScale.BasePoint = lBlock.Transform.TranslationVector
        Suspend()
        AddHandler lGetScale.DistanceChanged, AddressOf Scale_Changed
        lGetScale.BeginTransaction(New TransactionArgs(Me, AddressOf GetScale_TransactionEnded, Nothing, True))

    End Sub

    Private Sub GetScale_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)
        RemoveHandler lGetScale.DistanceChanged, AddressOf Scale_Changed

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Failed, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful
                lBlock.Transform.Scale = lGetScale.ReturnValue
                GetAngle()

        End Select

    End Sub

    Private Sub GetAngle()

        lGetAngle.BasePoint = lBlock.Transform.TranslationVector
        AddHandler lGetAngle.AngleChanged, AddressOf Angle_Changed
        Suspend()
        lGetAngle.BeginTransaction(New TransactionArgs(Me, AddressOf GetAngle_TransactionEnded, Nothing, True))

    End Sub

    Private Sub GetAngle_TransactionEnded(ByVal e As TransactionArgs)

        [Resume](False, False)
        RemoveHandler lGetAngle.AngleChanged, AddressOf Angle_Changed

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Failed, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

            Case TransactorResultEnum.Successful
                lBlock.Transform.Angle = lGetAngle.ReturnValue
                Dim s As String = ""
                ' Close reports failure through s. Only a successful close adds the reference to
                ' the drawing, between an Open and a Close of the entity list.
                If lBlock.Close(s) Then
                    cadpanel.CurrentEntityList.Open()
                    cadpanel.CurrentEntityList.Add(lBlock)
                    cadpanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, lBlock.BlockDefinition.Name & " inserted.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "Failed: " & s)
                End If

        End Select

    End Sub

    Private Sub InitBlockDef(ByVal bd As BlockDefinition)

        ' A fresh reference is made on each run. It is tied to the current entity list but added
        ' only at the end, and its translation starts at the cursor so the preview appears there
        ' at once.
        lBlock = New eBlockReference(cadpanel.CurrentEntityList)
        lBlock.Open()
        lBlock.BlockDefinition = bd
        Vector2d.Assign(cadpanel.CursorCP.LocationWCS, lBlock.Transform.TranslationVector)
        GetPoint()

    End Sub

#Region "Constructors"

    ''' <summary>
    ''' Scale defaults to 1 and angle to 0, so accepting both defaults inserts the block at its
    ''' defined size and orientation.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "InsertBlock")

        lStatusMessage = "Insert Block: "

        lGetDef = New tGetKeyWord(cp)
        lGetDef.ConsolePrompt = "Enter block name: "

        lGetPoint = New tGetPoint(cp)
        lGetPoint.ConsolePrompt = "Enter insertion point: "

        lGetScale = New tGetDistance(cp)
        lGetScale.FirstPrompt = "Enter scale or first point: "
        lGetScale.NextPrompt = "Enter scale or next point: "
        lGetScale.DefaultValue = 1.0#

        lGetAngle = New tGetAngle(cp)
        lGetAngle.DefaultValue = 0.0#

    End Sub

#End Region

    ''' <summary>
    ''' Rotates the preview to the angle prompt's current value while the user moves the cursor.
    ''' </summary>
    Private Sub Angle_Changed(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ta As tGetAngle = sender
        lBlock.Transform.Angle = ta.ReturnValue

    End Sub

    Private Sub Point_Changed(ByVal sender As Object, ByVal e As System.EventArgs)

        Vector2d.Assign(CType(sender, Vector2d), lBlock.Transform.TranslationVector)

    End Sub

    Private Sub Scale_Changed(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ts As tGetDistance = sender
        ' Zero or negative values are ignored, so the preview keeps its last positive scale. For
        ' example, a distance of 0 with the cursor on the base point leaves a previous scale of
        ' 2.5 in place.
        If ts.ReturnValue > 0 Then
            lBlock.Transform.Scale = ts.ReturnValue
        End If

    End Sub

#Region "ItCommand Implementation"

    Private lCommands() As String = {"InsertBlock", "i"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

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
            Return My.Resources.Icon_InsBlock
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Insert block"
        End Get
    End Property

#End Region

End Class 'tInsertBlock

''' <summary>
''' Assigns one block definition to all selected unlocked block references. The definition is chosen
''' by name or by picking a reference that already uses it.
''' </summary>
Public Class tChangeBlock
    Inherits tTransactor
    Implements ItCommand

#Region "Private Data"

    Private getBlockDef As tGetKeyWord

#End Region

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' The preselection is narrowed to unlocked block references before it is counted, so one
        ' with none of these falls through to interactive selection.
        cadpanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterEditableBlocksRefs), False)

        'Are there selected entities?
        If cadpanel.SelectedEntityCount = 0 Then
            'No, wait for entity selection:
            Suspend()
            With cadpanel.Selector
                .EntityFilter = New EntityFilter(AddressOf FilterEditableBlocksRefs)
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            'Yes, Initiate get def:
            InitGetDef()
        End If

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    ''' <summary>
    ''' Used only for the pick inside the definition prompt. Locked references may therefore serve
    ''' as the source of a definition, while targets must be unlocked.
    ''' </summary>
    Private Function FilterBlocksRefs(ByVal e As eEntity) As Boolean
        If Not GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
            Return False
        End If
        Return True
    End Function

    Private Function FilterEditableBlocksRefs(ByVal e As eEntity) As Boolean
        If Not GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
            Return False
        End If
        If e.IsLocked Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Builds the same definition keywords as tInsertBlock. Because selection processing is enabled
    ''' in the constructor, a picked entity can also answer the prompt.
    ''' </summary>
    Private Sub InitGetDef()

        Suspend()
        Dim kws As New tGetKeyWord.KeyWordCollection
        tGetKeyWord.GetBlockDefKeyWordArgs(cadpanel, kws)
        getBlockDef.SetKeyWords(kws)
        getBlockDef.BeginTransaction(New TransactionArgs(Me, AddressOf GetLayer_TransactionEnded, Nothing))

    End Sub

    Private Sub GetLayer_TransactionEnded(ByVal a As TransactionArgs)

        [Resume](False, False)
        Dim returnBlockDef As BlockDefinition
        Select Case a.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")

            Case TransactorResultEnum.Successful
                ' The answer's runtime type shows its origin. A BlockDefinition came from a
                ' keyword. A list of entities came from a pick, and the first entity's definition
                ' is used. Any other type ends as failed.
                Select Case getBlockDef.ReturnValue.GetType
                    Case GetType(BlockDefinition) 'From tGetBlock
                        returnBlockDef = CType(getBlockDef.ReturnValue, BlockDefinition)

                    Case GetType(List(Of eEntity)) 'From Selection
                        Dim ents As ReadOnlyList(Of eEntity) = getBlockDef.ReturnValue
                        ' SelectSingle and FilterBlocksRefs make the first picked entity a block
                        ' reference.
                        Dim eb As eBlockReference = ents(0)
                        returnBlockDef = eb.BlockDefinition
                    Case Else
                        EndTransaction(TransactorResultEnum.Failed, "no block definition selected.")
                        Exit Sub
                End Select

                cadpanel.CurrentEntityList.Open()

                ' Every selected entity is cast to eBlockReference, relying on the filtering done
                ' at the start. Each one is opened, given the definition and closed while the
                ' entity list is open.
                For Each eb As eBlockReference In cadpanel.SelectedEntities
                    eb.Open()
                    eb.BlockDefinition = returnBlockDef
                    eb.Close()
                Next

                cadpanel.CurrentEntityList.Close()

                EndTransaction(TransactorResultEnum.Successful, "successful")

        End Select


    End Sub

#Region "Constructors"
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "ChangeBlock")

        lStatusMessage = "Change entity block definition: "
        getBlockDef = New tGetKeyWord(cp)
        getBlockDef.ConsolePrompt = "Select block definition or pick " & _
                                    "entity with block definition: "
        ' Together these let the prompt accept one picked entity, limited to block references of
        ' any lock state.
        getBlockDef.ProcessSelection = True
        getBlockDef.SelectSingle = True
        getBlockDef.SelectionFilter = New EntityFilter(AddressOf FilterBlocksRefs)

    End Sub
#End Region

    ''' <summary>
    ''' Resumes before checking the count. An empty selection ends as failed; otherwise the command
    ''' moves on to the definition prompt.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)

        Dim s As tSelector = CType(e.Transactor, tSelector)
        [Resume](False, False)
        If cadpanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            InitGetDef()
        End If

    End Sub

#Region "ItCommand Implementation"

    Private lCommands() As String = {"ChangeBlock", "chb"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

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
            Return My.Resources.Icon_InsBlock
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Change entity block definition."
        End Get
    End Property

#End Region

End Class 'tChangeBlock 
