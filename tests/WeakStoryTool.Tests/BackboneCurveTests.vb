Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' The backbone curve that the custom assembly form builds with "Create from Template" and drapes
''' over the assembly's own curve, and the library's YULR backbone curve.
''' </summary>
Public Class BackboneCurveTests

    ''' <summary>
    ''' The box's text deleted and text typed in its place, key by key as its window receives them.
    ''' </summary>
    Private Shared Sub Retype(box As WF.Control, text As String)
        box.Focus()
        Dim msgs As New List(Of WF.Message) From {WF.Message.Create(box.Handle, CInt(WM_MessageEnum.KeyDown), New IntPtr(CInt(WF.Keys.End)), IntPtr.Zero)}
        For i As Integer = 1 To box.Text.Length
            msgs.Add(WF.Message.Create(box.Handle, CInt(WM_MessageEnum.KeyDown), New IntPtr(CInt(WF.Keys.Back)), IntPtr.Zero))
        Next
        For Each c As Char In text
            msgs.Add(WF.Message.Create(box.Handle, CInt(WM_MessageEnum.Char), New IntPtr(AscW(c)), IntPtr.Zero))
        Next
        For Each m As WF.Message In msgs
            GetType(WF.Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {m})
        Next
    End Sub

    <Fact>
    Public Sub TemplateCurveMatchedOntoAnotherCurve()
        Dim template As BackboneCurve = BackboneCurve.CreateFromTemplate(100, 50, 2, 60)
        Dim dest As New BackboneCurve()
        Dim liveForces As Double() = dest.Forces

        BackboneCurve.Match(template, dest)

        ' Origin, yield point at Fy / K, ultimate point, then steps of half the yield deformation at Fu.
        Assert.Equal(New Double() {0, 0.5, 2, 2.25, 2.5, 2.75, 3, 3.25, 3.5, 3.75}, dest.Deformations)
        Assert.Equal(New Double() {0, 50, 60, 60, 60, 60, 60, 60, 60, 60}, dest.Forces)
        ' Match copies into the existing arrays, so an array taken earlier sees the values.
        Assert.Same(liveForces, dest.Forces)
        Assert.Equal(0.5, dest(1))
    End Sub

    ''' <summary>
    ''' Create from Template: an ultimate strength refused on leaving its box (20, not above the
    ''' yield strength 25) and then typed back to the accepted 35 builds the curve with 35.
    ''' </summary>
    <Fact>
    Public Sub TemplateStrengthTypedBackAfterRefusalBuildsCurveWithIt()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Tool(mf, "bView1").PerformClick()
            Find(Of WF.Button)(d, "bAddNew").PerformClick()
            Dim a As SheathingAssembly = d.SheathingAssemblies(0)
            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.CustomBackbone
            OnDialog(Of CustomAssemblyForm)(
                Sub(f)
                    OnDialog(Of BackboneTemplateForm)(
                        Sub(t)
                            Dim fu As NumericTextBox = Find(Of NumericTextBox)(t, "tbFU")
                            Retype(fu, "20")
                            ' Leaving the box validates it; the refusal keeps the focus there.
                            Find(Of NumericTextBox)(t, "tbFY").Focus()
                            Assert.True(fu.Focused)
                            Retype(fu, "35")
                            Find(Of NumericTextBox)(t, "tbFY").Focus()
                            Find(Of WF.Button)(t, "OK_Button").PerformClick()
                        End Sub, Sub() Find(Of WF.Button)(f, "bTemplate").PerformClick())
                    Find(Of WF.Button)(f, "bOK").PerformClick()
                End Sub, Sub()
                             Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
                             ClickCellButton(g, g.Columns("Assembly").Index, 0)
                         End Sub)
            ' The template's other defaults: K 30, Fy 25, Du 5.
            Assert.Equal(BackboneCurve.CreateFromTemplate(30, 25, 5, 35).Forces, a.Backbone.Forces)
        End Using
    End Sub

    ''' <summary>
    ''' A new YULR curve is symmetric: its positive side holds the same defaults as its negative
    ''' side, so the curve validates and mirrors itself.
    ''' </summary>
    <Fact>
    Public Sub DefaultYulrCurveIsSymmetricAndValid()
        Dim b As New BackboneCurveYULR
        b.Name = "default"
        Assert.True(b.IsValid, b.ValidationLog)
        Assert.Equal(b.FU0, b.FU1)
        Assert.Equal(0.1375, BackboneCurveYULR.GetForceAt(b, 0.0225), 9)
        Assert.Equal(-0.1375, BackboneCurveYULR.GetForceAt(b, -0.0225), 9)
    End Sub

    ''' <summary>
    ''' A cloned ground record sums with its original, and the SRSS of two records sums over all
    ''' their steps.
    ''' </summary>
    <Fact>
    Public Sub ClonedAndCombinedRecordsSumOverTheirSteps()
        Dim r As ResponseRecord = ResponseRecord.GetNewResponseRecord("a", 0.01, {0.3, -0.4, 0.5})

        Dim sum As ResponseRecord = ResponseRecord.GetSumOfRecords(CType(r.Clone(), ResponseRecord), r)
        Assert.Equal(1.0, sum(2), 10)
        Dim srss As ResponseRecord = ResponseRecord.SRSS(r, r, "b")
        Assert.Equal(0.02, srss.Duration, 10)
        Assert.Equal(3, ResponseRecord.GetSumOfRecords(srss, r).TimeSteps)
    End Sub

    ''' <summary>
    ''' A custom backbone written and read back under a decimal-comma culture keeps its drifts and
    ''' forces, and a custom retrofit curve with no forces at all is not valid.
    ''' </summary>
    <Fact>
    Public Sub CustomBackboneReadBackUnderDecimalCommaCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Dim a As New SheathingAssembly(d), b As New SheathingAssembly(d)
            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.Retrofit Or SheathingAssembly.AssemblyTypeEnum.CustomBackbone
            Assert.False(a.IsValid)
            BackboneCurve.Match(BackboneCurve.CreateFromTemplate(100, 50, 2, 60), a.Backbone)
            b.AssemblyType = SheathingAssembly.AssemblyTypeEnum.CustomBackbone
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Dim ms As New IO.MemoryStream
                Dim sw As New IO.StreamWriter(ms)
                a.WriteSpecialData(sw)
                sw.Flush()
                ms.Position = 0
                b.ReadSpecialData(New IO1.Rdr(ms))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            Assert.Equal(a.Backbone.Deformations, b.Backbone.Deformations)
            Assert.Equal(a.Backbone.Forces, b.Backbone.Forces)
        End Using
    End Sub

    ''' <summary>
    ''' OK in the custom backbone dialog, with the fixed length left as it was, keeps that length.
    ''' </summary>
    <Fact>
    Public Sub CustomAssemblyDialogOkKeepsFixedLength()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
            d.SheathingAssemblies.Add(a)
            a.AssemblySpec = "WSP"
            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.CustomBackbone
            a.FixedLength = 96
            OnDialog(Of CustomAssemblyForm)(Sub(f) Find(Of WF.Button)(f, "bOK").PerformClick(),
                                            Sub() Call New CustomAssemblyForm().ShowDialog(d, a))
            Assert.Equal(96.0, a.FixedLength)
        End Using
    End Sub
End Class
