''' <summary>
''' Splits a string into runs of digits and runs of other characters so strings sort in natural
''' order, with digit runs compared by value. Setting Text or calling the text constructor runs
''' Analyze, which rebuilds the Atom list, and CompareTo then walks two lists pairwise. Numeric
''' atoms sort before text atoms. When every shared position ties, the string with fewer atoms comes
''' first, and "file2" precedes "file10" because 2 &lt; 10. The isDashNumeric flag is fixed at
''' construction and lets a dash that follows a non-digit and precedes a digit start a negative
''' number.
''' </summary>
Public Class AlphaNumericComparable
    Implements IComparable(Of AlphaNumericComparable)

    ''' <summary>
    ''' One run of the analysed text. An atom is flagged numeric while it is built, and it keeps the
    ''' flag only if its whole text parses as a Double.
    ''' </summary>
    Public Class Atom
        Implements IComparable(Of Atom)

#Region "Variables"
#End Region

#Region "Properties"

        Private lIsNumber As Boolean
        Public Property IsNumber As Boolean
            Get
                Return lIsNumber
            End Get
            Friend Set(value As Boolean)
                lIsNumber = value
            End Set
        End Property

        Friend lNumber As Double
        Public ReadOnly Property Number As Double
            Get
                Return lNumber
            End Get
        End Property
        Friend lNumberFormat As String = ""
        Public ReadOnly Property NumberFormat As String
            Get
                Return lNumberFormat
            End Get
        End Property

        Friend lText As String
        Public ReadOnly Property Text As String
            Get
                Text = lText
            End Get
        End Property

        Public Function CompareTo(other As Atom) As Integer Implements IComparable(Of Atom).CompareTo
            ' Numeric atoms always sort before text atoms. Two numeric atoms compare by value, so
            ' "01" and "1" tie. Two text atoms use String.CompareTo, which follows the current
            ' culture.
            If lIsNumber AndAlso other.lIsNumber Then
                Return lNumber.CompareTo(other.lNumber)
            ElseIf lIsNumber Then
                Return -1
            ElseIf other.lIsNumber Then
                Return 1
            Else
                Return lText.CompareTo(other.lText)
            End If
        End Function

#End Region

#Region "Methods"
        Friend Sub New(ch As Char)
            If numChars.Contains(ch) Then
                lIsNumber = True
            End If
            lText = ch
        End Sub

        ''' <summary>
        ''' Flags a digit as numeric. A dash is flagged only when dash handling is on, the previous
        ''' character is not a digit and the next one is. So in "a-4" the dash starts the number -4,
        ''' but in "3-4" it does not.
        ''' </summary>
        Friend Sub New(ch As Char, prevChar As Char, nextChar As Char, isDashNumeric As Boolean)
            If numChars.Contains(ch) OrElse (ch = "-" AndAlso isDashNumeric AndAlso Not numChars.Contains(prevChar) AndAlso numChars.Contains(nextChar)) Then
                lIsNumber = True
            End If
            lText = ch
        End Sub

        Public Overrides Function ToString() As String
            ' Negating lIsNumber turns True (-1 in Visual Basic) into 1, so the flag prints as 1
            ' or 0.
            Return lText & " [isNumber = " & -lIsNumber & ", number = " & lNumber.ToString & "]"
        End Function
#End Region

    End Class

