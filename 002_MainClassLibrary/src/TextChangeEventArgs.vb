' Carries the details of one text edit: its kind, the added and deleted text with their character
' ranges, and the resulting selection. The constructor is private, so instances come only from the
' shared factory methods, and each factory writes the private fields directly. GetUndoArgs builds
' the inverse of an existing edit by swapping its added and deleted parts. Clone makes an
' independent copy, so a stored edit cannot be altered through another reference.
Imports System.ComponentModel
Imports System.Drawing

Public Class TextChangeEventArgs
    Inherits System.EventArgs

    ' Describe the kind of change made to the text.
    Public Enum ChangeTypeEnum
        Reset = 0 'TextBox changed.
        Added = 1 'Character(s) added to TextBox.
        Deleted = 2 'Character(s) deleted from TextBox.
        Replaced = 3 'Character(s) added and deleted at the same time.
    End Enum

    ''' <summary>
    ''' Which of these fields are filled depends on the factory. Added fills only the added text and
    ''' range, Deleted only the deleted pair, and Replaced both pairs. Anything not set stays
    ''' Nothing or an empty CharacterRange.
    ''' </summary>
    Private lCharsAdded As CharacterRange
    Private lCharsDeleted As CharacterRange
    Private lChangeType As ChangeTypeEnum
    Private lSelection As CharacterRange
    Private lTextAdded As String
    Private lTextDeleted As String

#Region " Properties "

    ''' <summary>
    ''' gets the range of characters that were added
    ''' </summary>
    Public ReadOnly Property CharsAdded() As CharacterRange
        Get
            Return lCharsAdded
        End Get
    End Property

    ''' <summary>
    ''' gets the range of characters that were deleted
    ''' </summary>
    Public ReadOnly Property CharsDeleted() As CharacterRange
        Get
            Return lCharsDeleted
        End Get
    End Property

    ''' <summary>
    ''' Get what type of changes were done to the TextBox
    ''' </summary>
    Public ReadOnly Property ChangeType() As ChangeTypeEnum
        Get
            Return lChangeType
        End Get
    End Property

    ''' <summary>
    ''' gets the new Textbox selection range
    ''' </summary>
    Public ReadOnly Property Selection() As CharacterRange
        Get
            Return lSelection
        End Get
    End Property

    ''' <summary>
    ''' gets the added Text
    ''' </summary>
    Public ReadOnly Property TextAdded() As String
        Get
            Return lTextAdded
        End Get
    End Property

    ''' <summary>
    ''' gets the deleted Text
    ''' </summary>
    Public ReadOnly Property TextDeleted() As String
        Get
            Return lTextDeleted
        End Get
    End Property

#End Region ' Properties

    ''' <summary>
    ''' CharacterRange is a structure and strings are immutable, so this field-by-field copy shares
    ''' nothing mutable with the source.
    ''' </summary>
    Public Function Clone() As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        c.lChangeType = lChangeType
        c.lTextAdded = lTextAdded
        c.lTextDeleted = lTextDeleted
        c.lCharsAdded = lCharsAdded
        c.lCharsDeleted = lCharsDeleted
        c.lSelection = lSelection
        Return c
    End Function

    ''' <summary>
    ''' The selection is passed in by the caller and is stored as given, without being derived from
    ''' the added range.
    ''' </summary>
    Public Shared Function GetAddedArgs(ByVal textAdded As String, ByVal charsAdded As CharacterRange, ByVal selection As CharacterRange) As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        c.lChangeType = ChangeTypeEnum.Added
        c.lTextAdded = textAdded
        c.lCharsAdded = charsAdded
        c.lSelection = selection
        Return c
    End Function

    ''' <summary>
    ''' This mirrors GetAddedArgs, except that only the deleted text and range are filled.
    ''' </summary>
    Public Shared Function GetDeletedArgs(ByVal textDeleted As String, ByVal charsDeleted As CharacterRange, ByVal selection As CharacterRange) As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        c.lChangeType = ChangeTypeEnum.Deleted
        c.lTextDeleted = textDeleted
        c.lCharsDeleted = charsDeleted
        c.lSelection = selection
        Return c
    End Function

    ''' <summary>
    ''' A replacement carries both pairs, and the two ranges may differ in length.
    ''' </summary>
    Public Shared Function GetReplacedArgs(ByVal textAdded As String, ByVal textDeleted As String, ByVal charsAdded As CharacterRange, ByVal charsDeleted As CharacterRange, ByVal selection As CharacterRange) As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        c.lChangeType = ChangeTypeEnum.Replaced
        c.lTextAdded = textAdded
        c.lTextDeleted = textDeleted
        c.lCharsAdded = charsAdded
        c.lCharsDeleted = charsDeleted
        c.lSelection = selection
        Return c
    End Function

    ''' <summary>
    ''' Only the change type and the new text are set, so both ranges and the selection keep their
    ''' default empty values.
    ''' </summary>
    Public Shared Function GetResetArgs(ByVal tb As TextRendererMultilineControl, ByVal text As String) As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        c.lChangeType = ChangeTypeEnum.Reset
        c.lTextAdded = text
        Return c
    End Function

    ''' <summary>
    ''' Builds the inverse edit by swapping the added and deleted sides. For example, Added "ab" at
    ''' CharacterRange(5, 2) becomes Deleted "ab" at CharacterRange(5, 2). The selection is not
    ''' copied and stays at its default.
    ''' </summary>
    Public Shared Function GetUndoArgs(ByVal a As TextChangeEventArgs) As TextChangeEventArgs
        Dim c As New TextChangeEventArgs
        ' A Reset input matches no case, so the result keeps the default ChangeType of Reset
        ' (value 0) and carries no text.
        Select Case a.ChangeType
            Case ChangeTypeEnum.Added
                c.lChangeType = ChangeTypeEnum.Deleted
                c.lTextDeleted = a.lTextAdded
                c.lCharsDeleted = a.CharsAdded
            Case ChangeTypeEnum.Deleted
                c.lChangeType = ChangeTypeEnum.Added
                c.lCharsAdded = a.CharsDeleted
                c.lTextAdded = a.lTextDeleted
            Case ChangeTypeEnum.Replaced
                c.lChangeType = ChangeTypeEnum.Replaced
                c.lTextAdded = a.lTextDeleted
                c.lTextDeleted = a.lTextAdded
                c.lCharsAdded = a.CharsDeleted
                c.lCharsDeleted = a.CharsAdded
        End Select
        Return c
    End Function

    ''' <summary>
    ''' Private so that every instance comes from a factory method with a consistent set of fields.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
