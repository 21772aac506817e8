' Carries the result of a suggestion lookup for the word being edited: where that word sits and
' how much of it is selected, whether it should be replaced, the candidate suggestions, and the
' function name, argument position and preferred metadata when a function call is involved. Every
' value is fixed by the constructor and exposed read-only.
Namespace MathExpressions
    Public Class SuggestionsFoundArgs
        Inherits EventArgs

#Region "Members"
        ''' <summary>
        ''' The -1 defaults mark these fields unset, but the single constructor overwrites all of
        ''' them, so callers see exactly the values passed in.
        ''' </summary>
        Private lEditingWordLength As Integer = -1
        Private lEditingWordSelectionLength As Integer = -1
        Private lEditingWordStart As Integer = -1
        ''' <summary>
        ''' The number of consecutive commas to the left of the editing word if the function name if followed by a paren. If
        ''' if is not followed by a paren, the value of this variable will be -1.
        ''' </summary>
        Private lFunctionArgCount As Integer
        Private lFunctionArgIndex As Integer
        Private lFunctionName As String
        Private lPreferredFunc As FunctionMetadata
        Private lReplaceEditingWord As Boolean
        Private lSuggestions() As EditingSuggestion
#End Region

#Region "Properties:Public"
        Public ReadOnly Property EditingWordLength() As Integer
            Get
                Return lEditingWordLength
            End Get
        End Property
        Public ReadOnly Property EditingWordSelectionLength() As Integer
            Get
                Return lEditingWordSelectionLength
            End Get
        End Property

        Public ReadOnly Property EditingWordStart() As Integer
            Get
                Return lEditingWordStart
            End Get
        End Property
        Public ReadOnly Property FunctionArgCount() As Integer
            Get
                Return lFunctionArgCount
            End Get
        End Property
        Public ReadOnly Property FunctionArgIndex() As Integer
            Get
                Return lFunctionArgIndex
            End Get
        End Property
        Public ReadOnly Property FunctionName() As String
            Get
                Return lFunctionName
            End Get
        End Property
        Public ReadOnly Property PreferredFunc() As FunctionMetadata
            Get
                Return lPreferredFunc
            End Get
        End Property
        Public ReadOnly Property ReplaceEditingWord() As Boolean
            Get
                Return lReplaceEditingWord
            End Get
        End Property
        ''' <summary>
        ''' The stored array itself is returned, so changes a handler makes to its elements are
        ''' visible to every other holder of these args.
        ''' </summary>
        Public ReadOnly Property Suggestions() As EditingSuggestion()
            Get
                Return lSuggestions
            End Get
        End Property
#End Region

#Region "New"
        ''' <summary>
        ''' The parameter order differs from the field order. Note that funcArgIndex comes before
        ''' funcArgCount, so swapping these two integer arguments would compile silently.
        ''' </summary>
        Public Sub New(ByVal editingWordStart As Integer, _
                       ByVal editingWordLength As Integer, _
                       ByVal editingWordSelectionLength As Integer, _
                       ByVal replaceEditingWord As Boolean, _
                       ByVal suggestions() As EditingSuggestion, _
                       ByVal funcName As String, _
                       ByVal funcArgIndex As Integer, _
                       ByVal funcArgCount As Integer, _
                       ByVal preferredFunc As FunctionMetadata)
            lEditingWordLength = editingWordLength
            lEditingWordSelectionLength = editingWordSelectionLength
            lEditingWordStart = editingWordStart
            lReplaceEditingWord = replaceEditingWord
            lSuggestions = suggestions
            lFunctionArgCount = funcArgCount
            lFunctionArgIndex = funcArgIndex
            lFunctionName = funcName
            lPreferredFunc = preferredFunc
        End Sub
#End Region

    End Class
End Namespace
