' Inserts a steel or wood cross-section entity through a chain of nested sub-transactions: a
' keyword name, then an insertion point, then an angle. Each step suspends this transactor, starts
' a helper transactor and resumes in that helper's TransactionEnded callback, which either starts
' the next step or ends the whole command; a cancelled step ends it as Failed. The entity is
' created once the name is accepted and is previewed by DrawTemp and updated live by the
' PointChanged and AngleChanged handlers until it is added to the current entity list. The two
' subclasses differ only in the name and id they pass: id 0 (steel) or 1 (wood) selects the
' command aliases, provider, icon and tip text.
Imports MainClassLibrary

Public MustInherit Class tCrossSection
   Inherits tTransactor
   Implements ItCommand, ItCreator, ItEditor

#Region "tCrossSection"
   ''' <summary>
   ''' Alignment kept between runs: EndTransaction copies it from the options panel and GetPoint
   ''' applies it to the next panel and cross section, so the user's last choice is reused.
   ''' </summary>
   Private alignment As Mainclasslibrary.Alignment
   ''' <summary>
   ''' Nothing until a name is accepted and again after EndTransaction; DrawTemp draws only while it
   ''' is set.
   ''' </summary>
   Private lCrossSection As eCrossSection
   Private editor As OptionsControl
   ''' <summary>
   ''' Selects the cross-section family (0 steel, 1 wood) and is also used to index CadPanel for the
   ''' name list and the provider.
   ''' </summary>
   Private id As Integer
   Private tGetAngle As tGetAngle
   Private tGetCrossSectionName As tGetKeyWord
   Private tGetPoint As tGetPoint

