' Lets the user manage the CAD document's text style dictionary through a list box of styles, a
' property editor bound to the list's selection, and buttons to create, delete, copy, paste, apply
' and make a style current. Handlers on the panel, the dictionary and the property editor are
' wired in OnParentChanged, so the list follows the document only while the editor has a parent.
' Every change to the dictionary or its styles made here is bracketed by Open and Close calls and
' followed by an undo mark. The ignoreTextStyleDictIO flag is set while a property edit or an
' apply-style transaction is running. While it is set, the dictionary and selection handlers stand
' aside until the matching end handler clears it.
Imports MainClassLibrary
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports Microsoft.Win32


Partial Public Class TextStyleEditor
  Inherits EditorBase

#Region " Component Designer generated code "

  ''' <summary>
  ''' Builds only the designer layout; without a CadPanel no property controls, context menu or draw
  ''' handler are created.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

  Friend Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' The draw handler is created here but attached to lbTextStyles only in OnParentChanged.
    textStyleDrawItemHandler = New TextStyleDrawItemHandler(CadPanel)

    lblActiveTextStyle.Text = "Current text style: " & CadPanel.CurrentTextStyle.Name

    ' The third argument of each control names the TextStyle property it binds to, so FontHeight
    ' is shown in the panel's length units while FontHeightInPoints is a plain number formatted
    ' 0.00.
    Dim propertyList As New MainClassLibrary.List(Of PropertyEditor.Control)(New PropertyEditor.Control() {})
    propertyList.Add(New NameTextBox(propertyEditor, "Name", "Name", "Enter name.", False, Nothing, Nothing, Nothing), False)
    propertyList.Add(New PropertyEditor.FontFamilyPicker(propertyEditor, "Font", "FontFamily", "Select font.", False, Nothing, Nothing, Nothing), False)
    propertyList.Add(New PropertyEditor.CheckBox(propertyEditor, "Font is substituted", "IsFontSubstituted", "Indicates whether the font is on this system or if the default font had to be used instead.", True, Nothing, Nothing, Nothing, Nothing, Nothing), False)
    propertyList.Add(New NumericTextBoxWithUnits(cp, propertyEditor, "Height on paper", "FontHeight", "0.000", CadPanel.UnitsEnum.Length, "Enter font height on paper.", False, Nothing, Nothing, Nothing), False)
    propertyList.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Height on paper (pt)", "FontHeightInPoints", "Enter font height on paper in points.", False, Nothing, Nothing, Nothing, "0.00", Nothing), False)
    propertyList.Add(New PropertyEditor.FontStylePicker(propertyEditor, "Style", "FontStyle", "Select font style.", False, Nothing, Nothing, Nothing), False)
    propertyEditor.AddControlRange(propertyList)
    propertyEditor.AddDataViewButton()

    'Add list box navigation menu
    Dim textStyleContextMenuStrip As New ContextMenuStrip

    ' Names and tags are parallel arrays read with the same index, so a new entry needs both, and
    ' its tag must also be handled in lbTextStyles_MenuItemClicked.
    Dim textStyleMenuItemNames() As String = {"Sort by name"}
    Dim textStyleMenuItemTags() As String = {"SortName"}

    lbTextStyles.ContextMenuStrip = textStyleContextMenuStrip
    For i As Integer = 0 To textStyleMenuItemNames.Length - 1
      Dim mi As New ToolStripMenuItem(textStyleMenuItemNames(i))
      mi.Tag = textStyleMenuItemTags(i)
      Select Case mi.Tag
        Case "SortName"
          mi.Image = My.Resources.Icon16_SortAscending
      End Select
      AddHandler mi.Click, AddressOf Me.lbTextStyles_MenuItemClicked
      textStyleContextMenuStrip.Items.Add(mi)
    Next i

  End Sub

#End Region

  ''' <summary>
  ''' Dispatches on the Tag set in the constructor; the sort is applied to the dictionary that
  ''' serves as the list box's data source.
  ''' </summary>
  Private Sub lbTextStyles_MenuItemClicked(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim mi As ToolStripMenuItem = sender
    Select Case mi.Tag
      Case "SortName"
        CadPanel.TextStyleDictionary.Sort("Name")
    End Select
  End Sub

  ''' <summary>
  ''' Panel and editor handlers are attached only while the editor has a parent.
  ''' </summary>
  Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
    ' Teardown runs only if a panel was supplied, because every handler removed here hangs off
    ' CadPanel or its dictionary.
    If Parent Is Nothing AndAlso CadPanel IsNot Nothing Then
      lbTextStyles.DataSource = Nothing
      RemoveHandler lbTextStyles.DrawItem, AddressOf textStyleDrawItemHandler.DrawItem
      RemoveHandler lbTextStyles.MeasureItem, AddressOf textStyleDrawItemHandler.MeasureItem
      RemoveHandler CadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
      RemoveHandler CadPanel.TextStyleDictionary.Closed, AddressOf CadPanel_TextStyleDictionaryClosed
      RemoveHandler CadPanel.TextStyleDictionary.Opened, AddressOf CadPanel_TextStyleDictionaryOpened
      RemoveHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
      RemoveHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
      RemoveHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
    ElseIf Parent IsNot Nothing Then
      AddHandler lbTextStyles.DrawItem, AddressOf textStyleDrawItemHandler.DrawItem
      AddHandler lbTextStyles.MeasureItem, AddressOf textStyleDrawItemHandler.MeasureItem
      ' DataSource is bound before UpdateForSelectedEntities so the selection sync picks items
      ' from the current dictionary.
      lbTextStyles.DataSource = CadPanel.TextStyleDictionary
      UpdateForSelectedEntities()
      AddHandler CadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
      AddHandler CadPanel.TextStyleDictionary.Closed, AddressOf CadPanel_TextStyleDictionaryClosed
      AddHandler CadPanel.TextStyleDictionary.Opened, AddressOf CadPanel_TextStyleDictionaryOpened
      AddHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
      AddHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
      AddHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
    End If
    MyBase.OnParentChanged(e)
  End Sub

  ''' <summary>
  ''' While False, the dictionary's Opened and Closed handlers leave the property editor's
  ''' SuppressItemChangeEvents untouched. It is False from the start until the first ItemsChanged,
  ''' and again during each property edit.
  ''' </summary>
  Private allowPESuppressItemChangeEvents As Boolean
  ''' <summary>
  ''' Holds a reference to the copied style, so a paste matches the style's values at paste time
  ''' rather than at copy time.
  ''' </summary>
  Private copiedTextStyle As TextStyle
  ''' <summary>
  ''' True from the start of a property edit or an apply transaction until ItemsChanged or the
  ''' transaction callback clears it.
  ''' </summary>
  Private ignoreTextStyleDictIO As Boolean
  Private textStyleDrawItemHandler As TextStyleDrawItemHandler


#Region " Default Event Handlers "

  ''' <summary>
  ''' Delete, Ctrl+C and Ctrl+V are routed to the button handlers; Ctrl+V does nothing until a style
  ''' has been copied.
  ''' </summary>
  Private Sub lbTextStyles_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbTextStyles.KeyDown
    If e.KeyCode = Keys.Delete Then
      bDelete_Click(lbTextStyles, New System.EventArgs)
      e.Handled = True
    ElseIf (Control.ModifierKeys And Keys.Control) <> 0 Then
      If e.KeyCode = Keys.C Then
        bCopyProperties_Click(bCopyProperties, New System.EventArgs)
      ElseIf e.KeyCode = Keys.V AndAlso copiedTextStyle IsNot Nothing Then
        bPasteProperties_Click(bPasteProperties, New System.EventArgs)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only a change of the current style matters here; the list is redrawn because the draw handler
  ''' may mark the current style.
  ''' </summary>
  Private Sub CadPanel_DocumentSettingChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
    If e.ChangedPropertyName = "CurrentTextStyle" Then
      lbTextStyles.Refresh()
      lblActiveTextStyle.Text = "Current text style: " & CadPanel.CurrentTextStyle.Name
    End If
  End Sub

  Private Sub lbTextStyles_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbTextStyles.SelectedValueChanged
    propertyEditor.SetBoundItems(lbTextStyles.SelectedItems)
  End Sub

  ''' <summary>
  ''' Callback given to BeginTransaction in bApplyTextStyle_Click; it reverses the disable and the
  ''' ignore flag set before the transaction began.
  ''' </summary>
  Protected Overridable Sub ApplyTextStyle_TransactionEnded(ByVal e As TransactionArgs)
    Me.Enabled = True
    Me.ignoreTextStyleDictIO = False
  End Sub

  ''' <summary>
  ''' Clears the list box flag set in the Opened handler, unless this editor's own edit or
  ''' transaction is the one holding the dictionary open.
  ''' </summary>
  Private Sub CadPanel_TextStyleDictionaryClosed(ByVal sender As Object, ByVal e As System.EventArgs)
    If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = False
    If ignoreTextStyleDictIO Then Return
    If lbTextStyles.IgnoreDataSourceChanged Then lbTextStyles.IgnoreDataSourceChanged = False
  End Sub

  ''' <summary>
  ''' Stops the list box from reacting to data source changes while the dictionary is open, unless
  ''' this editor opened it itself.
  ''' </summary>
  Private Sub CadPanel_TextStyleDictionaryOpened(ByVal sender As Object, ByVal e As System.EventArgs)
    If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = True
    If ignoreTextStyleDictIO Then Return
    lbTextStyles.IgnoreDataSourceChanged = True
  End Sub

  ''' <summary>
  ''' Skipped during an apply transaction so that changing the entities does not reset the list
  ''' selection midway.
  ''' </summary>
  Private Sub CadPanel_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    If ignoreTextStyleDictIO Then Return
    UpdateForSelectedEntities()
  End Sub

  ''' <summary>
  ''' The editor stays disabled until ApplyTextStyle_TransactionEnded runs, which blocks a second
  ''' apply or other edits while the transaction is in progress.
  ''' </summary>
  Private Sub bApplyTextStyle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAssignTextStyle.Click
    If lbTextStyles.SelectedItem Is Nothing Then
      StatusStrip.PostMessage("No text style selected.", MainClassLibrary.StatusMessageTypeEnum.Error)
    Else
      Dim applyTransactor As tApplyTextStyle

      applyTransactor = New tApplyTextStyle( _
        Me.CadPanel, _
        lbTextStyles.SelectedItem)
      Me.Enabled = False
      ignoreTextStyleDictIO = True
      Me.CadPanel.BeginTransaction(applyTransactor, New TransactionArgs(New TransactorCallBack(AddressOf Me.ApplyTextStyle_TransactionEnded), Nothing))
    End If
  End Sub

  Private Sub bCopyProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bCopyProperties.Click
    If lbTextStyles.SelectedItem Is Nothing Then
      StatusStrip.PostMessage("Nothing selected.", MainClassLibrary.StatusMessageTypeEnum.Error)
    Else
      copiedTextStyle = lbTextStyles.SelectedItem
      bPasteProperties.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' Selected items are copied into an ArrayList first, so the removal and the reported count do
  ''' not depend on SelectedItems while the data source changes.
  ''' </summary>
  Private Sub bDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelete.Click
    If lbTextStyles.SelectedIndices.Count = 0 Then
      StatusStrip.PostMessage("No text styles selected.", MainClassLibrary.StatusMessageTypeEnum.Error)
    Else
      Dim selected As New ArrayList
      selected.AddRange(lbTextStyles.SelectedItems)
      CadPanel.TextStyleDictionary.Open()
      CadPanel.TextStyleDictionary.RemoveRange(selected)
      CadPanel.TextStyleDictionary.Close()
      CadPanel.UndoStack.PlaceUndoMark("delete text style")
      ' An empty ValidationMessage counts as success; the count shown is the number of items
      ' requested, not a count checked after removal.
      If CadPanel.TextStyleDictionary.ValidationMessage = "" Then
        StatusStrip.PostMessage("(" & selected.Count.ToString() & ") items(s) removed.", MainClassLibrary.StatusMessageTypeEnum.Information)
      Else
        StatusStrip.PostMessage(CadPanel.TextStyleDictionary.ValidationMessage, MainClassLibrary.StatusMessageTypeEnum.Error)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Clones the selected style, or the current style if nothing is selected, under the first free
  ''' numbered name.
  ''' </summary>
  Private Sub bNewTextStyle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bNewTextStyle.Click
    Dim newName As String
    Dim existingTextStyle As TextStyle
    Dim strMessage As String = ""
    Dim i As Integer

    If lbTextStyles.SelectedItem Is Nothing Then
      existingTextStyle = CadPanel.CurrentTextStyle
    Else
      existingTextStyle = lbTextStyles.SelectedItem
    End If
    newName = existingTextStyle.Name
    ' Strips an existing one- or two-digit suffix so copies do not stack, e.g. "Standard (3)"
    ' loses 4 characters and "Standard (12)" loses 5, leaving "Standard".
    If newName Like "* (#)" Then
      newName = newName.Substring(0, newName.Length - 4)
    ElseIf newName Like "* (##)" Then
      newName = newName.Substring(0, newName.Length - 5)
    End If

    'Find the next available default name
    i = 1
    ' Tries i = 1, 2 and so on; with "Standard (1)" and "Standard (2)" already taken, the loop
    ' ends at i = 3.
    While Not CadPanel.TextStyleDictionary.NameIsValid(newName & " (" & i.ToString() & ")", strMessage)
      i += 1
    End While

    ' The style is named and matched while it is open, then added inside a separate dictionary
    ' Open/Close pair, so both the edit and the insertion go through the open/close protocol.
    Dim NTS As TextStyle = CadPanel.TextStyleDictionary.GetNewItem
    NTS.Open()
    NTS.Name = newName & " (" & i.ToString() & ")"
    NTS.MatchTo(existingTextStyle)
    NTS.Close()
    CadPanel.TextStyleDictionary.Open()
    CadPanel.TextStyleDictionary.Add(NTS)
    CadPanel.TextStyleDictionary.Close()
    CadPanel.UndoStack.PlaceUndoMark("new text style")
    CadPanel.CurrentTextStyle = NTS

    'Set new text style as selected
    If Not Me.Parent Is Nothing Then
      lbTextStyles.ClearSelected()
      lbTextStyles.SelectedItem = NTS
      Me.propertyEditor.FocusOnControl("Name", False)
    End If

  End Sub

  ''' <summary>
  ''' Every selected style is matched to the copied one inside a single dictionary Open/Close, and
  ''' one undo mark is placed for the whole paste.
  ''' </summary>
  Private Sub bPasteProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPasteProperties.Click
    If lbTextStyles.SelectedItem Is Nothing Then
      StatusStrip.PostMessage("Nothing selected.", MainClassLibrary.StatusMessageTypeEnum.Error)
    Else
      CadPanel.TextStyleDictionary.Open()
      For Each existingTextStyle As TextStyle In lbTextStyles.SelectedItems
        existingTextStyle.Open()
        existingTextStyle.MatchTo(copiedTextStyle)
        existingTextStyle.Close()
      Next
      CadPanel.TextStyleDictionary.Close()
      CadPanel.UndoStack.PlaceUndoMark("text style editor")
    End If
  End Sub

  Private Sub bSetCurrent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSetCurrent.Click
    Dim currTextStyle As TextStyle = lbTextStyles.SelectedItem
    If currTextStyle Is Nothing Then
      StatusStrip.PostMessage("No text style selected.", MainClassLibrary.StatusMessageTypeEnum.Error)
    Else
      CadPanel.CurrentTextStyle = currTextStyle
    End If
  End Sub

  Private Sub lbTextStyles_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbTextStyles.MouseDoubleClick
    bSetCurrent_Click(lbTextStyles, New System.EventArgs())
  End Sub

#End Region

#Region " PropertyEditor Event Handlers "

  ''' <summary>
  ''' Closes in the reverse order of ItemsChanging, first the bound styles and then the dictionary,
  ''' before resetting the flags and placing one undo mark for the edit.
  ''' </summary>
  Private Sub propertyEditor_ItemsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    For Each t As TextStyle In propertyEditor.BoundItems
      t.Close()
    Next
    CadPanel.TextStyleDictionary.Close()
    allowPESuppressItemChangeEvents = True
    ignoreTextStyleDictIO = False
    lbTextStyles.IgnoreDataSourceChanged = False
    ' Picks the singular message only when exactly one style was bound; any other count, including
    ' zero, uses the plural form.
    If propertyEditor.BoundItemCount = 1 Then
      CadPanel.StatusMessage = "(1) text style modified."
    Else
      CadPanel.StatusMessage = "(" & propertyEditor.BoundItemCount.ToString & ") text styles modified."
    End If
    CadPanel.UndoStack.PlaceUndoMark("text style editor")
  End Sub

  ''' <summary>
  ''' Disables suppression toggling before opening the dictionary, so the Opened handler raised here
  ''' leaves SuppressItemChangeEvents alone. It then opens each bound style for the coming edit.
  ''' </summary>
  Private Sub propertyEditor_ItemsChanging(ByVal sender As Object, ByVal e As System.EventArgs)
    allowPESuppressItemChangeEvents = False
    CadPanel.TextStyleDictionary.Open()
    ignoreTextStyleDictIO = True
    For Each t As TextStyle In propertyEditor.BoundItems
      t.Open()
    Next
  End Sub

#End Region

  ''' <summary>
  ''' Replaces the list selection with the text styles of the selected entities that implement
  ''' IeTextStyle; if no such entity is selected, the list is left with nothing selected.
  ''' </summary>
  Private Sub UpdateForSelectedEntities()
    If ignoreTextStyleDictIO Then Return
    Dim item As TextStyle = Nothing
    Dim ie As IeTextStyle
    Dim selTextStyles As New UniqueList(Of TextStyle)

    lbTextStyles.ClearSelected()
    For Each e As eEntity In CadPanel.SelectedEntities
      If GetType(IeTextStyle).IsAssignableFrom(e.GetType) Then
        ie = e
        selTextStyles.Add(ie.TextStyle)
      End If
    Next
    lbTextStyles.SelectedItems.AddRange(selTextStyles)

  End Sub

End Class
