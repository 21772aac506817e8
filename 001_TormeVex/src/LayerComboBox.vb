' Provides a property-editor row that edits a layer through an owner-drawn drop-down list bound to
' the CadPanel's layer dictionary. The row's button starts the "Layer" command transactor.
' Clicking the lock column of the closed combo toggles the selected layer's lock instead of
' opening the list. Values flow to the editor only through SelectionChangeCommitted, and
' ValuesMatch decides whether several edited objects share one layer.
Imports System.Windows.Forms


Public Class LayerComboBox
    Inherits MainClassLibrary.PropertyEditor.Control

    Private cadPanel As CadPanel

    Public Sub New(ByVal parentEditor As MainClassLibrary.PropertyEditor.Container, ByVal cp As CadPanel, ByVal labelText As String, ByVal propertyName As String)
        MyBase.New(parentEditor, cp, labelText, propertyName, "Select layer.", False, Nothing, Nothing, Nothing)
        Me.cadPanel = cp
        ' Clicking the row's button starts the CadPanel's "Layer" command transactor instead of
        ' editing the value inline.
        Me.ButtonCallback = AddressOf bLayer_Click
    End Sub

    Protected Sub bLayer_Click(ByVal sender As Object, ByVal e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
        cadPanel.BeginTransaction(cadPanel.GetCommandTransactor("Layer"))
    End Sub

    Private comboBox As LayerComboBox.f

    ''' <summary>
    ''' Casts args to CadPanel, so whatever the base passes here must be the panel.
    ''' </summary>
    Protected Overrides Sub Init(ByVal args As Object)
        MyBase.Init(args)
        comboBox = New LayerComboBox.f(CType(args, CadPanel))
        Me.InputControl = comboBox
        Me.ControlUnderLabel = True
        ' SelectionChangeCommitted fires only on user changes, so assigning InputControlValue in
        ' code does not report a new value back.
        AddHandler comboBox.SelectionChangeCommitted, AddressOf InputControl_ValueChanged
    End Sub

    Private Class f
        Inherits MainClassLibrary.ComboBoxBinding


        Private cadPanel As CadPanel
        Private di As LayerDrawItemHandler

        Public Sub New(ByVal cp As CadPanel)
            Me.cadPanel = cp
            di = New LayerDrawItemHandler(cp, True)
            ' Owner-drawn fixed-height items let OnDrawItem paint each layer through
            ' LayerDrawItemHandler, at the 20-pixel height set below.
            Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
            Me.DropDownStyle = ComboBoxStyle.DropDownList
            Me.DataSource = cp.LayerDictionary
            Me.ItemHeight = 20
        End Sub

        Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
            di.DrawLayerItemCompact(Me, e)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

            Select Case CType(m.Msg, MainClassLibrary.WM_MessageEnum)
                Case MainClassLibrary.WM_MessageEnum.LeftButtonDown
                    ' The cursor is converted to client coordinates so it can be compared with the
                    ' handler's lock column bounds. Only X is tested.
                    Dim p As Point = Me.PointToClient(MousePosition)
                    Dim l As Layer = CType(Me.SelectedItem, Layer)
                    If l IsNot Nothing AndAlso _
                       p.X >= di.lockLeft AndAlso p.X <= di.lockRight Then
                        Dim ldo As Boolean = cadPanel.LayerDictionary.IsOpen
                        Dim lo As Boolean = l.IsOpen

                        ' Opens the dictionary and the layer only if they were closed, then closes
                        ' only those it opened, so the caller's open state is kept.
                        If Not ldo Then cadPanel.LayerDictionary.Open()
                        If Not lo Then l.Open()

                        ' The message is not passed to the base, so a click on the lock column
                        ' toggles the lock without the default combo handling.
                        l.IsLocked = Not l.IsLocked

                        If Not lo Then l.Close()
                        If Not ldo Then cadPanel.LayerDictionary.Close()

                    Else
                        MyBase.WndProc(m)
                    End If
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

    End Class

    Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
        Get
            ' The grid column shares the combo's data source, so it offers the same layer
            ' dictionary.
            Return New MainClassLibrary.ComboBoxColumn(Me.LabelText, Me.PropertyName, comboBox.DataSource, Me.ToolTipText, Me.ReadOnly)
        End Get
    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            Return Me.comboBox.SelectedItem
        End Get
        Set(ByVal value As Object)
            Me.comboBox.SelectedItem = value
        End Set
    End Property

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        ' A null selection shows the combo blank when the edited objects hold different layers.
        Me.comboBox.SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Two nulls match and one null does not. Strings compare by value; anything else, such as a
    ''' Layer, matches only when it is the same instance.
    ''' </summary>
    Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        If value1 Is Nothing AndAlso value2 Is Nothing Then Return True
        If value1 Is Nothing AndAlso value2 IsNot Nothing Then Return False
        If value1 IsNot Nothing AndAlso value2 Is Nothing Then Return False
        If value1.GetType Is GetType(String) Then
            Dim s1 As String = CStr(value1)
            Dim s2 As String = CStr(value2)
            Return value1 = value2
        End If
        Return value1 Is value2
    End Function

End Class
