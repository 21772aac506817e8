''' <summary>
''' Creates a Vector textbox.
''' </summary>
''' <remarks></remarks>
Public Class VectorTextBox
    Inherits ValidatingTextBox

    Private lDefaultUnits As Units
    Private lDefaultUnitsString As String = ""
    Private lFormat As String = ""
    Private lRowBound As Int32 = 1
    ''' <summary>
    ''' Holds the vector parsed from the text. It is refilled by each parse in OnValidating and
    ''' OnNotValidated, and replaced outright when RowBound or an incoming vector's size changes.
    ''' </summary>
    Private lVector As New Vector(1)

    Public Sub New()

    End Sub

    <ComponentModel.BrowsableAttribute(False)>
    Public Property DefaultUnits() As Units
        Get
            Return lDefaultUnits
        End Get
        Set(ByVal value As Units)
            lDefaultUnits = value
            ' The string form is kept in step so that either property reads back the same units;
            ' Nothing gives an empty string.
            If value Is Nothing Then lDefaultUnitsString = "" Else lDefaultUnitsString = value.ToString
        End Set
    End Property

    <ComponentModel.BrowsableAttribute(True),
        ComponentModel.Category("Custom")>
    Public Property DefaultUnitsString() As String
        Get
            Return lDefaultUnitsString
        End Get

        Set(ByVal value As String)
            lDefaultUnitsString = value
            lDefaultUnits = Units.GetUnits(lDefaultUnitsString)
        End Set
    End Property

    Public Property Format() As String
        Get
            Return lFormat
        End Get
        Set(ByVal value As String)

            lFormat = value
        End Set
    End Property

    Public Property RowBound() As Int32
        Get
            Return lRowBound
        End Get
        Set(ByVal value As Int32)
            lRowBound = value
            ' A new vector of the new size replaces the parsed values, and the displayed text is
            ' not changed.
            lVector = New Vector(lRowBound)
        End Set
    End Property

    Public ReadOnly Property Vector() As VectorBase
        Get
            Return lVector.Clone
        End Get
    End Property

    Protected Overridable Function GetFormattedText() As String
        Return GetFormattedText(lVector)
    End Function


    Public Overridable Function GetFormattedText(ByVal v As VectorBase) As String
        Dim str As String = ""
        If Format <> "" Then str = Format
        ' Any of the characters {}()[] at either end are trimmed off, so bracketed output from
        ' ToString shows bare.
        Return v.ToString(str, DefaultUnits, DefaultUnits).Trim("{}()[]".ToCharArray)
    End Function

    Protected Overrides Sub OnButtonMouseClick(e As System.Windows.Forms.MouseEventArgs)
        ' The clipboard gets Vector.ToString with no format or units, which may differ from the
        ' text shown.
        Clipboard.SetText(Vector.ToString)
        MyBase.OnButtonMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)

        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As System.EventArgs)

        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnNotValidated(ByVal e As EventArgs)
        MyBase.OnNotValidated(e)
        ' OnValidating parsed the rejected entry into lVector, so reparsing the restored text
        ' brings lVector back in line with what the box shows.
        VectorBase.TryParse(Text, lVector, lDefaultUnits, lDefaultUnits)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        MyBase.OnValidated(e)
        ' The accepted entry is redisplayed in the standard format, and SetTextWithoutValidation
        ' records that form as the accepted text.
        Me.SetTextWithoutValidation(GetFormattedText)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Text = lOldText Then Exit Sub
        Dim msg As String = ""
        If Not VectorBase.IsValidString(Text, lRowBound, lDefaultUnits) Then
            msg = "Could not parse string to vector."
            e.Cancel = True
        End If
        VectorBase.TryParse(Text, lVector, lDefaultUnits, lDefaultUnits)
        If msg <> "" Then Me.SetError(msg)
        If Not e.Cancel Then MyBase.OnValidating(e)

    End Sub

    Public Sub SetTextToNull()
        ' Clears both the box and the accepted text, while lVector keeps its values.
        SetTextWithoutValidation("")
    End Sub

    Public Sub SetVector(ByVal v As VectorBase)
        If v.RowBound <> lVector.RowBound Then lVector = New Vector(v.RowBound)
        ' Goes through the Text setter, so the vector is validated, parsed into lVector and
        ' reformatted like typed input. If that text is already shown, nothing happens.
        Me.Text = v.ToString
    End Sub

    Public Sub SetVectorWithoutValidation(ByVal v As VectorBase)
        If v.RowBound <> lVector.RowBound Then lVector = New Vector(v.RowBound)
        ' Copies v into lVector and shows it formatted, with no validation.
        VectorBase.Assign(v, lVector)
        Me.SetTextWithoutValidation(GetFormattedText)
    End Sub

End Class
