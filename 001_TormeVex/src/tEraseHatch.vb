' Erase command limited to hatch entities, built on the recursive edit base, which calls OperateOn
' with a list of entities and a selection context. OperateOn removes the given list inside one
' Open/Close bracket and writes the count into retMsg instead of ending the transaction itself.
' The Shared FilterEntities accepts only unlocked entities whose own type is eHatch or derives
' from it.
Imports MainClassLibrary

Public Class tEraseHatch

    Inherits tEditGenericRecursive

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Erase", "Erase hatch entities: ")

    End Sub

    ''' <summary>
    ''' Shared, so it can be used without an instance of this command; SelectionFilter returns it as
    ''' the selection filter.
    ''' </summary>
    Public Shared Function FilterEntities(ByVal e As eEntity) As Boolean

        Return Not e.IsLocked AndAlso GetType(eHatch).IsAssignableFrom(e.GetType)

    End Function

    ''' <summary>
    ''' Receives its entities from the base class and reports back only through retMsg.
    ''' </summary>
    Protected Overrides Sub OperateOn(ByVal ents As ReadOnlyList(Of eEntity), ByVal sc As SelectionContext, _
                                      ByRef retMsg As String)

        Dim numEnts As Integer

        CadPanel.CurrentEntityList.Open()

        ' The count returned by RemoveRange is the number actually removed from the current list.
        numEnts = CadPanel.CurrentEntityList.RemoveRange(ents)

        CadPanel.CurrentEntityList.Close()

        ' The message has the form "(n)" followed by a word that is singular only when n is 1.
        retMsg = "(" & numEnts.ToString & ")"

        If numEnts = 1 Then
            retMsg += " entity"
        Else
            retMsg += " enitites"
        End If

        retMsg += " erased."

    End Sub

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Interface ItCommand
    '*******************************

    Private lCommands() As String = {"EraseHatch", "eh"}
    Public Overrides ReadOnly Property Commands() As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As Integer
        Get
            Return 6
        End Get
    End Property

    Public Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_EraseHatch
        End Get
    End Property

    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Erase hatch entities."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return AddressOf FilterEntities
        End Get
    End Property

End Class
