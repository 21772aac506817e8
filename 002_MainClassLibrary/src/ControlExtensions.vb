' Extension methods for WinForms controls: tearing down and disposing control trees, finding the
' deepest control under a screen point, forwarding mouse-wheel messages to the control under the
' cursor, and building shortcut text from a menu item's ampersand. They also save and restore
' control state in per-control text files under the user's application data folder. Each line
' holds a backslash-separated child path plus one value, written by WriteChildControlSettings and
' parsed back by ReadSettings. Redraw suspension pairs SuspendRedraw with ResumeRedraw over the
' whole child tree. The TryInvoke/TryBeginInvoke helpers marshal calls to the UI thread, returning
' Nothing instead of throwing when the handle is missing or disposed.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

<System.Runtime.CompilerServices.Extension()> _
Public Module ControlExtensions

#Region " Methods "

#Region " Clear Controls "

    ''' <summary>
    ''' Removes and disposes every child recursively, leaving the caller itself alive; a
    ''' SplitContainer is left untouched so its two fixed panels are kept.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ClearControls(ByVal caller As Control)
        Dim myType As Type = caller.GetType()

        If myType Is GetType(SplitContainer) Then
            Exit Sub
        End If

        ' Index 0 is taken each pass because RemoveAt shifts the remaining children down, so the
        ' loop ends only when the collection is empty.
        While (caller.Controls.Count > 0)
            Dim tmpControl As Control = caller.Controls.Item(0)
            caller.Controls.RemoveAt(0)
            ClearControlsAndDispose(tmpControl)
        End While
    End Sub

    ''' <summary>
    ''' Clears the subtree first and then disposes the caller, so children are disposed before their
    ''' parent; ClearControls and this method recurse into each other.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ClearControlsAndDispose(ByVal caller As Control)
        ClearControls(caller)
        caller.Dispose()
    End Sub

#End Region

