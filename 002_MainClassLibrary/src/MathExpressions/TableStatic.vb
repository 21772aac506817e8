Namespace MathExpressions

    ''' <summary>
    ''' A <see cref="Table"/> with predefined ReadOnly settings. Constructor points to a resource file.
    ''' </summary>
    Public Class TableStatic : Inherits Table

        Public Overrides ReadOnly Property IsStatic As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <param name="xs">The <see cref="ExpressionSystem"/> that will contain this <see cref="TableStatic"/> instance.</param>
        ''' <param name="tableName">The <see cref="TableStatic"/>'s <see cref="Name"/>.</param>
        ''' <param name="resourceName">The name of the resource to extract into this <see cref="TableStatic"/> instance.</param>
        Public Sub New(xs As ExpressionSystem, tableName As String, resourceName As String)
            ' Any rows and columns created by the base constructor are discarded before the
            ' resource defines the layout.
            Me.lExpressionSystem = xs : Me.lInputStringTableName = tableName : Me.lRows.Clear() : Me.lColumns.Clear()
            Dim tblRes As New IO1.TableResource(resourceName), columnHeader As Column
            Me.tblRes = tblRes
            ' One column is created per header field, in resource order.
            AddNewColumns(Me, tblRes.HeaderCount)
            Dim i As Integer
            For Each s As String In tblRes.EnumerateHeader
                ' Each "/" becomes "`/" before trimming, so " m/s " becomes "m`/s".
                columnHeader = lColumns(i) : columnHeader.Text = s.Replace("/", "`/").Trim() : i += 1
            Next
        End Sub

        Private tblRes As IO1.TableResource

        ''' <summary>
        ''' Load the contents of tbl.resourceName to this <see cref="TableStatic"/> instance by incrementing <see cref="Rows"/>.
        ''' </summary>
        Public Shared Sub Load(tbl As TableStatic)
            ' AllEvaluated is set only after every row is loaded, so later calls do nothing.
            If tbl.lEvaluationState = RowEvaluationStateEnum.AllEvaluated Then Exit Sub
            Dim r As Integer, row As Row, tblRes As IO1.TableResource = tbl.tblRes
            With tbl.Rows
                For Each rowData As String() In tblRes.EnumerateRows
                    AddNewRows(tbl, 1) : row = .Last
                    ' Each row must have at least HeaderCount fields; a shorter row throws.
                    For r = 0 To tblRes.HeaderCount - 1 : row.lCells(r).Text = rowData(r)
                        ' Only columns whose resource units are not Nothing get units; they are
                        ' set after the cell text.
                        If tblRes.Units(r) IsNot Nothing Then row.lCells(r).Value.Units = tblRes.Units(r)
                    Next
                Next
            End With : tbl.lEvaluationState = RowEvaluationStateEnum.AllEvaluated
        End Sub

    End Class

End Namespace
