' Lays out a selection of spaceable annotations as a vertical stack below the topmost one,
' indenting each by the rank of its font height. SpaceAnnotations collects the entities and their
' distinct font heights, then sorts the annotations top to bottom through this class's own
' Compare. It then moves every annotation after the first so that it sits below its predecessor
' with a fixed gap. The selection filter keeps out locked entities and anything not reporting
' itself spaceable, so the IeSpaceable casts in SpaceAnnotations hold.
Imports MainClassLibrary

Public Class tSpaceAnnotations
    Inherits tEditGeneric
    Implements IComparer(Of IeSpaceable)

    Private lCommands As String()
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_SpaceAnno
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return New EntityFilter(AddressOf FilterEntities)
        End Get
    End Property
    ''' <summary>
    ''' Serves as the selection filter: an entity passes only if it is unlocked, implements
    ''' IeSpaceable and has IsSpaceable true, checked in that order so the cast never sees a
    ''' non-IeSpaceable entity.
    ''' </summary>
    Public Shared Function FilterEntities(e As eEntity) As Boolean
        If e.IsLocked Then Return False
        If Not GetType(IeSpaceable).IsAssignableFrom(e.GetType) Then Return False
        If Not CType(e, IeSpaceable).IsSpaceable Then Return False
        Return True
    End Function
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Space annotations."
        End Get
    End Property
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "SpaceAnnotations", "Space annotations: ")
        lCommands = {"SpaceAnnotations", "spc"}
    End Sub
    Protected Overrides Sub OperateOnSelected()
        SpaceAnnotations(CadPanel.SelectedEntities)
        EndTransaction(TransactorResultEnum.Successful, "")
    End Sub
    Public Sub SpaceAnnotations(ents As IList(Of eEntity))
        'get number of annotations
        Dim n As Integer = ents.Count
        'iterate over selected objects
        Dim ent As IeSpaceable
        Dim elist As EntityList = Nothing
        Dim annoList As New List(Of IeSpaceable)
        Dim hgtList As New List(Of Double)
        Dim hgt As Double
        For Each ent In ents
            ' Only the first entity's list is kept, and it is the only list opened and closed
            ' around the moves below.
            If elist Is Nothing Then elist = ent.EntityList
            'add annotation to list
            annoList.Add(ent)
            'add height to list if unique
            hgt = ent.TextStyle.FontHeight
            If hgtList.Contains(hgt) = False Then
                hgtList.Add(hgt)
            End If
        Next
        'sort lists
        hgtList.Sort()
        ' Descending order puts the largest height at index 0, so larger fonts get smaller indexes
        ' and less indent.
        hgtList.Reverse()
        annoList.Sort(Me)
        'first annotation is fixed
        ent = annoList(0)
        Dim pt0 As Vector2d = ent.LayoutBoxFitted.Location.Clone
        ' x0 is the column origin that an annotation with the largest font would have. Example:
        ' heights 10 and 5 at scale 1; if the top annotation has height 5 (index 1) at x = 100,
        ' then x0 = 100 - 1*10 = 90.
        Dim x0 As Double = pt0(0) - hgtList.IndexOf(ent.TextStyle.FontHeight) * hgtList(0) * ent.EntityList.AnnotationScale
        Dim spc As Double
        Dim delx As Double

        ' Both the gap and the indent step are based on the largest height times the annotation
        ' scale; the gap is also multiplied by the panel's spacing factor.
        spc = hgtList(0) * ent.EntityList.AnnotationScale * CadPanel.AnnotationSpacing
        delx = hgtList(0) * ent.EntityList.AnnotationScale

        'open entitylist if necessary
        Dim wasOpen As Boolean = elist.IsOpen
        If Not wasOpen Then elist.Open()
        Dim i As Integer

        For i = 1 To annoList.Count - 1
            ent = annoList(i)
            hgt = ent.TextStyle.FontHeight
            pt0(0) = x0 + hgtList.IndexOf(hgt) * delx
            ' pt0 carries the running position: each annotation goes below the previous target by
            ' its own fitted height plus the gap.
            pt0(1) -= ent.LayoutBoxFitted.Height + spc
            ent.MoveLayoutBoxFitted(pt0)
        Next
        'close entitylist if necessary
        If wasOpen = False Then elist.Close()
    End Sub
    ''' <summary>
    ''' Compares y against x, so the sort is by descending Y: the highest annotation comes first and
    ''' becomes the fixed anchor.
    ''' </summary>
    Public Function Compare(x As IeSpaceable, y As IeSpaceable) As Integer Implements IComparer(Of IeSpaceable).Compare
        Return y.LayoutBoxFitted.Location(1).CompareTo(x.LayoutBoxFitted.Location(1))
    End Function

End Class