#Region " Get "

    ''' <summary>
    ''' Gets the control containing the given "point" as indicated by a screen point in pixels.
    ''' </summary>
    ''' <param name="caller">The control which is being analyzed.</param>
    ''' <param name="pointOnScreen">The screen point.</param>
    ''' <param name="skipFlags">The parameters which determine skipping.</param>
    ''' <returns>Control</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetChildAtPointRecursive(ByVal caller As Control, ByVal pointOnScreen As Point, ByVal skipFlags As GetChildAtPointSkip) As Control
        ' GetChildAtPoint expects client coordinates of the control being searched, so the same
        ' screen point is converted again at every level of the descent.
        Dim ctrl As Control = caller.GetChildAtPoint(caller.PointToClient(pointOnScreen), skipFlags)

        ' When no child lies under the point, the current control is the deepest hit, so a
        ' non-null caller never yields Nothing.
        If ctrl Is Nothing Then
            Return caller
        End If

        Return GetChildAtPointRecursive(ctrl, pointOnScreen, skipFlags)
    End Function

    ''' <summary>
    ''' Returns the upper-cased character right after the first ampersand, e.g. "&amp;File" gives
    ''' "F", or an empty string when the text has no ampersand.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetShortcutCharacterFromAmpersand(ByVal caller As ToolStripMenuItem) As String
        Dim i As Integer = caller.Text.IndexOf("&")

        If i < 0 Then
            Return ""
        Else
            Return caller.Text.Substring(i + 1, 1).ToUpper
        End If
    End Function

    ''' <summary>
    ''' Processes the Windows "MouseWheel" event for controls that do not have the ability to scroll by default.
    ''' </summary>
    ''' <param name="caller">The control which is being analyzed.</param>
    ''' <param name="m">The message.</param>
    ''' <returns>Boolean indicating success.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function PreProcessMouseWheelMsg(ByVal caller As Control, ByRef m As Message) As Boolean
        If (caller Is Nothing) Then
            Return False
        End If

        ' Any message other than a mouse wheel falls through to the final False, letting the
        ' caller's normal processing continue.
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.MouseWheel

                Dim containerScreenRectangle As Rectangle

                ' A control with no parent is top level, so its Bounds are already in screen
                ' coordinates; otherwise the parent converts them.
                If (caller.Parent Is Nothing) Then
                    containerScreenRectangle = caller.Bounds
                Else
                    containerScreenRectangle = caller.Parent.RectangleToScreen(caller.Bounds)
                End If

                Dim pointOnScreen As Point = Cursor.Position

                Dim activeControl As Control

                ' Inside the caller's area, the target is searched among its own descendants;
                ' outside it, the search widens to the whole owning form.
                If (containerScreenRectangle.Contains(pointOnScreen)) Then
                    activeControl = caller.GetChildAtPointRecursive(pointOnScreen, GetChildAtPointSkip.Invisible Or GetChildAtPointSkip.Disabled Or GetChildAtPointSkip.Transparent)

                    ' Returning False when the hit is the caller itself keeps the message from
                    ' being forwarded back to the control that received it; non-focusable targets
                    ' are ignored too.
                    If (activeControl Is Nothing) OrElse (activeControl Is caller) OrElse Not (activeControl.CanFocus) Then
                        Return False
                    End If

                    ' A fresh message is built with the target's handle but the original wheel
                    ' delta and cursor position, and the target's PreProcessMessage result is
                    ' passed back.
                    Dim argsMsg As New Message
                    argsMsg.HWnd = activeControl.Handle
                    argsMsg.Msg = CType(WM_MessageEnum.MouseWheel, Integer)
                    argsMsg.LParam = m.LParam
                    argsMsg.WParam = m.WParam

                    Return activeControl.PreProcessMessage(argsMsg)
                Else
                    ' FindForm returns Nothing for a control not hosted on a form, and the message
                    ' is then left unhandled.
                    Dim containerForm As Form = caller.FindForm

                    If (containerForm Is Nothing) Then
                        Return False
                    End If

                    activeControl = containerForm.GetChildAtPointRecursive(pointOnScreen, GetChildAtPointSkip.Invisible Or GetChildAtPointSkip.Disabled Or GetChildAtPointSkip.Transparent)

                    If (activeControl Is Nothing) OrElse (activeControl Is caller) OrElse Not (activeControl.CanFocus) Then
                        Return False
                    End If

                    Dim argsMsg As New Message
                    argsMsg.HWnd = activeControl.Handle
                    argsMsg.Msg = CType(WM_MessageEnum.MouseWheel, Integer)
                    argsMsg.LParam = m.LParam
                    argsMsg.WParam = m.WParam

                    Return activeControl.PreProcessMessage(argsMsg)
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Sets the displayed shortcut to the character after the first ampersand, upper-cased and in
    ''' parentheses, e.g. "&amp;Open" shows "(O)"; text without an ampersand leaves the display
    ''' string unchanged.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SetShortcutKeyStringFromAmpersand(ByVal caller As ToolStripMenuItem)
        Dim i As Integer = caller.Text.IndexOf("&")

        If i >= 0 Then
            Dim sb As New StringBuilder
            sb.Append("(")
            sb.Append(caller.Text.Substring(i + 1, 1).ToUpper)
            sb.Append(")")

            caller.ShortcutKeyDisplayString = sb.ToString
        End If
    End Sub

#End Region

#Region " Set "

    ''' <summary>
    ''' Invokes "UseWaitCursor" on a thread-safe basis.
    ''' </summary>
    ''' <param name="caller">The control that wants to change the cursor.</param>
    ''' <param name="value">The cursor type.</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ThreadSafeSetWaitCursor(ByVal caller As Control, ByVal value As Boolean)
        ' Off the UI thread, the call re-enters this same method through TryInvoke, where
        ' InvokeRequired is False and the property is set; if TryInvoke skips the call, the value
        ' is dropped.
        If caller.InvokeRequired Then
            caller.TryInvoke(New IO1.GenericDelegate1(AddressOf caller.ThreadSafeSetWaitCursor), value)
        Else
            caller.UseWaitCursor = value
        End If
    End Sub

#End Region

#Region " Settings "

#Region " Delete "

    ''' <summary>
    ''' Only the main settings file, the one without a suffix, is deleted; the "Properties" file
    ''' written by WriteProperties is kept.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub DeleteSettingsFile(ByVal caller As Control)
        Dim settingsPath As String = ""

        If HasSettingsFile(caller, "", settingsPath) Then
            System.IO.File.Delete(settingsPath)
        End If
    End Sub

#End Region

