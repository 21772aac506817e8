' Defines a metafile image entity: an eImage whose picture is loaded as a
' System.Drawing.Imaging.Metafile. The nested cMetafile supplies the type's draw priority, editor,
' I/O property names and factory, and leaves drawing to cImage. ProcessImageInternal is the step
' that loads the file and records its pixel bounds.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.ComponentModel

Public Class eMetafile : Inherits eImage

    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cMetafile)))

    End Sub

    Public Class cMetafile
        Inherits cImage
        ''' <summary>
        ''' An instance field, listing the property names read and written for this type.
        ''' </summary>
        Private lIOPropertyNames() As String = {"Visibility", "Point0", "Point1", "ScaleY_X",
                                                 "DisplayInGrayscale", "IsMirrored", "FilePath", "SoftenEdges"}

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Metafile
            End Get
        End Property


        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' A new editor object is created on every read.
                Return New EntityEditorMetafile(CadPanel)

            End Get
        End Property

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eMetafile)
            End Get
        End Property

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)

            MyBase.DrawClassSpecific(e, args)


        End Sub

        Public Overrides Function GetNew(eLst As EntityList) As eEntity

            Return New eMetafile(eLst)

        End Function

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Metafile")

        End Sub

        Protected Friend Overrides Function ProcessImageInternal(i As eImage) As Boolean

            ' Implicit narrowing cast; an argument that is not an eMetafile throws
            ' InvalidCastException.
            Dim eMtf As eMetafile = i
            ' Loads only while the file is in the Loading state and the image is not shown as
            ' outline only. Otherwise the function ends without a Return and yields False.
            If eMtf.Visibility <> eImage.VisibilityEnum.OutlineOnly AndAlso eMtf.FileState = eImage.FileStateEnum.Loading Then
                Dim mtfImg As New Metafile(i.ResolvedFilePath)
                eMtf.Image = mtfImg
                ' The bounds are measured in pixel units.
                eMtf.ImageBounds = mtfImg.GetBounds(GraphicsUnit.Pixel)
                Return True
            End If
        End Function

        Public Shared Function CreateBlock(ByVal emf As eMetafile, name As String, ByRef retBlock As BlockDefinition, ByRef errorMsg As String) As Boolean
            Return False
        End Function


    End Class

End Class
