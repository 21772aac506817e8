Imports System.Drawing
Imports MainClassLibrary

''' <summary>
''' Groups foreground and background colors.
''' </summary>
Public Structure ColorSet
  ''' <summary>
  ''' These four fields are the whole state of the value. A ColorSet made with New ColorSet(), or
  ''' left unassigned, holds the default Color in each field.
  ''' </summary>
  Private lBackColor As Color
  Private lBackColorAlternate As Color
  Private lForeColor As Color
  Private lForeColorAlternate As Color

  Public Property BackColor As Color
    Get
      Return lBackColor
    End Get
    Set(ByVal value As Color)
      lBackColor = value
    End Set
  End Property

  Public Property BackColorAlternate As Color
    Get
      Return lBackColorAlternate
    End Get
    Set(ByVal value As Color)
      lBackColorAlternate = value
    End Set
  End Property

  ''' <summary>
  ''' The members number 0 to 3 in the order Fore, Back, ForeAlt, BackAlt. An Integer cast to this
  ''' enum outside that range reaches the indexer's unlisted case.
  ''' </summary>
  Public Enum ColorTypeEnum As Integer
    Fore
    Back
    ForeAlt
    BackAlt
  End Enum

  ''' <summary>
  ''' Same fields as the named properties. An unlisted enum value returns an empty Color on get and
  ''' is ignored on set.
  ''' </summary>
  Default Public Property Color(ByVal type As ColorTypeEnum) As Color
    Get
      Select Case type
        Case ColorTypeEnum.Fore : Return lForeColor
        Case ColorTypeEnum.ForeAlt : Return lForeColorAlternate
        Case ColorTypeEnum.Back : Return lBackColor
        Case ColorTypeEnum.BackAlt : Return lBackColorAlternate
      End Select
    End Get
    Set(ByVal value As Color)
      Select Case type
        Case ColorTypeEnum.Fore : lForeColor = value
        Case ColorTypeEnum.ForeAlt : lForeColorAlternate = value
        Case ColorTypeEnum.Back : lBackColor = value
        Case ColorTypeEnum.BackAlt : lBackColorAlternate = value
      End Select
    End Set
  End Property

  Public Property ForeColor As Color
    Get
      Return lForeColor
    End Get
    Set(ByVal value As Color)
      lForeColor = value
    End Set
  End Property

  Public Property ForeColorAlternate As Color
    Get
      Return lForeColorAlternate
    End Get
    Set(ByVal value As Color)
      lForeColorAlternate = value
    End Set
  End Property

  ''' <summary>
  ''' Compares with Color1.Equal, not Color '='. Keep '=' and '&lt;&gt;' in step when fields change.
  ''' </summary>
  Public Shared Operator =(ByVal cs0 As ColorSet, ByVal cs1 As ColorSet)
    ' Fields are checked in turn, and the first mismatch ends the comparison with False, so True
    ' needs all four calls to report equal.
    If Not Color1.Equal(cs0.lBackColor, cs1.lBackColor) Then Return False
    If Not Color1.Equal(cs0.lForeColor, cs1.lForeColor) Then Return False
    If Not Color1.Equal(cs0.lForeColorAlternate, cs1.lForeColorAlternate) Then Return False
    If Not Color1.Equal(cs0.lBackColorAlternate, cs1.lBackColorAlternate) Then Return False
    Return True
  End Operator

  ''' <summary>
  ''' Repeats the same four Color1.Equal checks with the results inverted, returning True at the
  ''' first mismatch and False only when every field matches.
  ''' </summary>
  Public Shared Operator <>(ByVal cs0 As ColorSet, ByVal cs1 As ColorSet)
    If Not Color1.Equal(cs0.lBackColor, cs1.lBackColor) Then Return True
    If Not Color1.Equal(cs0.lForeColor, cs1.lForeColor) Then Return True
    If Not Color1.Equal(cs0.lForeColorAlternate, cs1.lForeColorAlternate) Then Return True
    If Not Color1.Equal(cs0.lBackColorAlternate, cs1.lBackColorAlternate) Then Return True
    Return False
  End Operator

  Public Sub New(ByVal foreColor As Color, ByVal backColor As Color, _
                 ByVal foreColorAlt As Color, ByVal backColorAlt As Color)
    ' Me.New() first sets every field to its default, and the four arguments then overwrite all of
    ' them.
    Me.New()
    lForeColor = foreColor
    lBackColor = backColor
    lForeColorAlternate = foreColorAlt
    lBackColorAlternate = backColorAlt
  End Sub

  ''' <param name="s">The string to be parsed.</param>
  Public Shared Function TryParse(ByVal s As String, ByRef retCS As ColorSet) As Boolean
    ' A Nothing string throws here instead of returning False. For "a; b; c; d" the split gives
    ' four parts, and parts 1 to 3 keep their leading space, which Color1.TryParse receives
    ' unchanged.
    Dim parts As String() = s.Split(CChar(";"))
    ' Exactly four parts are required. Three values fail, and so does a trailing ';', because it
    ' adds a fifth, empty part.
    If parts.Length <> 4 Then Return False
    Dim retColor As Color
    ' retCS is ByRef, and each field is written as soon as its part parses. A failure on a later
    ' part therefore returns False with the earlier fields already replaced and the rest as they
    ' were.
    If Color1.TryParse(parts(0), retColor) Then
      retCS.lForeColor = retColor
    Else : Return False
    End If
    If Color1.TryParse(parts(1), retColor) Then
      retCS.lBackColor = retColor
    Else : Return False
    End If
    If Color1.TryParse(parts(2), retColor) Then
      retCS.lForeColorAlternate = retColor
    Else : Return False
    End If
    If Color1.TryParse(parts(3), retColor) Then
      retCS.lBackColorAlternate = retColor
    Else : Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Writes the fields in the same order TryParse reads them, joined by "; ", which splits on ';'
  ''' into four parts.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return lForeColor.ToString & "; " & lBackColor.ToString & "; " & _
            lForeColorAlternate.ToString & "; " & lBackColorAlternate.ToString
  End Function

End Structure