#Region " Get "

    ''' <summary>
    ''' Builds the prefix from the outermost non-form ancestor inward, using the type name for
    ''' unnamed parents. For Form &gt; "pnlMain" &gt; unnamed GroupBox &gt; "txtName", calling it on
    ''' txtName gives "pnlMain_GroupBox_"; a control placed directly on a form gets "".
    ''' </summary>
    Private Function GetSettingsFullFileName(ByVal caller As Control) As String
        If caller.Parent Is Nothing OrElse GetType(Form).IsAssignableFrom(caller.Parent.GetType) Then
            Return ""
        Else
            Dim s As String = caller.Parent.Name

            If s = "" Then
                s = caller.Parent.GetType.Name
            End If

            Return GetSettingsFullFileName(caller.Parent) & s & "_"
        End If
    End Function

    ''' <summary>
    ''' On success retVal is the full file path; on a directory or length failure it carries an
    ''' error message instead, so it is only a path when True is returned.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetSettingsFilePath(ByVal caller As Control, ByVal suffix As String, ByRef retVal As String) As Boolean
        Try
            Dim parentName As String = GetSettingsFullFileName(caller)
            Dim fileName As String = parentName & caller.Name
            ' A suffix keeps separate files for one control apart, e.g.
            ' "pnlMain_txtName_Properties" next to "pnlMain_txtName".
            If (suffix <> "") Then
                fileName &= "_" & suffix
            End If
            Dim directoryPath As String = ""

            If Not ControlExtensions.TryGetSettingsDirectoryPath(directoryPath) Then
                retVal = "Could not get settings directory."
                Return False
            End If

            Dim directoryPathLength As Integer = directoryPath.Length

            ' The directory must leave room for a file name under the 260-character limit checked
            ' next, so long directories are rejected outright.
            If (directoryPathLength >= 248) Then
                retVal = "Settings directory path too long; it must be less than 248 characters."
                Return False
            End If

            Dim totalLength As Integer = directoryPathLength + fileName.Length

            'NOTE: This is the maximum path length as defined by Windows.
            If (totalLength >= 260) Then
                ' Keeps the tail of the name and prefixes "~" so the total comes out at 259. With
                ' a 100-character directory and 170-character name, the total is 270 and
                ' difference is 12, leaving "~" plus 158 characters.
                Dim difference As Integer = (totalLength - 258)
                fileName = "~" & fileName.Substring(difference)
            End If

            retVal = directoryPath & fileName

            Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The returned path ends in a directory separator, so file names are appended directly. On failure
    ''' retPath is still set, but False is returned.
    ''' </summary>
    Public Function TryGetSettingsDirectoryPath(ByRef retPath As String) As Boolean
        ' The folder "ControlSettings" under the current user's application data is shared by
        ' every control's settings file, and is created on first use.
        retPath = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "ControlSettings") & System.IO.Path.DirectorySeparatorChar

        Try
            If Not (System.IO.Directory.Exists(retPath)) Then
                System.IO.Directory.CreateDirectory(retPath)
            End If
        Catch ex As Exception
            ' A failure to create the directory, for example through lacking permissions, is
            ' reported as False, leaving retPath holding the path that was tried.
            Return False
        End Try

        Return True
    End Function


    <System.Runtime.CompilerServices.Extension()> _
    Public Function HasSettingsFile(ByVal caller As Control) As Boolean
        Return caller.HasSettingsFile("", "")
    End Function

    ''' <summary>
    ''' File.Exists is reached only when a path was built; otherwise retPath may hold an error
    ''' message rather than a path.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function HasSettingsFile(ByVal caller As Control, ByVal nameSuffix As String, ByRef retPath As String) As Boolean
        Return (caller.GetSettingsFilePath(nameSuffix, retPath) AndAlso System.IO.File.Exists(retPath))
    End Function

#End Region

#Region " Read "

    ''' <summary>
    ''' Reads the "Properties" file written by WriteProperties and applies each later line through
    ''' Reflection.SetPropertyValue on the caller.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ReadProperties(ByVal caller As Control, ByVal ver As Version, ByVal ParamArray propertyNames As String())
        Dim settingsFilePath As String = ""

        If Not HasSettingsFile(caller, "Properties", settingsFilePath) Then
            Return
        End If

        Dim rdr As New IO1.Rdr(settingsFilePath)

        Dim settingsFileVer As Version = Nothing

        ' The first line is expected as "Version: x.y..." and the text after the colon is parsed;
        ' a file from another version is ignored entirely, so stale properties are never applied.
        If Version.TryParse(rdr.ReadLine.Split(":")(1).Trim, settingsFileVer) Then
            If ver <> settingsFileVer Then
                rdr.Close()
                Return
            End If

            While Not (rdr.EndOfStream)
                Dim setString As String = rdr.ReadLine()
                Reflection.SetPropertyValue(caller, setString)
            End While

            rdr.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each line has the form "child\grandchild\Property = value", relative to the caller as
    ''' WriteSettings wrote it; every segment but the last selects a child, and the control type
    ''' reached decides how the value is applied, whatever property name the line holds.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ReadSettings(ByVal caller As Control)
        Dim settingsFilePath As String = ""

        If Not HasSettingsFile(caller, "", settingsFilePath) Then
            Return
        End If

        Dim rdr As New IO1.Rdr(settingsFilePath)

        While Not (rdr.EndOfStream)
            Dim readString As String = rdr.ReadLine()

            'NOTE: Don't forget the double quotes.
            'NOTE: Don't use an extension, it'll cause problems at the Form level, like not having the Dock = Top/Bottom/Left/Right properties on the actual Form.
            Try
                ' Splitting on the backslash means any backslash in a value would break the path,
                ' which is why text values pass through ReplaceQualifiers with the same character.
                Dim xList() As String = readString.Split("\".ToCharArray)
                Dim tempCtrl As Control = caller
                Dim i As Integer = 0

                For i = 0 To xList.Length - 1
                    If i = xList.Length - 1 Then
                        ' Everything after the first "=" is the value; later "=" signs, such as
                        ' those in an assembly-qualified type name, stay in the value.
                        Dim index As Integer = xList(i).IndexOf("=")
                        readString = xList(i).Substring(index + 1).Trim
                        Dim tempType As Type = tempCtrl.GetType

                        ' Only the first matching case runs, so a more derived control type must
                        ' be tested before any base type it also matches.
                        Select Case True
                            Case GetType(CheckBox).IsAssignableFrom(tempType)
                                Dim tempCheckBox As CheckBox = CType(tempCtrl, CheckBox)
                                tempCheckBox.Checked = Boolean.Parse(readString)

                            Case (GetType(ComboBoxEnum).IsAssignableFrom(tempType))
                                Dim tempCombo As ComboBoxEnum = CType(tempCtrl, ComboBoxEnum)

                                ' The value is split at its last ".", so "<assembly-qualified type
                                ' name>.Red" gives the type name for Type.GetType and "Red" as the
                                ' member to parse.
                                index = readString.LastIndexOf(".")
                                Dim s1 As String = readString.Substring(0, index)
                                Dim tempType1 As Type = Type.GetType(s1)
                                tempCombo.SelectedEnumValue = [Enum].Parse(tempType1, readString.Substring(index + 1))

                            Case (GetType(System.Windows.Forms.ComboBox).IsAssignableFrom(tempType))
                                Dim tempCombo As System.Windows.Forms.ComboBox = CType(tempCtrl, System.Windows.Forms.ComboBox)

                                index = readString.LastIndexOf(".")
                                Dim s1 As String = readString.Substring(0, index)
                                Dim tempType1 As Type = Type.GetType(s1)
                                Dim s2 As Object = Nothing
                                If Reflection.TryConvert(readString.Substring(index + 1), tempType1, s2) Then
                                    tempCombo.SelectedItem = s2
                                End If

                            Case GetType(ColorPickerButton).IsAssignableFrom(tempType)
                                Dim tempBrowseColorButton As ColorPickerButton = CType(tempCtrl, ColorPickerButton)
                                tempBrowseColorButton.SelectedColor = Color1.Parse(readString)

                            Case GetType(RadioButton).IsAssignableFrom(tempType)
                                Dim tempRadioButton As RadioButton = CType(tempCtrl, RadioButton)
                                tempRadioButton.Checked = Boolean.Parse(readString)

                            Case GetType(RichTextBox).IsAssignableFrom(tempType)
                                Dim tempRichTextBox As RichTextBox = CType(tempCtrl, RichTextBox)
                                tempRichTextBox.Text = Reflection.ReplaceQualifiers(readString, "\")

                            Case GetType(TextBox).IsAssignableFrom(tempType)
                                Dim tempTextBox As TextBox = CType(tempCtrl, TextBox)
                                tempTextBox.Text = Reflection.ReplaceQualifiers(readString, "\")

                            Case GetType(TeBo).IsAssignableFrom(tempType)
                                Dim tempTeBo As TeBo = CType(tempCtrl, TeBo)
                                tempTeBo.Text = Reflection.ReplaceQualifiers(readString, "\")
                        End Select
                    Else
                        ' Split containers are written with "Panel 1" or "Panel 2" as the next
                        ' segment, so any segment other than "Panel 1" selects Panel2.
                        If GetType(SplitContainer).IsAssignableFrom(tempCtrl.GetType) Then
                            Dim splitCont As SplitContainer = CType(tempCtrl, SplitContainer)

                            If xList(i) = "Panel 1" Then
                                tempCtrl = splitCont.Panel1
                            Else
                                tempCtrl = splitCont.Panel2
                            End If
                        Else
                            ' The string indexer searches only direct children by name and returns
                            ' Nothing for an unknown name.
                            tempCtrl = tempCtrl.Controls(xList(i))
                        End If
                    End If

                    ' A path naming a control that no longer exists ends this line quietly; any
                    ' parse error is swallowed per line, so one bad line never stops the rest.
                    If tempCtrl Is Nothing Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End While

        rdr.Close()
    End Sub

    ''' <summary>
    ''' Collects values per control instead of applying them; adding a control already present in
    ''' retVals throws, and that line is skipped by the per-line Try.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ReadSettings(ByVal caller As Control, ByRef retVals As Dictionary(Of Control, String))
        Dim settingsFilePath As String = ""

        If Not HasSettingsFile(caller, "", settingsFilePath) Then
            Return
        End If

        Dim rdr As New IO1.Rdr(settingsFilePath)

        While Not (rdr.EndOfStream)
            Dim readString As String = rdr.ReadLine()

            'NOTE: Don't forget the double quotes.
            'NOTE: Don't use an AddExtension, it'll cause problems at the Form level, like not having the Dock = Top/Bottom/Left/Right properties on the actual Form.
            Try
                Dim xList() As String = readString.Split("\".ToCharArray)
                Dim tempCtrl As Control = caller
                Dim i As Integer = 0

                For i = 0 To xList.Length - 1
                    If i = xList.Length - 1 Then
                        Dim index As Integer = xList(i).IndexOf("=")
                        readString = xList(i).Substring(index + 1).Trim
                        Dim tempType As Type = tempCtrl.GetType

                        Select Case True
                            Case GetType(CheckBox).IsAssignableFrom(tempType)
                                retVals.Add(tempCtrl, readString)

                            Case GetType(ComboBoxEnum).IsAssignableFrom(tempType)
                                Dim tempCombo As ComboBoxEnum = CType(tempCtrl, ComboBoxEnum)

                                index = readString.LastIndexOf(".")
                                Dim s1 As String = readString.Substring(0, index)
                                Dim tempType1 As Type = Type.GetType(s1)
                                Dim tempEnum As [Enum] = [Enum].Parse(tempType1, readString.Substring(index + 1))
                                readString = tempEnum.ToString
                                retVals.Add(tempCombo, readString)

                            Case GetType(System.Windows.Forms.ComboBox).IsAssignableFrom(tempType)
                                Dim tempCombo As System.Windows.Forms.ComboBox = CType(tempCtrl, System.Windows.Forms.ComboBox)

                                index = readString.LastIndexOf(".")
                                Dim s1 As String = readString.Substring(0, index)
                                Dim tempType1 As Type = Type.GetType(s1)
                                ' Unlike the other overload, a value that cannot be converted
                                ' throws here, and the whole line is skipped.
                                readString = Convert.ChangeType(readString.Substring(index + 1), tempType1)
                                retVals.Add(tempCtrl, readString)

                            Case GetType(ColorPickerButton).IsAssignableFrom(tempType)
                                retVals.Add(tempCtrl, readString)

                            Case GetType(RadioButton).IsAssignableFrom(tempType)
                                Dim tempRadioButton As RadioButton = CType(tempCtrl, RadioButton)
                                tempRadioButton.Checked = Boolean.Parse(readString)

                            Case GetType(RichTextBox).IsAssignableFrom(tempType)
                                retVals.Add(tempCtrl, Reflection.ReplaceQualifiers(readString, "\"))

                            Case GetType(TextBox).IsAssignableFrom(tempType)
                                retVals.Add(tempCtrl, Reflection.ReplaceQualifiers(readString, "\"))

                            Case GetType(TeBo).IsAssignableFrom(tempType)
                                Dim tempTeBo As TeBo = CType(tempCtrl, TeBo)
                                tempTeBo.Text = Reflection.ReplaceQualifiers(readString, "\")
                        End Select
                    Else
                        If GetType(SplitContainer).IsAssignableFrom(tempCtrl.GetType) Then
                            Dim splitCont As SplitContainer = CType(tempCtrl, SplitContainer)

                            If xList(i) = "Panel 1" Then
                                tempCtrl = splitCont.Panel1
                            Else
                                tempCtrl = splitCont.Panel2
                            End If
                        Else
                            tempCtrl = tempCtrl.Controls(xList(i))
                        End If
                    End If

                    If tempCtrl Is Nothing Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End While

        rdr.Close()
    End Sub

#End Region

#Region " Write "

    ''' <summary>
    ''' Writes one line per supported control and recurses into children, building the backslash
    ''' path that ReadSettings walks back down.
    ''' </summary>
    Private Sub WriteChildControlSettings(ByVal ctrl As Control, ByVal controlPath As String, ByVal sw As System.IO.StreamWriter)
        Dim tempType As Type = ctrl.GetType()
        Dim newControlPath As String

        If (GetType(SplitContainer).IsAssignableFrom(tempType)) Then
            Dim splitCont As SplitContainer = CType(ctrl, SplitContainer)
            Dim fullControlPath As String

            If (controlPath = "") Then
                fullControlPath = ctrl.Name
            Else
                fullControlPath = controlPath & "\" & ctrl.Name
            End If

            ' The panel segments "Panel 1" and "Panel 2" must match what ReadSettings compares
            ' against.
            newControlPath = fullControlPath & "\Panel 1"

            For Each ctrl1 As Control In splitCont.Panel1.Controls
                WriteChildControlSettings(ctrl1, newControlPath, sw)
            Next

            newControlPath = fullControlPath & "\Panel 2"

            For Each ctrl1 As Control In splitCont.Panel2.Controls
                WriteChildControlSettings(ctrl1, newControlPath, sw)
            Next
        Else
            If (controlPath = "") Then
                newControlPath = ctrl.Name
            Else
                newControlPath = controlPath & "\" & ctrl.Name
            End If

            Select Case True
                Case (GetType(CheckBox).IsAssignableFrom(tempType))
                    Dim tempCheckBox As CheckBox = CType(ctrl, CheckBox)
                    sw.WriteLine(newControlPath & "\Checked = " & tempCheckBox.Checked.ToString())

                Case (GetType(ComboBoxEnum).IsAssignableFrom(tempType))
                    Dim c As ComboBoxEnum = CType(ctrl, ComboBoxEnum)

                    ' No line is written without a selection, so reading leaves that control's
                    ' current selection as it is.
                    If (c.SelectedEnumValue IsNot Nothing) Then
                        sw.WriteLine(newControlPath & "\SelectedEnumValue = " & c.SelectedEnumValue.GetType.AssemblyQualifiedName & "." & c.SelectedEnumValue.ToString)
                    End If

                Case (GetType(System.Windows.Forms.ComboBox).IsAssignableFrom(tempType))
                    Dim c As System.Windows.Forms.ComboBox = CType(ctrl, System.Windows.Forms.ComboBox)

                    If (c.SelectedItem IsNot Nothing) Then
                        ' The item's assembly-qualified type name is stored with its text, so
                        ' ReadSettings can convert the text back to the item's type before
                        ' selecting it.
                        sw.WriteLine(newControlPath & "\SelectedItem = " & c.SelectedItem.GetType.AssemblyQualifiedName & "." & c.SelectedItem.ToString)
                    End If

                Case GetType(ColorPickerButton).IsAssignableFrom(tempType)
                    Dim br As ColorPickerButton = CType(ctrl, ColorPickerButton)
                    sw.WriteLine(newControlPath & "\SelectedColor = " & br.SelectedColor.ToString())

                Case GetType(RadioButton).IsAssignableFrom(tempType)
                    Dim tempRadioButton As RadioButton = CType(ctrl, RadioButton)
                    sw.WriteLine(newControlPath & "\Checked = " & tempRadioButton.Checked.ToString())

                Case GetType(RichTextBox).IsAssignableFrom(tempType)
                    Dim tempRichTextBox As RichTextBox = CType(ctrl, RichTextBox)
                    sw.WriteLine(newControlPath & "\Text = " & Reflection.GetQualifiedString(tempRichTextBox.Text, "\"))

                Case GetType(TextBox).IsAssignableFrom(tempType)
                    Dim tempTextBox As TextBox = CType(ctrl, TextBox)
                    sw.WriteLine(newControlPath & "\Text = " & Reflection.GetQualifiedString(tempTextBox.Text, "\"))

                Case GetType(TeBo).IsAssignableFrom(tempType)
                    Dim tempTeBo As TeBo = CType(ctrl, TeBo)
                    sw.WriteLine(newControlPath & "\Text = " & Reflection.GetQualifiedString(tempTeBo.Text, "\"))
            End Select

            ' Children are visited even when the control itself matched a case, so nested
            ' containers such as panels and group boxes are covered.
            For Each ctrl1 As Control In ctrl.Controls
                WriteChildControlSettings(ctrl1, newControlPath, sw)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the version header followed by one entry per named property, in the format
    ''' ReadProperties expects.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub WriteProperties(ByVal caller As Control, ByVal ver As Version, ByVal ParamArray propertyNames As String())
        Dim settingsPath As String = ""

        If Not caller.GetSettingsFilePath("Properties", settingsPath) Then
            Return
        End If

        ' The StreamWriter replaces any existing file, so each write is a full snapshot.
        Dim sw As New System.IO.StreamWriter(settingsPath)

        ' ReadProperties splits this header at the colon, so the version text itself must contain
        ' no colon.
        sw.WriteLine("Version: " & ver.ToString)

        For Each s As String In propertyNames
            Reflection.WritePropertyValue(sw, caller, s)
        Next

        sw.Close()
    End Sub

    ''' <summary>
    ''' Paths start at each direct child of the caller, matching ReadSettings, which starts its
    ''' search from the caller.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub WriteSettings(ByVal caller As Control)
        Dim settingsPath As String = ""

        If Not caller.GetSettingsFilePath("", settingsPath) Then
            Return
        End If

        Dim sw As New System.IO.StreamWriter(settingsPath)

        For Each ctrl As Control In caller.Controls
            WriteChildControlSettings(ctrl, "", sw)
        Next

        sw.Close()
    End Sub

    ''' <summary>
    ''' Only the listed controls are saved; each must be a direct child of the caller, because
    ''' ReadSettings resolves the first path segment through caller.Controls.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub WriteSettings(ByVal caller As Control, ByVal ParamArray childControls As Control())
        Dim settingsPath As String = ""

        If Not caller.GetSettingsFilePath("", settingsPath) Then
            Return
        End If

        Dim sw As New System.IO.StreamWriter(settingsPath)

        For Each ctrl As Control In childControls
            WriteChildControlSettings(ctrl, "", sw)
        Next

        sw.Close()
    End Sub

#End Region

#End Region

#Region " Redraw "

    Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ResumeChildrenRedraw(ByVal caller As Control, ByVal suppressRefresh As Boolean)
        For Each ctrl As Control In caller.Controls
            ctrl.ResumeRedraw(Not ctrl.Visible)
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ResumeRedraw(ByVal caller As Control, ByVal suppressRefresh As Boolean)
        ' A control hidden after SuspendRedraw must still be resumed, so hidden controls are
        ' resumed as well, only without a refresh.
        If Not caller.Visible Then
            suppressRefresh = True
        End If

        Dim tempType As Type = caller.GetType

        ' ProgressBar and TextBox are skipped here exactly as in SuspendRedraw, keeping
        ' SuspendLayout and ResumeLayout calls paired.
        If GetType(ProgressBar).IsAssignableFrom(tempType) Then
            Exit Sub
        End If

        If GetType(TextBox).IsAssignableFrom(tempType) Then
            Exit Sub
        End If

        ' Undoes SuspendRedraw (layout is used instead of the Windows redraw message, which Mono
        ' does not have).
        caller.ResumeLayout()

        ' Invalidate followed by Refresh forces an immediate repaint rather than waiting for the
        ' next paint cycle.
        If Not suppressRefresh Then
            caller.Invalidate()
            caller.Refresh()
        End If

        ' Recursing after the parent has resumed mirrors SuspendRedraw, which suspends the parent
        ' before its children.
        caller.ResumeChildrenRedraw(suppressRefresh)
    End Sub

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SuspendChildrenRedraw(ByVal caller As Control)
        For Each ctrl As Control In caller.Controls
            ctrl.SuspendRedraw()
        Next
    End Sub

    ''' <summary>
    ''' Must be matched by ResumeRedraw on the same control, which walks the same subtree and undoes
    ''' each SuspendLayout.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SuspendRedraw(ByVal caller As Control)
        ' Hidden controls are skipped. ResumeRedraw resumes hidden ones too, so none is left
        ' suspended when it was hidden in between.
        If Not caller.Visible Then Exit Sub
        Dim tempType As Type = caller.GetType

        If GetType(ProgressBar).IsAssignableFrom(tempType) Then
            Exit Sub
        End If

        If GetType(TextBox).IsAssignableFrom(tempType) Then
            Exit Sub
        End If

        ' Layout suspensions nest, so suspending twice needs two resumes before layout runs again.
        caller.SuspendLayout()

        caller.SuspendChildrenRedraw()
    End Sub

#End Region

#Region " TryInvoke "

    ''' <summary>
    ''' An extension method which invokes Control.BeginInvoke(Delegate) only when it's detected that the Control exists and is hosted by the active process.
    ''' </summary>
    ''' <param name="caller">The Control that is invoking.</param>
    ''' <param name="method">A Delegate to a method that takes parameters of the same number and type that are contained in args.</param>
    ''' <returns>The result of the underlying "BeginInvoke" call.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function TryBeginInvoke(ByVal caller As Control, ByVal method As [Delegate]) As IAsyncResult
        ' Queues the delegate on the UI thread without waiting; Nothing is returned when the
        ' control has no handle, is disposed, or BeginInvoke threw.
        Dim result As IAsyncResult = Nothing

        ' BeginInvoke needs a created handle, and the disposal checks avoid posting to a dying
        ' control; any race left over is caught below.
        If caller.IsHandleCreated AndAlso Not caller.IsDisposed AndAlso Not caller.Disposing Then
            Try
                result = caller.BeginInvoke(method)
            Catch
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' An extension method which invokes Control.BeginInvoke(Delegate, Object()) only when it's detected that the Control exists and is hosted by the active process.
    ''' </summary>
    ''' <param name="caller">The Control that is invoking.</param>
    ''' <param name="method">A Delegate to a method that takes parameters of the same number and type that are contained in args.</param>
    ''' <param name="args">An array of objects to pass as arguments to the given method. This can be a null reference (Nothing in Visual Basic) if the method does not take any arguments.</param>
    ''' <returns>The result of the underlying "BeginInvoke" call.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function TryBeginInvoke(ByVal caller As Control, ByVal method As [Delegate], ByVal ParamArray args As Object()) As IAsyncResult
        Dim result As IAsyncResult = Nothing

        If caller.IsHandleCreated AndAlso Not caller.IsDisposed AndAlso Not caller.Disposing Then
            Try
                result = caller.BeginInvoke(method, args)
            Catch
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' An extension method which invokes Control.Invoke(Delegate) only when it's detected that the Control exists and is hosted by the active process.
    ''' </summary>
    ''' <param name="caller">The Control that is invoking.</param>
    ''' <param name="method">A Delegate to a method that takes parameters of the same number and type that are contained in args.</param>
    ''' <returns>The result of the underlying "Invoke" call.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function TryInvoke(ByVal caller As Control, ByVal method As [Delegate]) As Object
        Dim result As Object = Nothing

        If caller.IsHandleCreated AndAlso Not caller.IsDisposed AndAlso Not caller.Disposing Then
            Try
                ' Invoke blocks until the UI thread runs the delegate; a Nothing result cannot be
                ' told apart from a skipped or failed call.
                result = caller.Invoke(method)
            Catch
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' An extension method which invokes Control.Invoke(Delegate, Object()) only when it's detected that the Control exists and is hosted by the active process.
    ''' </summary>
    ''' <param name="caller">The Control that is invoking.</param>
    ''' <param name="method">A Delegate to a method that takes parameters of the same number and type that are contained in args.</param>
    ''' <param name="args">An array of objects to pass as arguments to the given method. This can be a null reference (Nothing in Visual Basic) if the method does not take any arguments.</param>
    ''' <returns>The result of the underlying "Invoke" call.</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function TryInvoke(ByVal caller As Control, ByVal method As [Delegate], ByVal ParamArray args As Object()) As Object
        Dim result As Object = Nothing

        If caller.IsHandleCreated AndAlso Not caller.IsDisposed AndAlso Not caller.Disposing Then
            Try
                result = caller.Invoke(method, args)
            Catch
            End Try
        End If

        Return result
    End Function

#End Region

#End Region

End Module
