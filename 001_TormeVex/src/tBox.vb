' Draws a rounded box around each selected entity. Each entity's extent is copied, enlarged by a
' margin tied to the annotation scale and passed to eShape.GetRoundedRectangle, and every shape it
' yields is collected. The shapes are added to the current entity list in a single Open/Close pair
' and then sent behind the entities they surround. Annotations are measured by their fitted layout
' box with a smaller margin; other entities are measured by their bounding box.
Imports MainClassLibrary

Public Class tBox
    Inherits TormeVex.tEditGenericRecursive
    Private Shared lCommands As String() = New String() {"Box"}
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 5
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_RoundedRectangle
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Create box around entities."
        End Get
    End Property

    ''' <summary>
    ''' Only a locked current layer stops the command. An off or frozen layer is passed to
    ''' Layer.ShowUnlockMakeCurrent, and the command still goes ahead.
    ''' </summary>
    Protected Overrides Function CheckIfAllowed(ByRef msg As String) As Boolean
        If CadPanel.CurrentLayer.IsLocked Then
            msg = "Current layer is read-only."
            Return False
        End If

        If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
            Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
        End If
        Return True
    End Function


    Public Sub New(ByVal cp As TormeVex.CadPanel)
        MyBase.New(cp, "Box", "Create box around entities: ")
    End Sub

    Protected Overrides Sub OperateOn(ByVal ents As MainClassLibrary.ReadOnlyList(Of TormeVex.eEntity),
                                    ByVal sc As TormeVex.SelectionContext, ByRef retMsg As String)
        Dim boxes As List(Of eEntity)
        Dim box As eShape
        Dim annotationType As Type

        boxes = New List(Of eEntity)
        box = Nothing
        ' At AnnotationScale 10 the increment is 1, so an annotation's box grows by 0.3 and any
        ' other entity's box grows by 1.
        Dim increment As Double = CadPanel.CurrentEntityList.AnnotationScale / 10
        annotationType = GetType(IeAnnotation)

        For Each ent As eEntity In ents
            ' IsAssignableFrom is tested against the runtime type, so any entity implementing
            ' IeAnnotation takes this branch, whatever its class.
            If annotationType.IsAssignableFrom(ent.GetType) Then
                Dim annotation As IeAnnotation
                Dim layoutBox As BoxRotated

                annotation = CType(ent, IeAnnotation)

                ' Inflating works on a clone so the annotation's own fitted layout box is not
                ' enlarged.
                layoutBox = CType(annotation.LayoutBoxFitted.Clone1, BoxRotated)
                BoundingBox.Inflate(layoutBox, increment * 0.3)
                ' An entity for which no shape results is skipped, so the count reported can be
                ' lower than the number of entities selected.
                If eShape.GetRoundedRectangle(CadPanel.CurrentEntityList, layoutBox, box) Then
                    boxes.Add(box)
                End If
            Else
                Dim bb As BoundingBox

                bb = ent.BoundingBox.Clone
                BoundingBox.Inflate(bb, increment)
                If eShape.GetRoundedRectangle(CadPanel.CurrentEntityList, bb, box) Then
                    boxes.Add(box)
                End If
            End If
        Next

        If boxes.Count > 0 Then
            CadPanel.CurrentEntityList.Open()
            CadPanel.CurrentEntityList.AddRange(boxes)
            CadPanel.CurrentEntityList.Close()
            ' Sending behind runs only after the boxes are in the list, and places them under the
            ' entities they frame.
            EntityList.SendBehind(CadPanel.CurrentEntityList, boxes, ents)
            If boxes.Count = 1 Then
                retMsg = "(1) entity boxed."
            Else
                retMsg = "(" & boxes.Count.ToString & ") entities boxed."
            End If
        Else
            retMsg = "no valid boxes."
        End If
    End Sub
End Class
