' Declares the user-facing meshing settings and the types that report results. Setting TargetSize
' or NearnessFactor immediately recomputes the derived target area, edge clearance and nearness
' criterion used by regularization and refinement. The other settings are plain flags read when
' FindMesh runs. InvalidShape describes one validation failure, MeshEventArgs carries a phase, a
' message and a progress fraction, and the enums name the refinement modes and the phases a run
' passes through.
Imports MainClassLibrary

Namespace Meshing

    Partial Public Class Mesh


        ''' <summary>
        ''' When True, FindMeshInternal runs Create4NodeElements after refinement to merge pairs of
        ''' triangles into quads.
        ''' </summary>
        Public Property CreateFourNodeElements() As Boolean
            Get
                Return lCreateFourNodeElements
            End Get
            Set(ByVal value As Boolean)
                lCreateFourNodeElements = value
            End Set
        End Property

#Region "Fields (13)"
        Private debugDialog As MeshingDebugDialog
        Private lCreateFourNodeElements As Boolean
        Private lDialogOwner As System.Windows.Forms.IWin32Window
        Private lInputPoints As New List(Of Vector2d)({})
        Private lInputShapes As New List(Of Shape)({})
        ''' <summary>
        ''' Multiplied by TargetSize to give nearnessCriterion, the spacing of regularizing points
        ''' along shape edges in NearPoints mode.
        ''' </summary>
        Private lNearnessFactor As Double = 5
        Private lRegularize As Boolean
        ''' <summary>
        ''' Multiplied by the target area to give the limit below which CoarsenPoints drops a nearly
        ''' collinear shape point.
        ''' </summary>
        Private lShapeCoarseningFactor As Double = factorMergeToShape
        Private lShowMeshingDialog As Boolean
        Private lRefinementMode As RefinementModeEnum
        Private statusDlg As StatusDialog
        Private lSupressStatusDialog As Boolean
        ''' <summary>
        ''' Default element size. Once UpdateParams has run, a size of 2 gives a target area of 2
        ''' and an edge clearance of 1.
        ''' </summary>
        Private lTargetSize As Double = 2
        Private lTreatOverlappingEdgeAsError As Boolean
#End Region

    End Class

    Partial Public Class Mesh

#Region "Properties (14)"

        Public Property DialogOwner() As System.Windows.Forms.IWin32Window
            Get
                Return lDialogOwner
            End Get
            Set(ByVal value As System.Windows.Forms.IWin32Window)
                lDialogOwner = value
            End Set
        End Property
        Public ReadOnly Property InputPoints() As List(Of Vector2d)
            Get
                Return lInputPoints
            End Get
        End Property
        Public ReadOnly Property InputShapes() As List(Of Shape)
            Get
                Return lInputShapes
            End Get
        End Property
        ''' <summary>
        ''' The setter recomputes the derived parameters, so a new value takes effect at once.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
        Public Property NearnessFactor() As Double
            Get
                Return lNearnessFactor
            End Get
            Set(ByVal value As Double)
                lNearnessFactor = value
                UpdateParams(Me)
            End Set
        End Property
        ''' <summary>
        ''' None skips all refinement. NearPoints places regularizing points along shape edges and
        ''' splits oversized triangles only near input vertices. The remaining mode lays a grid when
        ''' Regularize is set and splits every oversized triangle.
        ''' </summary>
        Public Property RefinementMode() As RefinementModeEnum
            Get
                Return lRefinementMode
            End Get
            Set(ByVal value As RefinementModeEnum)
                lRefinementMode = value
            End Set
        End Property
        ''' <summary>
        ''' Adds regularizing points before the initial triangulation: along shape edges in
        ''' NearPoints mode, otherwise on a grid over the bounding box.
        ''' </summary>
        Public Property Regularize() As Boolean
            Get
                Return lRegularize
            End Get
            Set(ByVal value As Boolean)
                lRegularize = value
            End Set
        End Property
        ''' <summary>
        ''' Scales the target area into the minimum triangle area that keeps a fence point during
        ''' coarsening; larger values drop more points.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 0.05, False, False, False)>
        Public Property ShapeCoarseningFactor() As Double
            Get
                Return lShapeCoarseningFactor
            End Get
            Set(ByVal value As Double)
                lShapeCoarseningFactor = value
            End Set
        End Property
        ''' <summary>
        ''' Hosts the run in the step-by-step debug dialog instead of the status dialog.
        ''' </summary>
        Public Property ShowMeshingDialog() As Boolean
            Get
                Return lShowMeshingDialog
            End Get
            Set(ByVal value As Boolean)
                lShowMeshingDialog = value
            End Set
        End Property
        ''' <summary>
        ''' When ShowMeshingDialog is off, FindMesh calls FindMeshInternal directly without any
        ''' dialog, and exceptions are not caught by FindMesh.
        ''' </summary>
        Public Property SupressStatusDialog() As Boolean
            Get
                Return lSupressStatusDialog
            End Get
            Set(ByVal value As Boolean)
                lSupressStatusDialog = value
            End Set
        End Property
        Public Property TargetSize() As Double
            Get
                Return lTargetSize
            End Get
            Set(ByVal value As Double)
                lTargetSize = value
                UpdateParams(Me)
            End Set
        End Property
        ''' <summary>
        ''' When set, overlapping edges between nested shapes of equal priority are reported as
        ''' invalid shapes, which cancels the run.
        ''' </summary>
        Public Property TreatOverlappingEdgeAsError() As Boolean
            Get
                Return lTreatOverlappingEdgeAsError
            End Get
            Set(ByVal value As Boolean)
                lTreatOverlappingEdgeAsError = value
            End Set
        End Property

        ''' <summary>
        ''' Derives refinement parameters from TargetSize and NearnessFactor. Example: TargetSize 2
        ''' and NearnessFactor 5 give lTargetArea 2² / 2 = 2, edgeClearance 1 and nearnessCriterion
        ''' 10.
        ''' </summary>
        Private Shared Sub UpdateParams(ByVal msh As Mesh)
            msh.lTargetArea = msh.lTargetSize ^ 2 / 2
            msh.edgeClearance = msh.lTargetSize / 2
            msh.nearnessCriterion = msh.lTargetSize * msh.lNearnessFactor
        End Sub

