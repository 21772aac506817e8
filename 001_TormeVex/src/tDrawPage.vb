''' <summary>
''' Lets the user place a page entity at a picked location on the "Pages" layer. BeginTransaction
''' creates and opens a pending ePage and puts it on that layer, creating the layer on first use. It
''' then hooks the tracking point's Validated event so the page's Location is kept in step with each
''' validated point. HandleEnteredData closes the page and adds it to the current entity list only
''' when it reports itself valid; otherwise the command fails. EndTransaction runs on every exit
''' path: it unhooks the tracking handler and hands the pending page over as NewEntity before
''' clearing it.
''' </summary>
Public Class tDrawPage

  Inherits tTransactorConstrained
  Implements ItCommand, ItCreator

#Region " Common: "

  ''' <summary>
  ''' Command names this tool answers to, filled in by the constructor and returned through
  ''' Commands.
  ''' </summary>
  Private lCommands As String()

  Private lEnabled As Boolean = True

#End Region

#Region " Creator: "

  ''' <summary>
  ''' Reports the entity classes this creator produces, looked up through the panel by type.
  ''' </summary>
  Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
    Get
      Return New eEntity.cEntity() {Me.CadPanel.GetEntityClass(GetType(eShape.cShape))}
    End Get
  End Property

#End Region

#Region " Properties: "

  ''' <summary>
  ''' Typed view of the base pending entity. Reads go through this cast, while assignments must use
  ''' MyBase.PendingEntity because this shadowing property is read-only.
  ''' </summary>
  Protected Shadows ReadOnly Property PendingEntity() As ePage
    Get
      Return DirectCast(MyBase.PendingEntity, ePage)
    End Get
  End Property

  ''' <summary>
  ''' False stops the cursor from snapping to the page that is being placed.
  ''' </summary>
  Public Overrides ReadOnly Property SnapToPendingEntity() As Boolean
    Get
      Return False
    End Get
  End Property

#End Region

#Region " Methods: "

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)
    ' A locked layer ends the command at once as failed, before any pending entity is made, so
    ' EndTransaction hands Nothing to NewEntity.
    If Me.CadPanel.CurrentLayer.IsLocked Then
      EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
      Exit Sub
    End If

    ' The page is built against the current entity list and left open, so its properties can be
    ' changed during placement.
    MyBase.PendingEntity = New ePage(Me.CadPanel.CurrentEntityList)
    MyBase.PendingEntity.Open()
    MyBase.PendingEntity.Select(False, Nothing)

    ' The tracking point starts at a clone of the cursor's world location.
    Me.TrackingPoint = Me.CadPanel.CursorCP.LocationWCS.Clone

    Dim l As Layer
    ' Reuses the "Pages" layer if the dictionary already has one; otherwise it is created once
    ' with a fixed colour, line width and dot style.
    If Me.CadPanel.LayerDictionary.ContainsKey("Pages") Then
      l = Me.CadPanel.LayerDictionary("Pages")
    Else
      l = New Layer(Me.CadPanel.LayerDictionary, "Pages", Color.FromArgb(255, 128, 128, 255), 0.005F, Layer.DashStyleEnum.Dot, Layer.CompoundLineEnum.Single)
      ' The dictionary and the new layer are opened around the edits and closed again. The layer
      ' is marked no-plot and its alternate colours are copied from its main colours before it is
      ' added.
      Me.CadPanel.LayerDictionary.Open()
      l.Open()
      l.ColorAlternate = l.Color
      l.BackColorAlternate = l.BackColor
      l.IsNoPlot = True
      l.Close()
      Me.CadPanel.LayerDictionary.Add(l)
      Me.CadPanel.LayerDictionary.Close()
    End If
    Me.PendingEntity.Layer = l


    ' Calling the handler once by hand places the page at the starting point right away; after
    ' that the Validated event keeps it in step.
    TrackingPoint_Validated(TrackingPoint, New EventArgs)
    AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

    SetConsolePrompt("Select or enter location: ")
  End Sub

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, returnMessage As String)
    ' Guarded by HasTrackingPoint, so an end that happens before a tracking point exists does not
    ' touch it.
    If Me.HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
    ' The page is passed on as NewEntity whether it was added or not, and only then is the base
    ' pending slot cleared.
    Me.NewEntity = Me.PendingEntity
    MyBase.PendingEntity = Nothing
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Protected Friend Overrides Sub HandleEnteredData()
    Dim returnMessage As String = ""
    Suspend()
    Me.PendingEntity.Close(returnMessage)

    ' Only a page that is valid after Close is deselected and added, inside an open/close of the
    ' entity list. Anything else ends as failed with "canceled.".
    If Me.PendingEntity.IsValid Then
      Me.CadPanel.CurrentEntityList.Open()
      Me.PendingEntity.Deselect()
      Me.CadPanel.CurrentEntityList.Add(Me.PendingEntity)
      Me.CadPanel.CurrentEntityList.Close()
      EndTransaction(TransactorResultEnum.Successful, "page margin extents added.")
    Else
      EndTransaction(TransactorResultEnum.Failed, "canceled.")
    End If
  End Sub

#End Region

#Region " Construction: "

  ''' <summary>
  ''' Registers as "DrawPage", answers to "DrawPage" and "prd", and turns off the tracking line.
  ''' </summary>
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp, "DrawPage")
    Me.lCommands = {"DrawPage", "prd"}
    Me.lStatusMessage = "Draw page margin extents: "
    Me.SuppressTrackingLine = True
  End Sub

#End Region

#Region " Event Handlers: "

  ''' <summary>
  ''' Keeps the page's Location in step with the tracking point through Vector2d.Assign.
  ''' </summary>
  Protected Overridable Sub TrackingPoint_Validated(sender As Object, e As System.EventArgs)
    MainClassLibrary.Vector2d.Assign(Me.TrackingPoint, Me.PendingEntity.Location)
  End Sub

#End Region

#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public ReadOnly Property Category() As Integer Implements ItCommand.Category
    Get
      Return CadPanel.CommandCategoryEnum.Printing
    End Get
  End Property

  Public Overridable ReadOnly Property Commands() As String() Implements ItCommand.Commands
    Get
      Return Me.lCommands
    End Get
  End Property

  ''' <summary>
  ''' Setting Enabled always raises EnabledChanged, even when the value does not change.
  ''' </summary>
  Public Property Enabled() As Boolean Implements ItCommand.Enabled
    Get
      Return Me.lEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public Overridable ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon16_NewDocument
    End Get
  End Property

  Public Overridable ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Draw page margin extents."
    End Get
  End Property

#End Region

End Class