#Region "ItCreator"
   ''' <summary>
   ''' Reports the single entity class this command creates, looked up through CadPanel.
   ''' </summary>
   Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
      Get
         Return {CadPanel.GetEntityClass(GetType(eCrossSection.cCrossSection))}
      End Get
   End Property

   Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
      MyBase.BeginTransaction(e)

      ' check current layer.
      If CadPanel.CurrentLayer.IsLocked Then
         EndTransaction(TransactorResultEnum.Failed, "failed; current layer is read-only.")
         Return
      End If

      ' An off or frozen layer does not stop the command; the user is offered the chance to unlock
      ' it and make it current, and the name step then starts.
      If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
         Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
      End If

      GetCSName()               ' get cs name.
   End Sub

   ''' <summary>
   ''' Draws the unfinished cross section with the panel's alternate-colour and background settings,
   ''' so it shows from the name step onward while it is being placed.
   ''' </summary>
   Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
      MyBase.DrawTemp(g)
      If lCrossSection IsNot Nothing Then
         eEntity.Draw(lCrossSection, New DrawArgs(lCrossSection.EntityList, g, CadPanel, CadPanel, DrawContextEnum.Normal, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
      End If
   End Sub
#End Region ' ItCreator

#Region "ItEditor"
   Public Function EditorProcessKeyDown(ByVal m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
   End Function

   ''' <summary>
   ''' Reads which setting changed from the sender's Tag, which is set in the OptionsControl
   ''' constructor; only Alignment is handled, and the panel is refreshed here rather than inside
   ''' OptionsControl.
   ''' </summary>
   Private Sub editor_SettingChanged(sender As Object, e As EventArgs)
      If lCrossSection IsNot Nothing Then
         Select Case CType(CType(sender, Control).Tag, OptionsControl.SettingEnum)
            Case OptionsControl.SettingEnum.Alignment
               lCrossSection.Alignment = editor.AlignmentControl1.Alignment
         End Select
         CadPanel.Refresh()
      End If
   End Sub

   ''' <summary>
   ''' Runs on every exit path, including a failure in BeginTransaction before the editor exists,
   ''' hence the null check. The alignment is saved before the panel is disposed so the next
   ''' insertion starts with it.
   ''' </summary>
   Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
      lCrossSection = Nothing
      If editor IsNot Nothing Then
         RemoveHandler editor.SettingChanged, AddressOf editor_SettingChanged
         alignment = editor.AlignmentControl1.Alignment
         editor.Dispose()
         editor = Nothing
      End If

      MyBase.EndTransaction(result, returnMessage)
   End Sub
#End Region

   ''' <summary>
   ''' Suspends this transactor and hands input to the keyword helper; GetCSName_TransactionEnded
   ''' resumes it.
   ''' </summary>
   Private Sub GetCSName()
      Suspend()
      tGetCrossSectionName.BeginTransaction(New TransactionArgs(Me, AddressOf GetCSName_TransactionEnded, Nothing))
   End Sub

   ''' <summary>
   ''' On success, creates and opens a new cross section on the current entity list, names it from
   ''' the keyword, binds the provider chosen by id and places it at the cursor so the preview
   ''' starts there. It is not added to the list yet.
   ''' </summary>
   Private Sub GetCSName_TransactionEnded(ByVal e As TransactionArgs)
      [Resume](False, False)
      Select Case e.Result
         Case TransactorResultEnum.Successful
            lCrossSection = New eCrossSection(CadPanel.CurrentEntityList)
            lCrossSection.Open()
            lCrossSection.CrossSectionName = CStr(tGetCrossSectionName.ReturnValue)
            lCrossSection.CrossSectionProvider = CadPanel(id)
            Vector2d.Assign(CadPanel.CursorCP.LocationWCS, lCrossSection.Location)
            GetPoint()

         Case TransactorResultEnum.Canceled
            ' A cancelled step is reported as Failed with a cancel message; the later steps do the
            ' same.
            EndTransaction(TransactorResultEnum.Failed, "canceled.")

         Case TransactorResultEnum.Failed
            EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)
      End Select
   End Sub

   ''' <summary>
   ''' Hooks PointChanged before starting the point helper so the preview follows it, then shows the
   ''' options panel with the remembered alignment and applies that alignment to the cross section.
   ''' </summary>
   Private Sub GetPoint()
      Suspend()
      AddHandler Me.tGetPoint.PointChanged, AddressOf Point_Changed
      tGetPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing, True))
      editor = New OptionsControl
      editor.AlignmentControl1.Alignment = alignment
      lCrossSection.Alignment = alignment
      editor.Show(CadPanel, Me)
      AddHandler editor.SettingChanged, AddressOf editor_SettingChanged
   End Sub

   ''' <summary>
   ''' The PointChanged handler is removed on every outcome; on success the picked point becomes the
   ''' final location and the angle step starts from it.
   ''' </summary>
   Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)
      [Resume](False, False)
      RemoveHandler Me.tGetPoint.PointChanged, AddressOf Point_Changed
      Select Case e.Result
         Case TransactorResultEnum.Canceled
            EndTransaction(TransactorResultEnum.Failed, "canceled.")

         Case TransactorResultEnum.Failed
            EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

         Case TransactorResultEnum.Successful
            Vector2d.Assign(CType(tGetPoint.ReturnValue, Mainclasslibrary.VectorBase), lCrossSection.Location)
            GetAngle()
      End Select
   End Sub

   ''' <summary>
   ''' The angle is measured around the insertion point, and AngleChanged rotates the preview while
   ''' the helper runs.
   ''' </summary>
   Private Sub GetAngle()
      tGetAngle.BasePoint = lCrossSection.Location

      AddHandler Me.tGetAngle.AngleChanged, AddressOf Angle_Changed

      Suspend()
      tGetAngle.BeginTransaction(New TransactionArgs(Me, AddressOf GetAngle_TransactionEnded, Nothing, True))
   End Sub

   ''' <summary>
   ''' On success the angle is fixed, the cross section is closed and added to the current entity
   ''' list inside an Open/Close pair, and the command ends with a message naming the inserted
   ''' section.
   ''' </summary>
   Private Sub GetAngle_TransactionEnded(ByVal e As TransactionArgs)
      [Resume](False, False)
      RemoveHandler Me.tGetAngle.AngleChanged, AddressOf Angle_Changed
      Select Case e.Result
         Case TransactorResultEnum.Canceled
            EndTransaction(TransactorResultEnum.Failed, "canceled.")

         Case TransactorResultEnum.Failed
            EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

         Case TransactorResultEnum.Successful
            lCrossSection.Angle = tGetAngle.ReturnValue
            lCrossSection.Close("")
            CadPanel.CurrentEntityList.Open()
            CadPanel.CurrentEntityList.Add(lCrossSection)
            CadPanel.CurrentEntityList.Close()
            EndTransaction(TransactorResultEnum.Successful, lCrossSection.CrossSectionName & " inserted.")
      End Select
   End Sub

   ''' <summary>
   ''' Builds the three helper transactors once per command instance; the keyword list is an array
   ''' copied from the provider's names at construction.
   ''' </summary>
   Public Sub New(ByVal cp As CadPanel, ByVal name As String, ByVal id As Integer)
      MyBase.New(cp, name)
      Me.id = id

      '---------- cs name -------------------------------
      tGetCrossSectionName = New tGetKeyWord(cp)
      With tGetCrossSectionName
         .UseAlphaNumericComparer = True
         .UseFilterStartsWith = True
         .ConsolePrompt = "Enter cross section name: "
         .SetKeyWords(CadPanel(id).CrossSectionNames.ToArray, Nothing)
      End With

      ' Ids other than 0 and 1 leave lCommands and the status message unset.
      Select Case id
         Case 0
            lCommands = {name, "stl"
                        }
            lStatusMessage = "Insert steel cross section: "

         Case 1
            lCommands = {name, "wd"
                        }
            lStatusMessage = "Insert wood cross section: "
      End Select

      tGetPoint = New tGetPoint(cp)
      tGetPoint.ConsolePrompt = "Enter insertion point: "

      '---------- angle ---------------------------------
      tGetAngle = New tGetAngle(cp)
      tGetAngle.DefaultValue = 0R
   End Sub

   ''' <summary>
   ''' Copies the helper's current angle into the preview during the angle step; sender is cast to
   ''' the tGetAngle that raised AngleChanged.
   ''' </summary>
   Private Sub Angle_Changed(ByVal sender As Object, ByVal e As EventArgs)
      Dim getAngle As tGetAngle = CType(sender, tGetAngle)
      lCrossSection.Angle = getAngle.ReturnValue
   End Sub

   ''' <summary>
   ''' Copies the sender's coordinates into the preview's location while the point step runs.
   ''' </summary>
   Private Sub Point_Changed(ByVal sender As Object, ByVal e As EventArgs)
      Dim tgetlocation As Mainclasslibrary.Vector2d = CType(sender, Mainclasslibrary.Vector2d)
      Mainclasslibrary.Vector2d.Assign(tgetlocation, lCrossSection.Location)
   End Sub
