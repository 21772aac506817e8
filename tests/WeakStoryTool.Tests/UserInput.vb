Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' The program and its TormeVex panels driven as the user drives them: responses typed on a panel's
''' console, keys, clicks on drawing points; entities added to its current list; toolbar items,
''' designer controls and fields read by name.
''' </summary>
Friend Module UserInput

    Private Const bf As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Function NewPanel() As TormeVex.CadPanel
        Dim cp As New TormeVex.CadPanel With {.Size = New Size(400, 400)}
        cp.RegisterDefaultCommands()
        Return cp
    End Function

    ''' <summary>
    ''' The entity added to the panel's current list, and the view zoomed to show all.
    ''' </summary>
    Function Add(Of T As eEntity)(cp As TormeVex.CadPanel, e As T) As T
        cp.CurrentEntityList.Open()
        cp.CurrentEntityList.Add(e)
        cp.CurrentEntityList.Close()
        cp.ZoomExtents(True)
        Return e
    End Function

    ''' <summary>
    ''' A line added to the panel's current list.
    ''' </summary>
    Function AddLine(cp As TormeVex.CadPanel, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As eLine
        Dim l As New eLine(cp.CurrentEntityList)
        l.Open()
        Vector2d.Assign(New Vector2d(x0, y0), l.Point0)
        Vector2d.Assign(New Vector2d(x1, y1), l.Point1)
        l.Close()
        Return Add(cp, l)
    End Function

    Function AddShape(cp As TormeVex.CadPanel, ParamArray xy As Double()) As eShape
        Dim shp As New eShape(cp.CurrentEntityList)
        shp.Open()
        For i As Integer = 0 To xy.Length - 1 Step 2
            shp.AddPoint(New Vector2d(xy(i), xy(i + 1)))
        Next
        shp.Close()
        Return Add(cp, shp)
    End Function

    ''' <summary>
    ''' A shape through the points xy whose point at gripIndex is the grip of an arc.
    ''' </summary>
    Function AddShapeWithArc(cp As TormeVex.CadPanel, gripIndex As Integer, ParamArray xy As Double()) As eShape
        Dim shp As eShape = AddShape(cp, xy)
        cp.CurrentEntityList.Open()
        shp.Open()
        Assert.True(DirectCast(shp.EntityClass, IcArcData).SetArcSegment(shp, shp.Points(gripIndex)))
        Assert.True(shp.Close())
        cp.CurrentEntityList.Close()
        Return shp
    End Function

    ''' <summary>
    ''' What the console sends for each response typed and Enter pressed.
    ''' </summary>
    Sub Enter(cp As TormeVex.CadPanel, ParamArray responses As String())
        For Each r As String In responses
            Issue(cp, r, ConsoleControlEnum.Enter)
        Next
    End Sub

    ''' <summary>
    ''' A list entry typed in the console, which filters the list, and Enter pressed.
    ''' </summary>
    Sub Choose(cp As TormeVex.CadPanel, entry As String)
        cp.Console.AppendText(entry)
        Issue(cp, entry, ConsoleControlEnum.Enter)
    End Sub

    Sub Issue(cp As TormeVex.CadPanel, response As String, control As ConsoleControlEnum)
        Dim e As New ConsoleEventArgs(cp.ConsolePrompt, response, control, Keys.Enter)
        GetType(TextBoxConsole).GetMethod("OnCommandIssued", bf).Invoke(cp.Console, {e})
    End Sub

    ''' <summary>
    ''' A key pressed in the console: on an empty prompt, a command's option key such as R for radius.
    ''' </summary>
    Sub Key(cp As TormeVex.CadPanel, k As Keys)
        Dim m As Message = Message.Create(cp.Console.Handle, CInt(WM_MessageEnum.KeyDown), New IntPtr(CInt(k)), IntPtr.Zero)
        GetType(TextBoxConsole).GetMethod("WndProc", bf).Invoke(cp.Console, {m})
    End Sub

    ''' <summary>
    ''' The mouse moved to a drawing point and clicked there.
    ''' </summary>
    Sub Click(cp As TormeVex.CadPanel, x As Double, y As Double)
        Mouse(cp, MouseButtons.Left, x, y, "OnMouseMove", "OnMouseDown", "OnMouseUp")
    End Sub

    ''' <summary>
    ''' The mouse button pressed on a drawing point, without moving there first.
    ''' </summary>
    Sub Press(cp As TormeVex.CadPanel, x As Double, y As Double)
        Mouse(cp, MouseButtons.Left, x, y, "OnMouseDown")
    End Sub

    ''' <summary>
    ''' The given mouse events with a button at a drawing point.
    ''' </summary>
    Sub Mouse(cp As TormeVex.CadPanel, button As MouseButtons, x As Double, y As Double, ParamArray events As String())
        Dim pt As PointF = cp.ToPCS(x, y)
        Dim e As New MouseEventArgs(button, 1, CInt(pt.X), CInt(pt.Y), 0)
        For Each m As String In events
            GetType(Control).GetMethod(m, bf).Invoke(cp, {e})
        Next
    End Sub

    ''' <summary>
    ''' A designer control or non-public field or property by name, declared on the object's type
    ''' or one of its bases.
    ''' </summary>
    Function M(o As Object, name As String) As Object
        Dim t As Type = o.GetType
        Do While t.GetField(name, bf) Is Nothing AndAlso t.GetProperty(name, bf) Is Nothing
            t = t.BaseType
        Loop
        If t.GetField(name, bf) Is Nothing Then Return t.GetProperty(name, bf).GetValue(o, Nothing)
        Return t.GetField(name, bf).GetValue(o)
    End Function

    ''' <summary>
    ''' A toolbar or menu item of the program's main form by name.
    ''' </summary>
    Function Tool(mf As WeakStoryTool.MainForm, name As String) As ToolStripItem
        Return CType(M(mf, name), ToolStripItem)
    End Function

    ''' <summary>
    ''' A designer control by name, at any depth below c.
    ''' </summary>
    Function Find(Of T As Control)(c As Control, name As String) As T
        Return CType(c.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs act on the dialog of type T once show has opened it modally (and ready says so); a
    ''' dialog that act leaves open is closed, so no modal loop stays behind.
    ''' </summary>
    Sub OnDialog(Of T As Form)(act As Action(Of T), show As Action, Optional ready As Func(Of T, Boolean) = Nothing)
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
        Dim err As Exception = Nothing
        AddHandler tm.Tick, Sub()
                                ' Forms left open by other tests are passed over.
                                Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible AndAlso (ready Is Nothing OrElse ready(x)))
                                If f Is Nothing Then Return
                                ' Mono raises Shown through the message queue: let it run first.
                                tm.Stop()
                                For i As Integer = 1 To 10 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
                                Try
                                    act(f)
                                Catch ex As Exception
                                    err = ex
                                Finally
                                    If f.Visible Then f.Close()
                                End Try
                            End Sub
        tm.Start()
        show()
        tm.Dispose()
        ' Thrown here, not in the dialog's message loop, where Mono ends the whole process on it.
        If err IsNot Nothing Then Throw err
    End Sub

    ''' <summary>
    ''' A click on the "..." button at the right end of a painted grid cell.
    ''' </summary>
    Sub ClickCellButton(g As System.Windows.Forms.DataGridView, col As Integer, row As Integer)
        g.Refresh()
        Dim size As Size = g.GetCellDisplayRectangle(col, row, False).Size
        Dim e As New DataGridViewCellMouseEventArgs(col, row, size.Width - 10, size.Height \ 2, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        GetType(System.Windows.Forms.DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {e})
    End Sub

    Sub Raise(o As Object, method As String, e As EventArgs)
        o.GetType.GetMethod(method, bf).Invoke(o, {e})
    End Sub

    ''' <summary>
    ''' Text typed into a box and accepted, as when the user leaves it.
    ''' </summary>
    Sub Type(box As Object, text As String)
        box.Text = text
        Raise(box, "OnValidating", New System.ComponentModel.CancelEventArgs)
        Raise(box, "OnValidated", EventArgs.Empty)
    End Sub

End Module
