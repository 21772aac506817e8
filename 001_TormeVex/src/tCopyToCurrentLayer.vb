' Copies the selected unlocked entities onto the panel's current layer and leaves the originals
' where they are. The recursive edit base class runs the selection with the filter given here and
' hands the result to OperateOn. OperateOn clones each entity, assigns the current layer to the
' clone, and adds all clones in one open/close of the current entity list.
Imports MainClassLibrary

Public Class tCopyToCurrentLayer
  Inherits tEditGenericRecursive

  Private Shared lCommands() As String = {"CopyToCurrentLayer", "cola"}

  'Implements ItCommand interface
  Public Overrides ReadOnly Property Category As Integer
    Get
      Return 6
    End Get
  End Property

  Public Overrides ReadOnly Property Commands As String()
    Get
      Return lCommands
    End Get
  End Property

  Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.Icon_CopyToCurrentLayer
    End Get
  End Property

  Public Overrides ReadOnly Property TipText As String
    Get
      Return "Copy entities to current layer."
    End Get
  End Property
  'End of Implements interface

  Public Overrides ReadOnly Property SelectionFilter As EntityFilter
    Get
      Return AddressOf Filter
    End Get
  End Property

  ''' <summary>
  ''' Locked entities are refused, so they are neither selected nor copied.
  ''' </summary>
  Private Function Filter(e As eEntity) As Boolean
    Return CadPanel.FilterEntityUnlocked(e)
  End Function

  Sub New(cp As CadPanel)
    MyBase.New(cp, "CopyToCurrentLayer", "Copy entities to current layer: ")
  End Sub

  ''' <summary>
  ''' Clones are collected first and added with a single AddRange. With an empty list nothing is
  ''' added and the message reads "(0) entities copied to current layer."
  ''' </summary>
  Protected Overrides Sub OperateOn(ents As ReadOnlyList(Of eEntity), sc As SelectionContext, ByRef retMsg As String)
    Dim entsCopied As New System.Collections.Generic.List(Of eEntity)
    Dim nE As eEntity
    For Each e As eEntity In ents
      nE = e.Clone
      nE.Open()
      nE.Layer = Me.CadPanel.CurrentLayer
      nE.Close()
      entsCopied.Add(nE)
    Next
    Me.CadPanel.CurrentEntityList.Open()
    Me.CadPanel.CurrentEntityList.AddRange(entsCopied)
    Me.CadPanel.CurrentEntityList.Close()
    retMsg = "(" & entsCopied.Count.ToString & ") entities copied to current layer."
  End Sub

End Class
