Imports MainClassLibrary

''' <summary>
''' Copies the selected entities to the clipboard with base point (0,0), so PasteClip places them
''' relative to the drawing origin. The Base variants ask for the base point first; the Cut
''' variants then erase the copied entities, which leaves an undo mark.
''' </summary>
Public Class tCopyClip
    Inherits tEditGeneric

    ''' <summary>
    ''' Set only by the variant constructor when askBasePoint is True; OperateOnSelected branches on
    ''' whether it exists.
    ''' </summary>
    Protected getBasePoint As tGetPoint
    ''' <summary>
    ''' Decides three things: whether entities are erased after copying, whether an undo mark is
    ''' left and whether locked entities are filtered out.
    ''' </summary>
    Protected isCut As Boolean
    ''' <summary>
    ''' Protected so each variant's constructor can replace the commands; only CopyClip and CutClip
    ''' bind a Control key.
    ''' </summary>
    Protected lCommands() As String = {"CopyClip", "Control+c"}

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CopyClip", "Copy entities to clipboard: ")
    End Sub

    ''' <summary>
    ''' Flags per variant: tCopyClipBase passes (False, True), tCutClip (True, False) and
    ''' tCutClipBase (True, True).
    ''' </summary>
    Protected Sub New(ByVal cp As CadPanel, ByVal name As String, ByVal statusMessage As String, ByVal isCut As Boolean, ByVal askBasePoint As Boolean)
        MyBase.New(cp, name, statusMessage)
        Me.isCut = isCut
        If askBasePoint Then
            getBasePoint = New tGetPoint(cp)
            getBasePoint.ConsolePrompt = "Pick base point: "
        End If
    End Sub

    Protected Overrides Sub OperateOnSelected()

        If getBasePoint Is Nothing Then
            ' Without a base point prompt the clipboard is written at once, with the origin as
            ' base.
            WriteToClipboard(New Vector2d)
        Else
            ' The command continues in GetBasePoint_TransactionEnded, which resumes it and writes
            ' or cancels.
            getBasePoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetBasePoint_TransactionEnded, Nothing))
        End If

    End Sub

    Private Sub GetBasePoint_TransactionEnded(ByVal e As TransactionArgs)

        ' Resumed before anything else so the EndTransaction calls below act on this command
        ' again.
        [Resume](False, False)
        If e.Result = TransactorResultEnum.Successful Then
            WriteToClipboard(getBasePoint.ReturnValue)
        Else
            ' Any result other than Successful, failure included, ends this command as Canceled.
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If

    End Sub

    Private Sub WriteToClipboard(ByVal basePoint As Vector2d)

        Dim msg As String = ""
        ' For a copy this is the count reported; a cut replaces it with what RemoveRange returns.
        Dim numEnts As Integer = CadPanel.SelectedEntityCount

        ' On failure nothing is erased, even for a cut, and the reason the call put in msg is
        ' appended to the message.
        If Not CadPanel.WriteSelectedToClipboard(CadPanel, basePoint, msg) Then
            EndTransaction(TransactorResultEnum.Failed, "failed; " & msg)
            Exit Sub
        End If

        If isCut Then
            CadPanel.CurrentEntityList.Open()
            ' The clipboard is written before removal, so a cut only erases entities that were
            ' copied successfully.
            numEnts = CadPanel.CurrentEntityList.RemoveRange(CadPanel.SelectedEntities)
            CadPanel.CurrentEntityList.Close()
            EndTransaction(TransactorResultEnum.Successful, "(" & numEnts.ToString & ") entities cut to clipboard.")
        Else
            EndTransaction(TransactorResultEnum.Successful, "(" & numEnts.ToString & ") entities copied to clipboard.")
        End If

    End Sub

    ''' <summary>
    ''' A copy changes no entities, so only a cut leaves an undo mark.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return Not isCut
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            ' A cut takes only unlocked entities, since it erases them; a copy sets no filter of
            ' its own.
            If isCut Then Return AddressOf CadPanel.FilterEntityUnlocked
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_CopyClip
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Copy entities to the clipboard."
        End Get
    End Property

End Class

''' <summary>
''' Copy variant that asks for a base point and keeps the entities.
''' </summary>
Public Class tCopyClipBase
    Inherits tCopyClip

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CopyClipBase", "Copy entities to clipboard with base point: ", False, True)
        ' Replaces the inherited list, so this variant has no Control shortcut.
        lCommands = {"CopyClipBase"}
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_CopyClipWithPoint
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Copy entities to the clipboard with a base point."
        End Get
    End Property

End Class

''' <summary>
''' Cut variant with the origin as base point.
''' </summary>
Public Class tCutClip
    Inherits tCopyClip

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CutClip", "Cut entities to clipboard: ", True, False)
        ' Takes over the Control+x shortcut alongside its own name.
        lCommands = {"CutClip", "Control+x"}
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_CutClip
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Cut entities to the clipboard."
        End Get
    End Property

End Class

''' <summary>
''' Cut variant that asks for a base point before erasing.
''' </summary>
Public Class tCutClipBase
    Inherits tCopyClip

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CutClipBase", "Cut entities to clipboard with base point: ", True, True)
        lCommands = {"CutClipBase"}
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_CutClipWithPoint
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Cut entities to the clipboard with a base point."
        End Get
    End Property

End Class
