' Sets or clears the mask flag on a selection of unlocked annotation entities. The Shift key
' decides the direction for the whole batch. Each entity is changed inside an Open/Close pair
' while the entity list is open, and the message reports how many entities were changed.
Imports MainClassLibrary

''' <summary>Represents a mask text transactor.</summary>
Public Class tMask
    Inherits tEditGenericRecursive

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Mask", "Mask (or hold Shift to unmask) annotation entities: ")
    End Sub

    Protected Overrides Sub OperateOn(ents As ReadOnlyList(Of eEntity), sc As SelectionContext, ByRef retMsg As String)
        ' Read once when OperateOn runs: Shift held means unmask and anything else means mask, and
        ' the same flag applies to all of ents.
        Dim mask As Boolean = (Control.ModifierKeys And Keys.Shift) = 0
        CadPanel.CurrentEntityList.Open()

        For Each e As eEntity In ents
            ' Open, Close and Mask come through IeMask, which the selection filter checks.
            Dim a As IeMask = DirectCast(e, IeMask)
            a.Open()
            a.Mask = mask
            a.Close("")
        Next

        CadPanel.CurrentEntityList.Close()

        If mask Then
            ' Example: one entity gives "(1) entity masked.", and four give "(4) entities masked."
            retMsg = If(ents.Count = 1, "(1) entity masked.", "(" & ents.Count.ToString() & ") entities masked.")
        Else
            retMsg = If(ents.Count = 1, "(1) entity unmasked.", "(" & ents.Count.ToString() & ") entities unmasked.")
        End If

    End Sub

#Region "Type Specific"

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 5
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Private Shared lCommands As String() = {"Mask"}

    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return New EntityFilter(AddressOf FilterUnlockedIeAnnotation)
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Mask
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Mask annotation entities."
        End Get
    End Property

    Private Function FilterUnlockedIeAnnotation(e As eEntity) As Boolean
        ' Accepts unlocked entities whose type implements IeMask, which the cast in OperateOn
        ' relies on.
        If e.IsLocked OrElse Not GetType(IeMask).IsAssignableFrom(e.GetType()) Then Return False
        Return True
    End Function

#End Region   'Type Specific

End Class