#End Region

#Region "OptionsControl"
   ''' <summary>
   ''' Options panel shown during the point and angle steps; it holds only the alignment picker.
   ''' </summary>
   Private Class OptionsControl
      Inherits TransctionEditorBase

      Public Event SettingChanged As EventHandler

      Friend WithEvents AlignmentControl1 As Mainclasslibrary.AlignmentControl

      Public Overrides ReadOnly Property ConsolePreProcessKeyMessages As Boolean
         Get
            Return True
         End Get
      End Property

      Private Sub InitializeComponent()
         Me.AlignmentControl1 = New Mainclasslibrary.AlignmentControl()
         Me.SuspendLayout()
         '
         'AlignmentControl1
         '
         Me.AlignmentControl1.Location = New System.Drawing.Point(3, 3)
         Me.AlignmentControl1.MaximumSize = New System.Drawing.Size(44, 44)
         Me.AlignmentControl1.MinimumSize = New System.Drawing.Size(44, 44)
         Me.AlignmentControl1.Name = "AlignmentControl1"
         Me.AlignmentControl1.Size = New System.Drawing.Size(44, 44)
         Me.AlignmentControl1.TabIndex = 0
         '
         'UserControl1
         '
         Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
         Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
         Me.Controls.Add(Me.AlignmentControl1)
         Me.Name = "UserControl1"
         Me.Size = New System.Drawing.Size(52, 51)
         Me.ResumeLayout(False)

      End Sub
      Public Sub New()
         InitializeComponent()
         ' The Tag lets editor_SettingChanged tell which setting raised the event.
         Me.AlignmentControl1.Tag = SettingEnum.Alignment
      End Sub

      ''' <summary>
      ''' Forwards alignment changes with the original sender so that its Tag reaches
      ''' editor_SettingChanged.
      ''' </summary>
      Private Sub Misc_Changed(sender As Object, e As EventArgs) Handles AlignmentControl1.AlignmentChanged

         ' don't do CadPanel.Refresh() here. It will destroy some key events.
         RaiseEvent SettingChanged(sender, e)
      End Sub

      Friend Enum SettingEnum
         Alignment
      End Enum
   End Class
#End Region ' OptionsControl

#Region "ItCommand"
   Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

   Public ReadOnly Property Category As Integer Implements ItCommand.Category
      Get
         Return 5
      End Get
   End Property

   Private lCommands As String()

   Public ReadOnly Property Commands As String() Implements ItCommand.Commands
      Get
         Return lCommands
      End Get
   End Property

   Private lEnabled As Boolean = True

   ''' <summary>
   ''' Setting raises EnabledChanged every time, even when the value is unchanged.
   ''' </summary>
   Public Property Enabled As Boolean Implements ItCommand.Enabled
      Get
         Return lEnabled
      End Get
      Set(ByVal value As Boolean)
         lEnabled = value
         RaiseEvent EnabledChanged(Me, New EventArgs)
      End Set
   End Property

   ''' <summary>
   ''' The icon and the tip text follow id; any other id yields Nothing or an empty string.
   ''' </summary>
   Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
      Get
         Select Case id
            Case 0
               Return My.Resources.Icon_CrossSectionAISC
            Case 1
               Return My.Resources.Icon_CrossSectionWood
            Case Else
               Return Nothing
         End Select
      End Get
   End Property

   Public ReadOnly Property TipText As String Implements ItCommand.TipText
      Get
         Select Case id
            Case 0
               Return "Insert steel cross section."
            Case 1
               Return "Insert wood cross section."
            Case Else
               Return ""
         End Select
      End Get
   End Property
#End Region

End Class

#Region "Prpperty-Based"
''' <summary>
''' Steel variant: id 0 gives the "stl" alias, the steel provider and the steel icon.
''' </summary>
Public Class tCrossSectionSteel
   Inherits tCrossSection

   Public Sub New(ByVal cp As CadPanel)
      MyBase.New(cp, "CrossSectionAISC", 0)
   End Sub
End Class

''' <summary>
''' Wood variant: id 1 gives the "wd" alias, the wood provider and the wood icon.
''' </summary>
Public Class tCrossSectionWood
   Inherits tCrossSection

   Public Sub New(ByVal cp As CadPanel)
      MyBase.New(cp, "CrossSectionWood", 1)
   End Sub
End Class
#End Region
