Imports TormeVex.EditorBase
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' Provides the annotation editor, whose controls come only from the base class's
''' AddIeAnnotationControls. The container argument is not used. Unlike the shape editors, it does
''' not override EntityClass.
''' </summary>
Public Class EntityEditorIeAnnotation
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Annotation"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(IeAnnotation)
        End Get
    End Property

#End Region

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As Container)
        MyBase.AddIeAnnotationControls()
    End Sub

End Class
