' Carries one status update: a private constructor fixes the event type, and each shared
' Get...Args factory fills only the fields that type needs. Two backing fields are each shared by
' several properties, so CaptionText and Message read the same text while Increment, MaxValue and
' SetProgress read the same number. Which meaning applies depends on EventType. A receiver such as
' StatusDoubleDialog.HandleStatusEvent dispatches on EventType and reads the matching property.
Imports System.Drawing

Public Class StatusEventArgs
    Inherits EventArgs

    Private lButtonImage As Image
    Public ReadOnly Property ButtonImage() As Image
        Get
            Return lButtonImage
        End Get
    End Property
    Private lButtonText As String
    Public ReadOnly Property ButtonText() As String
        Get
            Return lButtonText
        End Get
    End Property
    Private lCancel As Boolean
    ''' <summary>
    ''' Writable, unlike most members, so a handler can set it on the very instance the sender still
    ''' holds.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return lCancel
        End Get
        Set(ByVal value As Boolean)
            lCancel = value
        End Set
    End Property
    Private lCaptionTextOrMessage As String
    Public Property CaptionText() As String
        Get
            Return lCaptionTextOrMessage
        End Get
        Set(ByVal value As String)
            lCaptionTextOrMessage = value
        End Set
    End Property
    Private lEventType As StatusEventType
    Public ReadOnly Property EventType() As StatusEventType
        Get
            Return lEventType
        End Get
    End Property
    ''' <summary>
    ''' Holds the increment, the maximum or the set value, whichever the event type calls for; it
    ''' stays 0 when a factory does not set it.
    ''' </summary>
    Private lIncrementOrMaxValueOrSetValue As Double
    Public ReadOnly Property Increment() As Double
        Get
            Return lIncrementOrMaxValueOrSetValue
        End Get
    End Property
    Public ReadOnly Property MaxValue() As Double
        Get
            Return lIncrementOrMaxValueOrSetValue
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return lCaptionTextOrMessage
        End Get
    End Property
    Public ReadOnly Property SetProgress() As Double
        Get
            Return lIncrementOrMaxValueOrSetValue
        End Get
    End Property

    Public Shared Function GetCheckIfCanceledArgs() As StatusEventArgs
        ' Uses type None with every value left at its default, and
        ' StatusDoubleDialog.HandleStatusEvent has no case for None.
        Return New StatusEventArgs(StatusEventType.None)
    End Function

    Public Shared Function GetEndProgressArgs(Optional ByVal message As String = "") As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.EndProgress)
        ' The message is stored in the caption field, so CaptionText returns it as well.
        result.lCaptionTextOrMessage = message
        Return result
    End Function

    Public Shared Function GetIncreaseArgs(Optional ByVal increment As Double = 1) As StatusEventArgs
        ' CaptionText stays Nothing, which StatusDoubleDialog treats as an increase with no
        ' caption change.
        Dim result As New StatusEventArgs(StatusEventType.Increase)
        result.lIncrementOrMaxValueOrSetValue = increment
        Return result
    End Function

    Public Shared Function GetIncreaseArgs(ByVal captionText As String, Optional ByVal increment As Double = 1) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.Increase)
        result.lCaptionTextOrMessage = captionText
        result.lIncrementOrMaxValueOrSetValue = increment
        Return result
    End Function

    Public Shared Function GetSetCaptionArgs(ByVal captionText As String) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.Caption)
        result.lCaptionTextOrMessage = captionText
        Return result
    End Function

    Public Shared Function GetSetProgressArgs(ByVal value As Double) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.SetProgress)
        result.lIncrementOrMaxValueOrSetValue = value
        Return result
    End Function

    Public Shared Function GetSetProgressArgs(ByVal value As Double, ByVal captionText As String) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.SetProgress)
        result.lIncrementOrMaxValueOrSetValue = value
        result.lCaptionTextOrMessage = captionText
        Return result
    End Function

    Public Shared Function GetStartProgressArgs(ByVal captionText As String, ByVal progressBarMaxValue As Double, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.StartProgress)
        result.lIncrementOrMaxValueOrSetValue = progressBarMaxValue
        result.lCaptionTextOrMessage = captionText
        result.lButtonText = buttonText
        result.lButtonImage = buttonImage
        Return result
    End Function

    ''' <summary>
    ''' Leaves the numeric field at 0, which StatusDoubleDialog.HandleStatusEvent turns into a
    ''' marquee bar.
    ''' </summary>
    Public Shared Function GetStartProgressArgs(ByVal captionText As String, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) As StatusEventArgs
        Dim result As New StatusEventArgs(StatusEventType.StartProgress)
        result.lCaptionTextOrMessage = captionText
        result.lButtonText = buttonText
        result.lButtonImage = buttonImage
        Return result
    End Function

    ''' <summary>
    ''' Private, so instances come only from the factories, each of which fixes the event type.
    ''' </summary>
    Private Sub New(ByVal eventType As StatusEventType)
        lEventType = eventType
    End Sub

End Class