#Region "Variables"
    Private lAtoms As New List(Of Atom)
    ''' <summary>
    ''' Also read by the nested Atom constructors. Only ASCII digits count as numeric.
    ''' </summary>
    Private Const numChars As String = "0123456789"
    Private lText As String
    Private isDashNumeric As Boolean
#End Region

#Region "Properties"
    Public ReadOnly Property AtomCount As Integer
        Get
            Return lAtoms.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Atom
        Get
            Item = lAtoms(index)
        End Get
    End Property

    Public Property Text As String
        Get
            Text = lText
        End Get
        Set(value As String)
            lText = value
            Analyze(Me)
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Rebuilds fna's atom list from its current text by appending each character to the open atom
    ''' or closing that atom. A digit extends a numeric atom, a non-digit other than a dash extends
    ''' a text atom, and a dot extends either kind. Any switch between kinds closes the atom and
    ''' opens a new one. Empty text leaves the list empty, and text that is Nothing throws on
    ''' Length.
    ''' </summary>
    Private Shared Sub Analyze(ByVal fna As AlphaNumericComparable)
        fna.lAtoms.Clear()
        Dim currentAtom As Atom = Nothing
        For i = 0 To fna.lText.Length - 1
            Dim ch As Char = fna.lText.Chars(i)
            ' The first character only opens an atom. A one-character text uses the short
            ' constructor, so a lone dash is never numeric.
            If i = 0 Then
                If i + 1 < fna.lText.Length Then
                    currentAtom = New Atom(ch, "", fna.lText(i + 1), fna.isDashNumeric)
                Else
                    currentAtom = New Atom(ch)
                End If
                Continue For
            Else
                ' True appends ch to the current atom. False closes that atom and opens a new one
                ' starting with ch.
                Dim newAtom As Boolean = False
                If numChars.Contains(ch) Then
                    If currentAtom.IsNumber Then
                        newAtom = True
                    End If
                ElseIf fna.isDashNumeric AndAlso ch = "-" Then
                    ' A dash stays inside a text atom unless dash handling is on and a digit
                    ' follows; in that case the text atom closes so the dash can open a numeric
                    ' atom. After a numeric atom a dash opens a new, non-numeric atom, so "3-4"
                    ' yields "3", "-" and "4".
                    If Not currentAtom.IsNumber AndAlso (i + 1 = fna.lText.Length OrElse Not numChars.Contains(fna.lText.Chars(i + 1))) Then
                        newAtom = True
                    End If
                ElseIf ch = "." Then
                    ' Dots join either kind of atom. "1.5" parses as 1.5, while "1.2.3" fails to
                    ' parse and becomes text when closed.
                    newAtom = True
                ElseIf Not currentAtom.IsNumber Then
                    newAtom = True
                End If
                If newAtom Then
                    currentAtom.lText &= ch
                Else
                    ' Closing an atom: it keeps its numeric flag only if Double.TryParse accepts
                    ' the whole run, and that call also fills Number.
                    If currentAtom.IsNumber AndAlso Double.TryParse(currentAtom.lText, currentAtom.lNumber) Then
                        currentAtom.lNumberFormat = Math1.ParseNumberFormat(currentAtom.lText, False, True)
                    Else
                        currentAtom.IsNumber = False
                    End If
                    fna.lAtoms.Add(currentAtom, False)
                    If i + 1 < fna.lText.Length Then
                        currentAtom = New Atom(ch, fna.lText(i - 1), fna.lText.Chars(i + 1), fna.isDashNumeric)
                    Else
                        currentAtom = New Atom(ch)
                    End If
                End If
            End If
        Next
        ' Closes the last open atom, which is Nothing only for empty text.
        If currentAtom IsNot Nothing Then
            If currentAtom.IsNumber AndAlso Double.TryParse(currentAtom.lText, currentAtom.lNumber) Then
                currentAtom.lNumberFormat = Math1.ParseNumberFormat(currentAtom.lText, False, True)
            Else
                currentAtom.IsNumber = False
            End If
            fna.lAtoms.Add(currentAtom, False)
        End If
    End Sub

    ''' <summary>
    ''' Compares atoms pairwise up to the shorter list, and the first difference decides; otherwise
    ''' the atom count does. Example: "a1b" against "a1" ties on "a" and "1", so three atoms against
    ''' two returns 1.
    ''' </summary>
    Public Function CompareTo(other As AlphaNumericComparable) As Integer Implements IComparable(Of AlphaNumericComparable).CompareTo
        For i = 0 To Me.lAtoms.Count - 1
            If i < other.lAtoms.Count Then
                Dim comparison As Integer = lAtoms(i).CompareTo(other.lAtoms(i))
                If comparison <> 0 Then Return comparison
            End If
        Next
        Return lAtoms.Count.CompareTo(other.lAtoms.Count)
    End Function

    Public Sub New(ByVal text As String, ByVal isDashNumeric As Boolean)
        lText = text
        Me.isDashNumeric = isDashNumeric
        Analyze(Me)
    End Sub

    ''' <summary>
    ''' Leaves the text unset and the atom list empty until Text is assigned.
    ''' </summary>
    Public Sub New(ByVal isDashNumeric As Boolean)
        Me.isDashNumeric = isDashNumeric
    End Sub

    Public Overrides Function ToString() As String
        Return lText & " [(" & lAtoms.Count.ToString & ") atoms]"
    End Function


#End Region

End Class
