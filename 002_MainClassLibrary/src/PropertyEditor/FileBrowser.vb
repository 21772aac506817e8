' Property-editor row for a file path held as a string: a validating text box under the label,
' plus a folder-icon button that opens a file dialog. The text box's Validating event rejects
' invalid paths. Its Validated event passes the text into the base class edit path, which writes
' it into every bound item. The button is created only when the constructor assigns
' ButtonCallback, after the base constructor has stored the folder image, so it is a 24 by 24
' image button.
Imports MainClassLibrary.PropertyEditor.Container
Imports System.IO

Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class FileBrowser
    Inherits Control

#Region "Private vars"

    Private lFileFilter As String
    Protected textBox As MainClassLibrary.ValidatingTextBox

#End Region

#Region "Get"
    ''' <summary>
    ''' Builds a matching grid column with the same label, property, tool tip, read-only state,
    ''' image and file filter.
    ''' </summary>
    Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
        Get
            Return New FileBrowserColumn(LabelText, PropertyName, ToolTipText, [ReadOnly], ButtonImage, _
                                         lFileFilter)
        End Get
    End Property

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Passed unchanged to OpenFileDialog.Filter, so it follows that class's description|pattern
    ''' format; the default lists all files.
    ''' </summary>
    Public Property FileFilter As String
#Region "Get"
        Get
            Return lFileFilter
        End Get
#End Region

#Region "Set"
        Set(ByVal value As String)
            lFileFilter = value
        End Set
#End Region
    End Property

    Public Overrides Property InputControlValue() As Object
#Region "Get"
        Get
            Return textBox.Text
        End Get
#End Region

#Region "Set"
        Set(ByVal value As Object)
            textBox.Text = CStr(value)
        End Set
#End Region
    End Property

    ''' <summary>
    ''' Here read-only means the text box refuses typing but stays enabled, unlike the base class,
    ''' which disables the input; the button is disabled to match.
    ''' </summary>
    Public Overrides Property [ReadOnly] As Boolean
#Region "Get"
        Get
            Return textBox.ReadOnly
        End Get
#End Region

#Region "Set"
        Set(ByVal value As Boolean)
            If HasButton Then lButton.Enabled = Not value
            textBox.ReadOnly = value
        End Set
#End Region
    End Property

#End Region

#Region "Private functions"
    ''' <summary>
    ''' The dialog opens in the folder of the current text when that text names an existing file,
    ''' with the file preselected; otherwise it opens on the desktop. A confirmed choice is written
    ''' into the text box, and cancelling leaves the text unchanged.
    ''' </summary>
    Protected Overridable Sub Button_Click(ByVal sender As System.Object, ByVal e As ButtonClickArgs)
        Using fd As New Windows.Forms.OpenFileDialog
            If File.Exists(Me.textBox.Text) Then
                fd.InitialDirectory = Path.GetDirectoryName(Me.textBox.Text)
                fd.FileName = Path.GetFileName(Me.textBox.Text)
            Else
                fd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If

            fd.Title = "Browse for file for " & Me.PropertyName & ": "
            fd.Filter = Me.lFileFilter
            If fd.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then _
                Me.InputControlValue = fd.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Sets lControlUnderLabel before assigning InputControl so the first layout already places the
    ''' text box under the label. The write to the items is tied to Validated, so typing is
    ''' committed only once the text box has validated.
    ''' </summary>
    Protected Overrides Sub Init(ByVal args As Object)
        MyBase.Init(args)
        Me.textBox = New MainClassLibrary.ValidatingTextBox
        Me.lControlUnderLabel = True
        Me.InputControl = Me.textBox
        AddHandler Me.textBox.Validated, AddressOf Me.InputControl_ValueChanged
        AddHandler Me.textBox.Validating, AddressOf Me.TextBox_Validating
    End Sub

    Public Sub New(ByVal parentEditor As Container,
                   ByVal labelText As String,
                   ByVal propertyName As String,
                   Optional ByVal toolTipText As String = "",
                   Optional ByVal [readOnly] As Boolean = False,
                   Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing,
                   Optional ByVal fileFilter As String = "All files, *.*|*.*")
        MyBase.New(parentEditor, Nothing,
                   labelText, propertyName,
                   toolTipText, [readOnly],
                   Nothing, My.Resources.Icon16_Folder, multipleValueCallback)
        ' The base constructor received no callback, so no button exists yet; this assignment
        ' builds one from the folder image already stored.
        Me.ButtonCallback = AddressOf Me.Button_Click
        Me.lFileFilter = fileFilter
    End Sub

    ''' <summary>
    ''' Skipped while the row is filling the text itself. When the path check fails, the change is
    ''' cancelled and the check's message is appended to "File path not valid: ".
    ''' </summary>
    Protected Overridable Sub TextBox_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        If Me.lIgnoreInputControlChange Then Return
        Dim msg As String = ""
        If Not IO1.FileInfo.PathIsValid(CStr(e.NewValue), True, msg) Then
            e.Cancel = True
            e.Message = "File path not valid: " & msg
            Return
        End If
    End Sub

    ''' <summary>
    ''' The button is usable only when the text box is writable and at least one item is bound.
    ''' </summary>
    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        lButton.Enabled = Not Me.textBox.ReadOnly AndAlso (Me.PropertyEditor.BoundItemCount > 0)
        Me.textBox.Text = "< multiple >"
    End Sub

    Protected Overrides Sub SetInputControlValueInternal(ByVal value As Object)
        lButton.Enabled = Not Me.textBox.ReadOnly AndAlso (Me.PropertyEditor.BoundItemCount > 0)
        ' Uses the setter that bypasses validation, so loading a value from the items does not run
        ' the path check, then places the caret after the last character.
        Me.textBox.SetTextWithoutValidation(CStr(value))
        Me.textBox.SelectionStart = Me.textBox.Text.Length
    End Sub

    ''' <summary>
    ''' Compares both values as strings after CStr conversion.
    ''' </summary>
    Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        Dim str1 As String = CStr(value1)
        Dim str2 As String = CStr(value2)
        Return (str1 = str2)
    End Function

#End Region

End Class
End Namespace
