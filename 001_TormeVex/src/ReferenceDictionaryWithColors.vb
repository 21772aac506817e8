Imports MainClassLibrary
''' <summary>
''' Base for named dictionaries whose items carry a fore and back color plus alternate versions of
''' both. New items get colors stepped along the hue circle so that items of one dictionary stay
''' distinguishable when drawn over each other.
''' </summary>
Public MustInherit Class ReferenceDictionaryWithColors(Of T As {Class, IReferenceWithColors})
    Inherits ReferenceDictionary(Of T)
    Implements IReferenceDictionaryWithColors

    Protected lDrawItemHandler As DrawItemHandler
    ''' <summary>
    ''' Names of the properties used for IO. The IOPropertyNames getter hands out a clone, so
    ''' callers cannot edit this array.
    ''' </summary>
    Protected lIOPropertyNames() As String = {"Name", "BackColor", "BackColorAlternate", "ForeColor", "ForeColorAlternate"}

    Public Overridable ReadOnly Property CadPanelPropertyName As String Implements IReferenceDictionaryWithColors.CadPanelPropertyName
        Get
            Return MyBase.Name
        End Get
    End Property

    Public ReadOnly Property DrawItemHandler As DrawItemHandler Implements IReferenceDictionaryWithColors.DrawItemHandler
        Get
            Return lDrawItemHandler
        End Get
    End Property

    Public Overrides ReadOnly Property IOPropertyNames As String()
        Get
            ' return a copy to prevent external modification:
            Return DirectCast(lIOPropertyNames.Clone, String())
        End Get
    End Property

    Public Function ApplyLayerColorOverride(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean Implements IReferenceDictionaryWithColors.ApplyLayerColorOverride
        ' returns True if override was applied.
        ' returns false and takes no action if black background or no color provider is present:

        If args.BackgroundColor.ToArgb = Color.Black.ToArgb Then Return False

        Dim reference As IReferenceWithColors = GetColorProvider(e)
        If reference Is Nothing Then Return False

        ' Pens come from the layer only when none exist yet, so LinePen is set before its color is
        ' overwritten below.
        If args.LinePen Is Nothing Then eEntity.SetPens(e.Layer, args)

        If args.UseAlternateColors Then
            args.FillBrush.Color = reference.BackColorAlternate
            args.LinePen.Color = reference.ForeColorAlternate
        Else
            args.FillBrush.Color = reference.BackColor
            args.LinePen.Color = reference.ForeColor
        End If

        ' This runs after the override colors are set, so UI state adjustments apply on top of
        ' them rather than being replaced.
        EntityUIState.AdjustColors(e.EntityUIState, args)

        Return True
    End Function

    Protected MustOverride Function GetColorProvider(ByVal e As eEntity) As IReferenceWithColors

    ''' <summary>
    ''' Every new item passes through SetItemColors, so subclasses only construct the item in
    ''' GetNewItemInternal and never assign colors.
    ''' </summary>
    Public Overrides Function GetNewItem() As IReference
        Dim output As IReferenceWithColors = GetNewItemInternal()
        SetItemColors(output)
        Return output
    End Function

    Protected Overrides Function GetNewItem(ByVal classIdentifier As String) As IReference
        Dim output As IReferenceWithColors = GetNewItemInternal(classIdentifier)
        SetItemColors(output)
        Return output
    End Function

    Protected MustOverride Function GetNewItemInternal() As IReferenceWithColors

    ''' <summary>
    ''' By default the class identifier is ignored and the parameterless overload is used.
    ''' </summary>
    Protected Overridable Function GetNewItemInternal(ByVal classIdentifier As String) As IReferenceWithColors
        Return GetNewItemInternal()
    End Function

    Public Sub New(ByVal cp As CadPanel, ByVal name As String)
        MyBase.New(cp, name)

        lDrawItemHandler = New DrawItemHandler(Me)

    End Sub

    Private Sub SetItemColors(ByVal item As IReferenceWithColors)
        ' assigns colors to a new item for this dictionary.
        ' The idea is to try to keep them unique so that they can be seen (not hidden)
        ' on each other.  Colors in different dictionaries can be same.
        Dim scheme As HueEnum
        Dim reference As IReferenceWithColors
        Dim luminescence As LuminescenceEnum

        ' if this is the first item, start with a bright hue (red):
        If Count = 0 Then
            ' Hue 0, saturation 80; the back color uses half the fore lightness (25 against 50),
            ' so it is darker.
            item.ForeColor = Color1.FromHSL(0, 80, 50, 255)
            item.BackColor = Color1.FromHSL(0, 80, 25, 255)
        Else
            ' set colors similar to existing colors, but incremented 50 on the hue spectrum:
            reference = Last
            ' Colors step from the last item only, not from all items. For example, a last fore
            ' color at hue 100 gives hue 150 for the new item.
            Color1.GetClosestColorScheme(reference.ForeColor, scheme, luminescence)
            ' A scheme of -1 means no close scheme was found for the last fore color.
            If scheme = -1 Then
                ' not found: start with red again:
                item.ForeColor = Color1.FromHSL(0, 80, 50, 255)
                item.BackColor = Color1.FromHSL(0, 80, 25, 255)
            Else
                item.ForeColor = Color1.IncrementHue(reference.ForeColor, 50)
                item.BackColor = Color1.IncrementHue(reference.BackColor, 50)
            End If
        End If

        ' opposite luminescence for alternate (combination):
        item.ForeColorAlternate = Color1.InvertLuminescence(item.ForeColor)
        item.BackColorAlternate = Color1.InvertLuminescence(item.BackColor)

    End Sub

    Public MustOverride Function GetAffectedClasses() As IEnumerable(Of eEntity.cEntity) Implements IReferenceDictionaryWithColors.GetAffectedClasses

End Class

''' <summary>
''' DrawItem handler for list and combo boxes over a dictionary with colors: a swatch in the item's
''' back color outlined in its fore color (alternate colors when the panel shows them), then the name.
''' </summary>
Public Class DrawItemHandler
    Private dictionary As IReferenceDictionary

    Public Sub New(ByVal dict As IReferenceDictionary)
        dictionary = dict
    End Sub

    Public Sub DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= dictionary.Count Then Exit Sub
        Dim item As IReferenceWithColors = dictionary(e.Index)
        Dim swatch As New Rectangle(e.Bounds.X + 2, e.Bounds.Y + 2, 30, e.Bounds.Height - 4)
        Dim alt As Boolean = dictionary.CadPanel.DisplayAlternateColors
        Using b As New SolidBrush(If(alt, item.BackColorAlternate, item.BackColor)), p As New Pen(If(alt, item.ForeColorAlternate, item.ForeColor))
            e.Graphics.FillRectangle(b, swatch)
            e.Graphics.DrawRectangle(p, swatch)
        End Using
        Using b As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(item.Name, e.Font, b, swatch.Right + 4, e.Bounds.Y)
        End Using
        e.DrawFocusRectangle()
    End Sub
End Class