#End Region

#Region "Events (0)"
#End Region

#Region "EventArgs (2)"

        ''' <summary>
        ''' One validation failure: the shape at fault, the kind of failure, the segment or corner
        ''' points involved and, for failures between two shapes, the other shape. Those pairwise
        ''' failures produce two entries, one per shape, each naming the other.
        ''' </summary>
        Public Class InvalidShape
            Private lCadShape As eEntity
            Private lErrorMsg As String
            Private lErrorType As ErrorTypeEnum
            Private lLines As Vector2d()
            Private lOverlapsWith As Mesh.Shape
            Private lShape As Mesh.Shape

            Public ReadOnly Property CadShape As eEntity
                Get
                    Return lCadShape
                End Get
            End Property

            Public ReadOnly Property ErrorMsg As String
                Get
                    Return lErrorMsg
                End Get
            End Property

            Public ReadOnly Property ErrorType As ErrorTypeEnum
                Get
                    Return lErrorType
                End Get
            End Property

            Public ReadOnly Property Lines As Vector2d()
                Get
                    Return lLines
                End Get
            End Property

            Public ReadOnly Property OverlapsWith As Mesh.Shape
                Get
                    Return lOverlapsWith
                End Get
            End Property

            Public ReadOnly Property Shape As Mesh.Shape
                Get
                    Return lShape
                End Get
            End Property

            Public Sub New(ByVal shp As Mesh.Shape, ByVal errTp As ErrorTypeEnum, ByVal errorMsg As String, ByVal lines As Vector2d(), ByVal overlapsWith As Mesh.Shape)
                lErrorType = errTp
                ' Only ShapeCP carries a CAD entity, so CadShape stays Nothing for other shapes,
                ' and ToString then prints only the message.
                If GetType(Mesh.ShapeCP).IsAssignableFrom(shp.GetType()) Then
                    lCadShape = CType(shp, Mesh.ShapeCP).CadShape
                End If
                lLines = lines
                lShape = shp
                lOverlapsWith = overlapsWith
                lErrorMsg = errorMsg
            End Sub

            Public Overrides Function ToString() As String
                If lCadShape Is Nothing Then
                    Return lErrorMsg
                End If
                Return lCadShape.ToString() & ": " & lErrorMsg
            End Function

            ''' <summary>
            ''' SmallAngle and IntersectingEdges concern a single shape. The other three are raised
            ''' for both shapes of a nested pair with equal priority.
            ''' </summary>
            Public Enum ErrorTypeEnum As Integer
                SmallAngle = 0
                SmallIntersectionAngle = 1
                OverlappingEdge = 2
                OverlappingShape = 3
                IntersectingEdges = 4
            End Enum
        End Class

        ''' <summary>
        ''' Progress payload for MeshEventHandler: the phase, a message that can be replaced after
        ''' construction, and the fraction completed.
        ''' </summary>
        Public Class MeshEventArgs
            Private lMessage As String
            Private lFractionComplete As Double
            Private lPhase As StatusEnum

            Public Property Message As String
                Get
                    Return lMessage
                End Get
                Set(ByVal value As String)
                    lMessage = value
                End Set
            End Property

            Public ReadOnly Property Phase As StatusEnum
                Get
                    Return lPhase
                End Get
            End Property

            Public ReadOnly Property FractionComplete As Double
                Get
                    Return lFractionComplete
                End Get
            End Property

            Public Sub New(ByVal Phase As StatusEnum, ByVal msg As String, ByVal FractionComplete As Double)
                lPhase = Phase
                lFractionComplete = FractionComplete
                Message = msg
            End Sub
        End Class

#End Region

#Region "Delegates (2)"
        Public Delegate Sub MeshEventHandler(ByVal sender As Object, ByVal e As MeshEventArgs)
#End Region

        Public Enum RefinementModeEnum As Integer
            None = 0
            Uniform = 1
            NearPoints = 2
        End Enum

        ''' <summary>
        ''' Values follow the order in which the phases run, and code compares them numerically:
        ''' CheckAndConfirmElement queues new triangles for refinement only when the status is above
        ''' Constraining. Canceled sorts below every other value.
        ''' </summary>
        Public Enum StatusEnum As Integer
            Canceled = -1
            NotBegun = 0
            Initializing = 1
            ValidatingShapes = 2
            RegularizingPoints = 3
            InitialMesh = 4
            Constraining = 5
            RefiningBoundaries = 6
            RefiningInterior = 7
            CreatingFourNodeElements = 8
            Done = 9
        End Enum

    End Class

End Namespace
