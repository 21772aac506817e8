''' <summary>
''' Supplies the image editor with the metafile entity class, the edited type and the "Metafile"
''' title prefix. It adds no controls of its own, so its editing behaviour comes from
''' EntityEditorImage.
''' </summary>
Public Class EntityEditorMetafile : Inherits EntityEditorImage

#Region " Properties "
  Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
    Get
      EntityClass = CadPanel.GetEntityClass(GetType(eMetafile.cMetafile))
    End Get
  End Property
  Public Overrides ReadOnly Property TitlePrefix() As String
    Get
      Return "Metafile"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeEdited() As System.Type
    Get
      Return GetType(eMetafile)
    End Get
  End Property
#End Region

#Region " Construction "
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

#End Region
End Class
