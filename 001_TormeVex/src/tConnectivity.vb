Imports MainClassLibrary

''' <summary>
''' Lists the nodes and elements of the selected lines and shapes (such as the elements Mesh
''' creates) in ConnectivityForm, in the tab-separated format of Mesh.WriteConnectivityFiles.
''' Points that coincide are one node, numbered in order of first appearance.
''' </summary>
Public Class tConnectivity
    Inherits tEditGeneric

    Private lCommands() As String = {"Connectivity"}

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Connectivity", "List connectivity of lines and shapes: ")
    End Sub

    ''' <summary>
    ''' Each selected entity becomes one element, an array of node indexes. Each point is searched
    ''' linearly against the nodes found so far, so the work grows with the square of the point
    ''' count.
    ''' </summary>
    Protected Overrides Sub OperateOnSelected()

        Dim nodes As New List(Of Vector2d)
        Dim elements As New List(Of Integer())
        For Each ent As eEntity In CadPanel.SelectedEntities
            Dim pts As IList(Of Vector2d)
            If TypeOf ent Is eLine Then
                pts = {DirectCast(ent, eLine).Point0, DirectCast(ent, eLine).Point1}
            Else
                ' A shape's last point repeats its first, so it is left out.
                Dim shp As eShape = DirectCast(ent, eShape)
                ' A closed square stored with 5 points, the fifth equal to the first, gives 4
                ' points and so a four-node element.
                pts = shp.Points.Take(shp.PointCount - 1).ToArray
            End If
            Dim el(pts.Count - 1) As Integer
            For j As Integer = 0 To pts.Count - 1
                Dim pt As Vector2d = pts(j)
                ' FindIndex returns the first node that Vector2d.Eq matches within 0.000001, or
                ' -1; a near point reuses the earliest match instead of adding a node.
                el(j) = nodes.FindIndex(Function(v) Vector2d.Eq(v, pt, 0.000001))
                If el(j) < 0 Then
                    nodes.Add(pt, False)
                    el(j) = nodes.Count - 1
                End If
            Next
            elements.Add(el, False)
        Next

        ' Zero padding as in Mesh.WriteConnectivityFiles: 120 elements are named e001 to e120.
        Dim eFormat As String = "0".PadLeft(CInt(Math.Floor(Math.Log10(elements.Count)) + 1), "0"c)
        ' The width is the number of digits in the count: 9 nodes give Log10 0.95, floor 0, width
        ' 1 ("n1" to "n9"); 10 nodes give width 2 ("n01" to "n10").
        Dim nFormat As String = "0".PadLeft(CInt(Math.Floor(Math.Log10(nodes.Count)) + 1), "0"c)
        Dim sbNodes As New System.Text.StringBuilder("Node" & vbTab & "x" & vbTab & "y" & vbLf)
        For i As Integer = 0 To nodes.Count - 1
            ' Each coordinate is written with an explicit sign, 16 decimals and a three-digit
            ' exponent, so 1.5 becomes +1.5000000000000000E+000 and -2 becomes
            ' -2.0000000000000000E+000.
            sbNodes.Append("n" & (i + 1).ToString(nFormat) & vbTab &
                nodes(i)(0).ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") & vbTab &
                nodes(i)(1).ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") & vbLf)
        Next
        ' The header names four node columns, but each row carries as many columns as its element
        ' has points: two for a line, one per vertex for a shape.
        Dim sbElements As New System.Text.StringBuilder("Element" & vbTab & "Node1" & vbTab & "Node2" & vbTab & "Node3" & vbTab & "Node4" & vbLf)
        For i As Integer = 0 To elements.Count - 1
            sbElements.Append("e" & (i + 1).ToString(eFormat))
            For Each n As Integer In elements(i)
                ' Element indexes are zero-based positions in nodes; adding 1 makes index 0 print
                ' as n1 (or n01, n001 with wider formats).
                sbElements.Append(vbTab & "n" & (n + 1).ToString(nFormat))
            Next
            sbElements.Append(vbLf)
        Next

        Dim frm As New ConnectivityForm
        frm.tbNodes.Text = sbNodes.ToString
        frm.tbElements.Text = sbElements.ToString
        ' The form is shown with CadPanel as owner and without waiting, so the command ends right
        ' after.
        frm.Show(CadPanel)

        EndTransaction(TransactorResultEnum.Successful, "(" & elements.Count.ToString & ") elements, (" & nodes.Count.ToString & ") nodes.")

    End Sub

    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            ' Listing changes no entities, so no undo mark is left.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Lines give two-node elements, shapes one node per vertex.
    ''' </summary>
    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return AddressOf FilterEnts
        End Get
    End Property

    Private Function FilterEnts(ByVal e As eEntity) As Boolean
        Return TypeOf e Is eLine OrElse TypeOf e Is eShape
    End Function

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Mesh
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "List the nodes and elements of lines and shapes."
        End Get
    End Property

End Class
