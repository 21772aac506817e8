' Adapts an expression system's results into chart series. The outer renderer keeps the axis title
' text, the display units and a divisor constant for each axis, and a nested abstract
' SeriesAdapter family turns expressions, table columns, table cells, vectors or a single grid
' value into plotted points. Setting UnitsXString or UnitsYString parses the text into a constant
' and a Units object, rewrites that axis title and re-runs every adapter through
' UpdateAllSeriesData. Each adapter evaluates through UpdateData, which checks suspension, valid
' data, re-entry and the system's state before calling the kind's UpdateDataInternal. Each kind
' converts values into the chart's units, divides by the axis constant, calls SetPoints, reports
' problems with SetError and raises DataUpdated, which the chart re-raises as SeriesDataUpdated.
Option Infer On

Imports MainClassLibrary.Charting
Imports System.Text
Imports System.Text.RegularExpressions

Namespace MathExpressions

    ''' <summary>
    ''' Implements a chart that links to a MathExpressionSystem and displays results of this system's evaluation.
    ''' </summary>
    Public Class ChartRenderer
        Inherits MainClassLibrary.Charting.ChartRenderer

#Region " Events "

        ''' <summary>
        ''' An event to detect changes in series appearance
        ''' </summary>
        Public Event SeriesAppearanceChanged As ObjectChangedEventHandler

        ''' <summary>
        ''' An event to detect changes in series data
        ''' </summary>
        Public Event SeriesDataUpdated As EventHandler

#End Region ' Events

#Region " Properties "

        ''' <summary>
        ''' The x-axis title text, without units
        ''' </summary> 
        Private lAxisXText As String = ""

        ''' <summary>
        ''' The y-axis title text, without units
        ''' </summary> 
        Private lAxisYText As String = ""

        ''' <summary> 
        ''' The constant with which to divide the x values before showing on a log or linear chart
        ''' </summary>
        Private lConstantX As Double = 1

        ''' <summary> 
        ''' The constant with which to divide the y values before showing on a log or linear chart
        ''' </summary>
        Private lConstantY As Double = 1

        ''' <summary>
        ''' The units used for x values
        ''' </summary> 
        Private lUnitsX As Units = Nothing

        ''' <summary>
        ''' The units used for x values
        ''' </summary> 
        Private lUnitsXString As String = ""

        ''' <summary>
        ''' The units used for y values
        ''' </summary> 
        Private lUnitsY As Units = Nothing

        ''' <summary>
        ''' The units used for y values
        ''' </summary> 
        Private lUnitsYString As String = ""

#End Region ' Properties

#Region " ChartRenderer Override "

        ''' <summary> 
        ''' Gets and sets the x-axis title text, without units
        ''' </summary> 
        Public Property AxisXText() As String
            Get
                Return lAxisXText
            End Get
            Set(ByVal Value As String)
                ' An unchanged value returns before the title is rebuilt. The field holds only the
                ' bare text, because UpdateAxisText composes the displayed title from it plus the
                ' unit suffix each time; storing the composed title here would make the suffix
                ' repeat on every rebuild.
                If Value = lAxisXText Then Return
                lAxisXText = Value
                ' True picks the x-axis branch of UpdateAxisText, which combines this text with
                ' lUnitsXString, lUnitsX and lConstantX.
                UpdateAxisText(True)
            End Set
        End Property

        ''' <summary>
        ''' Gets and sets the y-axis title text, without units
        ''' </summary>
        Public Property AxisYText() As String
            Get
                Return lAxisYText
            End Get
            Set(ByVal Value As String)
                ' Same early return as the x-axis text, so setting an identical title leaves the
                ' displayed y-axis title untouched.
                If Value = lAxisYText Then Return
                lAxisYText = Value
                ' False picks the y-axis branch, which combines this text with lUnitsYString,
                ' lUnitsY and lConstantY.
                UpdateAxisText(False)
            End Set
        End Property

        ''' <summary>
        ''' Gets the constant with which to divide the x values before showing on a log or linear chart
        ''' </summary>
        Public ReadOnly Property ConstantX() As Double
            Get
                ' The constant is 0.01 when the units string is "%", 1 when it is blank, and
                ' otherwise whatever Units.TryParse leaves in it, or 1 when parsing fails. Every
                ' adapter divides converted x values by it before plotting.
                ConstantX = lConstantX
            End Get
        End Property

        ''' <summary>
        ''' Gets the constant with which to divide the y values before showing on a log or linear chart
        ''' </summary>
        Public ReadOnly Property ConstantY() As Double
            Get
                ' Set by the UnitsYString setter under the same rules as ConstantX; adapters
                ' divide converted y values by it.
                ConstantY = lConstantY
            End Get
        End Property

#End Region ' ChartRenderer Override

#Region " Implementation-Specific Properties "

        ''' <summary>
        ''' Wraps the chart's live series collection without copying it, so each enumeration
        ''' reflects the series present at that moment. Its enumerator converts every item to
        ''' SeriesAdapter, so the collection is expected to hold only adapters.
        ''' </summary>
        Public ReadOnly Property SeriesAdapters() As IEnumerable(Of SeriesAdapter)
            Get
                SeriesAdapters = New SeriesAdapterCollection(Me.SeriesCollection)
            End Get
        End Property

        Public ReadOnly Property SeriesAdaptersSelected() As IEnumerable(Of SeriesAdapter)
            Get
                ' Same wrapper over only the selected series. RemoveSelectedSeries copies this
                ' view into a list before removing anything, because removal changes the
                ' collection the view reads from.
                SeriesAdaptersSelected = New SeriesAdapterCollection(Me.SeriesCollection.SelectedSeries)
            End Get
        End Property

        ''' <summary> 
        ''' Gets the units used for x values
        ''' </summary> 
        Public ReadOnly Property UnitsX() As Units
            Get
                ' Nothing when the units string is blank or "%". Adapters that find it Nothing
                ' adopt the units of the first value they convert.
                Return lUnitsX
            End Get
        End Property

        ''' <summary> 
        ''' Gets and sets the units used for x values
        ''' </summary> 
        Public Property UnitsXString() As String
            Get
                UnitsXString = lUnitsXString
            End Get
            Set(ByVal Value As String)
                ' Trimming first means " m" and "m" compare equal, so whitespace alone causes no
                ' title rewrite and no re-evaluation of the series.
                Value = Value.Trim()
                If Value = lUnitsXString Then Return
                lUnitsXString = Value

                ' Percent is handled before parsing. Values are divided by 0.01, so a fraction
                ' 0.25 plots as 25, and no Units object is kept; UpdateAxisText recognises the "%"
                ' string itself and appends ", %" to the title.
                If Value = "%" Then
                    lConstantX = 0.01
                    lUnitsX = Nothing
                ElseIf Value = "" Then
                    ' A blank string resets to a divisor of 1 with no units, so values plot as
                    ' their own numbers, with adapters adopting the first units they meet.
                    lConstantX = 1
                    lUnitsX = Nothing
                ElseIf Not Units.TryParse(Value, lConstantX, lUnitsX) Then
                    lConstantX = 1
                    lUnitsX = Units.GetUnits(Value)
                End If

                ' The title is rebuilt first, then every adapter is marked stale and re-evaluated
                ' so its points are reconverted into the new units and divisor.
                UpdateAxisText(True)
                UpdateAllSeriesData(True)
            End Set
        End Property

        ''' <summary> 
        ''' Gets the units used for y values
        ''' </summary> 
        Public ReadOnly Property UnitsY() As Units
            Get
                Return lUnitsY
            End Get
        End Property

        ''' <summary> 
        ''' Gets and sets the units used for y values
        ''' </summary> 
        Public Property UnitsYString() As String
            Get
                UnitsYString = lUnitsYString
            End Get
            Set(ByVal Value As String)
                ' Same trimming rule as UnitsXString, so surrounding spaces never count as a
                ' change.
                Value = Value.Trim()
                If Value = lUnitsYString Then Return
                lUnitsYString = Value

                ' Percent on the y axis: a divisor of 0.01 and no Units object, so y = 0.4 plots
                ' as 40 and the title ends in ", %".
                If Value = "%" Then
                    lConstantY = 0.01
                    lUnitsY = Nothing
                ElseIf Value = "" Then
                    ' A blank y-units string means divisor 1 and no Units, leaving each adapter to
                    ' adopt the first y units it meets.
                    lConstantY = 1
                    lUnitsY = Nothing
                ElseIf Not Units.TryParse(Value, lConstantY, lUnitsY) Then
                    lConstantY = 1
                    lUnitsY = Units.GetUnits(Value)
                End If

                ' The y-axis title is rebuilt before the series are re-run, the same order as for
                ' the x axis.
                UpdateAxisText(False)
                UpdateAllSeriesData(True)
            End Set
        End Property

#End Region ' Implementation-Specific Properties 

#Region " Implementation-Specific Methods "

        ''' <summary>
        ''' Disposes every adapter, which removes its chart and expression-system handlers and runs
        ''' the kind's cleanup, but does not remove it from SeriesCollection. Iterating a ToArray
        ''' snapshot keeps the loop independent of any collection change that disposal might cause.
        ''' </summary>
        Public Sub ClearSeriesAdapters()
            Dim sas() As SeriesAdapter = SeriesCollection.ToArray
            For Each sa As SeriesAdapter In sas
                sa.Dispose()
            Next
        End Sub

        Public Overridable Function AddNewSeries(ByVal tp As SeriesAdapterTypeEnum, ByVal name As String) As SeriesAdapter
            ' Convenience overload that appends the new series at the end of the chart's
            ' collection.
            Return AddNewSeries(tp, name, SeriesAdapter.AddModeEnum.Add)
        End Function

        ''' <summary>
        ''' Factory for the five adapter kinds. Each adapter's constructor adds itself to this chart
        ''' according to addMode, so the caller only receives the reference; the returned adapter
        ''' still needs its kind's Init before it plots anything.
        ''' </summary>
        Public Overridable Function AddNewSeries(ByVal tp As SeriesAdapterTypeEnum, ByVal name As String,
                                                  ByVal addMode As SeriesAdapter.AddModeEnum) As SeriesAdapter

            Dim sa As SeriesAdapter
            Select Case tp
                Case SeriesAdapterTypeEnum.Expressions
                    sa = New ChartRenderer.SeriesAdapterExpressions(Me, name, addMode)
                Case SeriesAdapterTypeEnum.TableColumns
                    sa = New ChartRenderer.SeriesAdapterTableColumns(Me, name, addMode)
                Case SeriesAdapterTypeEnum.TableCells
                    sa = New ChartRenderer.SeriesAdapterTableCells(Me, name, addMode)
                Case SeriesAdapterTypeEnum.Vectors
                    sa = New ChartRenderer.SeriesAdapterVectors(Me, name, addMode)
                Case SeriesAdapterTypeEnum.CustomGrid
                    sa = New ChartRenderer.SeriesAdapterCustomGrid(Me, name, addMode)
                Case Else
                    ' An unrecognised type creates nothing and returns Nothing, leaving the chart
                    ' unchanged.
                    sa = Nothing
            End Select
            Return sa
        End Function

        ''' <summary>
        ''' The number comes from the current count, so with three series the result is "Series 4".
        ''' Nothing here checks that the name is not already in use, so after removals a returned
        ''' name can match an existing one.
        ''' </summary>
        Public Function GetNewSeriesName() As String
            Dim count As Integer = Me.SeriesCollection.Count + 1
            Return "Series " & count.ToString
        End Function

#End Region ' Implementation-Specific Methods 

#Region " Added Functionality : SeriesAdapter Classes "

        ''' <summary>
        ''' Captures the titles the base renderer starts with as the bare text, so the first unit
        ''' change appends units to those titles rather than to an empty string.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            lAxisXText = AxisX.Title.Text
            lAxisYText = AxisY.Title.Text
        End Sub

        ''' <summary>
        ''' Copies the selection into a List, because RemoveSeriesRange takes an IList and removes
        ''' from the very collection the selection view reads from.
        ''' </summary>
        Public Sub RemoveSelectedSeries()
            Dim lst As New List(Of SeriesAdapter)(SeriesAdaptersSelected)
            RemoveSeriesRange(lst)
        End Sub

        Public Sub RemoveSeries(ByVal sa As SeriesAdapter)
            ' A series belonging to another chart throws a plain Exception. Dispose runs before
            ' removal so its RemoveHandler calls reach this chart's relay methods through the
            ' series' Chart property.
            If Not sa.Chart Is Me Then Throw New Exception
            sa.Dispose()
            SeriesCollection.Remove(sa)
        End Sub

        ''' <summary>
        ''' Validates and disposes each item, collects them into an ISeries array sized to the
        ''' input, then removes them all with one RemoveRange call. A foreign series throws part-way
        ''' through, after earlier items were already disposed and before anything is removed.
        ''' </summary>
        Public Sub RemoveSeriesRange(ByVal sas As System.Collections.IList)
            Dim index As Integer
            Dim lst(sas.Count - 1) As ISeries
            Dim sa As SeriesAdapter
            ' The loop variable is typed SeriesAdapter, so each element of the IList is converted
            ' to an adapter; the list must contain adapters only.
            For Each sa In sas
                If Not sa.Chart Is Me Then Throw New Exception
                sa.Dispose()
                lst(index) = sa
                index += 1
            Next
            SeriesCollection.RemoveRange(lst)
        End Sub

        ''' <summary>
        ''' Relay target for every adapter's AppearanceChanged, attached in the SeriesAdapter
        ''' constructor, so listeners subscribe once on the chart instead of once per series.
        ''' </summary>
        Private Sub Series_AppearanceChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            RaiseEvent SeriesAppearanceChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Relay target for every adapter's DataUpdated; the sender is the adapter whose data
        ''' changed.
        ''' </summary>
        Private Sub Series_DataUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
            RaiseEvent SeriesDataUpdated(sender, e)
        End Sub

        ''' <summary>
        ''' Re-evaluates every adapter after a unit change. Adapters holding valid data are first
        ''' marked stale, because UpdateData returns early while data is valid; each then recomputes
        ''' with the chart's invalidated event suppressed, so the chart is notified once at the end
        ''' rather than once per series.
        ''' </summary>
        Private Sub UpdateAllSeriesData(ByVal forceUpdate As Boolean)
            suppressInvalidatedEvent = True
            For Each sa As SeriesAdapter In SeriesAdapters
                ' InvalidateData also sets the "Pending evaluation..." error, which a successful
                ' UpdateDataInternal clears.
                If sa.HasValidData Then SeriesAdapter.InvalidateData(sa)
                sa.UpdateData()
            Next
            suppressInvalidatedEvent = False
            ' One Invalidated notification follows the whole batch once suppression is lifted.
            MyBase.OnInvalidated(New EventArgs)
        End Sub

        ''' <summary>
        ''' Builds the displayed title as text, a comma, an optional constant and the caret-form
        ''' units string. For example, with text "Force" and a parsed constant of 1000 the title is
        ''' "Force, 1000 " followed by the units string; with constant 1 the number is left out;
        ''' with "%" the title is "Force, %".
        ''' </summary>
        Private Sub UpdateAxisText(ByVal xAxis As Boolean)
            If xAxis Then
                If lUnitsXString = "%" Then
                    AxisX.Title.Text = lAxisXText & ", %"
                ElseIf lUnitsX Is Nothing OrElse lAxisXText = "" Then
                    AxisX.Title.Text = lAxisXText
                ElseIf lConstantX = 1 Then
                    AxisX.Title.Text = lAxisXText & ", " & Units.GetUnitsStringWithCarets(lUnitsX)
                Else
                    AxisX.Title.Text = lAxisXText & ", " & lConstantX.ToString & " " & Units.GetUnitsStringWithCarets(lUnitsX)
                End If

            Else
                ' The y-axis branch follows the same four cases in the same order as the x-axis
                ' branch.
                If lUnitsYString = "%" Then
                    AxisY.Title.Text = lAxisYText & ", %"
                ElseIf lUnitsY Is Nothing OrElse lAxisYText = "" Then
                    AxisY.Title.Text = lAxisYText
                ElseIf lConstantY = 1 Then
                    AxisY.Title.Text = lAxisYText & ", " & Units.GetUnitsStringWithCarets(lUnitsY)
                Else
                    AxisY.Title.Text = lAxisYText & ", " & lConstantY.ToString & " " & Units.GetUnitsStringWithCarets(lUnitsY)
                End If
            End If
        End Sub

#Region " SeriesAdapter "

        ''' <summary>
        ''' Base of every adapter kind. It holds the expression-system link, the valid-data flag and
        ''' the suspension state, and implements the shared half of each operation (system change,
        ''' member type change, suspend, resume, update, dispose, match), then calls the matching
        ''' Internal method that each kind overrides.
        ''' </summary>
        Public MustInherit Class SeriesAdapter
            Inherits MainClassLibrary.Charting.Series

            ''' <summary>
            ''' Changed through the ExpressionSystem property, which keeps the Evaluated handler
            ''' attached to the current system only. The table-cells manager writes this field
            ''' directly to mirror its own system onto row adapters without rewiring handlers.
            ''' </summary>
            Protected lExpressionSystem As ExpressionSystem
            Protected lExpressionSystemMemberType As ExpressionSystemMemberTypeEnum
            ''' <summary>
            ''' False means the points are stale or failed. UpdateData returns at once while it is
            ''' True, so every change path clears it before asking for an update.
            ''' </summary>
            Protected lHasValidData As Boolean
            ''' <summary>
            ''' Set by SuspendAutoUpdate. While it is True, UpdateData does nothing and each kind's
            ''' Init only stores and validates its strings.
            ''' </summary>
            Private lIsSuspended As Boolean
            ''' <summary>
            ''' Re-entry guard. Evaluating inside UpdateDataInternal can raise events that call
            ''' UpdateData on the same adapter again; this flag makes such calls return.
            ''' </summary>
            Private isUpdating As Boolean
            ''' <summary>
            ''' The name as entered, possibly containing tags such as &lt;x&gt;. UpdateName writes
            ''' the tag-substituted text into the base Name.
            ''' </summary>
            Protected nameInternal As String
            ''' <summary>
            ''' Render choice for the name. Auto lets ProcessTagsInName decide per name; any other
            ''' value is cast straight to the text renderer's mode.
            ''' </summary>
            Private lRenderTextMode1 As RenderTextModeEnum
            ''' <summary>
            ''' One scratch expression shared by every adapter for validation only.
            ''' ValidateInputString and ValidateParametricExpression set its input, inspect the
            ''' parse and reset it to empty.
            ''' </summary>
            Protected Shared tmpExpression As MathExpression
            ''' <summary>
            ''' DoNothing keeps the new series out of the chart's collection; the table-cells
            ''' manager uses it for row adapters because it adds and removes them itself.
            ''' </summary>
            Public Enum AddModeEnum
                DoNothing
                InsertAtBeginning
                Add
            End Enum

            ''' <summary>
            ''' Template members each kind supplies: its type tag and description, and the
            ''' kind-specific part of disposal, matching, tag substitution, suspend and resume,
            ''' expression-system wiring and evaluation.
            ''' </summary>
            Public MustOverride ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
            Public MustOverride ReadOnly Property Description() As String
            Protected MustOverride Sub DisposeInternal()
            Protected MustOverride Sub MatchInternal(ByVal source As SeriesAdapter)
            Protected MustOverride Function ProcessTagsInName(ByVal nm As String) As String
            Protected MustOverride Sub ResumeAutoUpdateInternal()
            Protected MustOverride Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
            Protected MustOverride Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
            Protected MustOverride Sub SuspendAutoUpdateInternal()
            Protected MustOverride Sub UpdateDataInternal()

            ''' <summary>
            ''' Raised by the kinds through OnDataUpdated; the constructor routes it to the chart,
            ''' which re-raises it as SeriesDataUpdated.
            ''' </summary>
            Public Event DataUpdated As EventHandler

            ''' <summary>
            ''' The chart hears the appearance and data changes of the series; addMode tells where
            ''' the series joins the chart's collection, if at all.
            ''' </summary>
            Protected Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As AddModeEnum)
                MyBase.New(cht, name)
                ' nameInternal and the base Name start out equal; they diverge once UpdateName
                ' substitutes tags.
                nameInternal = name
                ' Both handlers point at the owning chart's private relay methods. Dispose removes
                ' the same pair through the Chart property, so the chart reference must stay the
                ' same between construction and disposal.
                AddHandler AppearanceChanged, AddressOf cht.Series_AppearanceChanged
                AddHandler DataUpdated, AddressOf cht.Series_DataUpdated
                ' Add appends the series, InsertAtBeginning puts it at index 0, and DoNothing
                ' leaves it out of the collection.
                Select Case addMode
                    Case AddModeEnum.Add
                        cht.SeriesCollection.Add(Me)
                    Case AddModeEnum.InsertAtBeginning
                        cht.SeriesCollection.Insert(0, Me)
                End Select
            End Sub

            ''' <summary>
            ''' Releases the links to the chart and the expression system, then those of the kind.
            ''' </summary>
            Public Sub Dispose()
                ' Removal goes through the Chart property, which casts lChart back to this
                ' renderer type, so it must still be the chart the handlers were added to.
                RemoveHandler AppearanceChanged, AddressOf Chart.Series_AppearanceChanged
                RemoveHandler DataUpdated, AddressOf Chart.Series_DataUpdated
                ' The Evaluated handler exists only while a system is set, matching the attach and
                ' detach done in the ExpressionSystem setter.
                If Not lExpressionSystem Is Nothing Then RemoveHandler lExpressionSystem.Evaluated, AddressOf ExpressionSystem_Evaluated
                ' The kind's cleanup runs last, after the shared handlers are removed, so no event
                ' reaches an adapter that is half cleaned up.
                DisposeInternal()
            End Sub

            ''' <summary>
            ''' Gets: the chart to which this series belongs; Similar to the Parent, but this version does not need to be Casted.
            ''' </summary>
            Public ReadOnly Property Chart() As ChartRenderer
                Get
                    ' DirectCast fails if lChart is not this renderer type. Every adapter
                    ' constructor receives a ChartRenderer, either directly or through the
                    ' table-cells manager's Chart, which is what makes the cast succeed.
                    Chart = DirectCast(Me.lChart, ChartRenderer)
                End Get
            End Property

            ''' <summary>
            ''' The name that is displayed to the user in the series editor.  The Name property of the Series class
            ''' may be different from DisplayName because the Name of the Series may contain tags such as "<x>" that
            ''' represent parameters from the Mathematics Environment.  When a series is formed from an Expression, then
            ''' the DisplayName may just be the expression itself, whereas the Name is the processed version of DisplayName.
            ''' </summary>
            Public ReadOnly Property DisplayName() As String
                Get
                    ' Returns the base Name, which UpdateName sets to the tag-substituted text, so
                    ' this reads the processed name while the overloaded Name below returns the
                    ' text as entered.
                    Return MyBase.Name
                End Get
            End Property

            ''' <summary>
            ''' The ExpressionSystem to which the series expressions are registered
            ''' </summary>
            Public Property ExpressionSystem() As ExpressionSystem
                Get
                    ExpressionSystem = lExpressionSystem
                End Get
                Set(ByVal Value As ExpressionSystem)
                    ' Assigning the same system again does no rewiring and no re-evaluation.
                    If Value Is lExpressionSystem Then Return
                    ' The old system's Evaluated handler is removed before the kind rewires its
                    ' expressions, so no event from the old system arrives during the change.
                    If Not lExpressionSystem Is Nothing Then RemoveHandler lExpressionSystem.Evaluated, AddressOf ExpressionSystem_Evaluated
                    lExpressionSystem = Value
                    ' The kind hook runs between detach and attach; lExpressionSystem already
                    ' holds the new value when it runs.
                    SetExpressionSystemInternal(Value)
                    If Not lExpressionSystem Is Nothing Then AddHandler lExpressionSystem.Evaluated, AddressOf ExpressionSystem_Evaluated
                    ' Clearing the flag is what lets the following UpdateData actually recompute
                    ' against the new system.
                    lHasValidData = False
                    UpdateData()
                End Set
            End Property

            ''' <summary>
            ''' If adding to an expressionn system, then then ExpressionSystemMemberType is Persistent, and the expressions
            ''' defined by this series are persisted in the expression system, and thus available to all other members.
            ''' If ExpressionSystemMemberType is Ephemeral, then the expressions are treated as if they were in isolated
            ''' expression systems, not referencing each other or persisting in the expression system.
            ''' </summary>
            Public Overridable Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum
                Get
                    ' Defaults to the enum's zero value until a setter or a match assigns it.
                    ' TableCells overrides this property to read the shared manager's value
                    ' instead.
                    ExpressionSystemMemberType = lExpressionSystemMemberType
                End Get
                Set(ByVal tp As ExpressionSystemMemberTypeEnum)
                    ' Same pattern as the ExpressionSystem setter: store the type, let the kind
                    ' rewire its expressions, mark the data stale, then re-evaluate.
                    If lExpressionSystemMemberType = tp Then Return
                    lExpressionSystemMemberType = tp
                    SetExpressionSystemMemberTypeInternal(tp)
                    lHasValidData = False
                    UpdateData()
                End Set
            End Property

            ''' <summary>
            ''' Is true if the evaluation resulted in data that can be plotted
            ''' </summary>
            Public ReadOnly Property HasValidData() As Boolean
                Get
                    ' Reset to False by every change path and by failed evaluation; set True only
                    ' after a successful UpdateDataInternal pass.
                    Return lHasValidData
                End Get
            End Property

            ''' <summary>
            ''' Read by UpdateData and by each kind's Init and UpdateDataInternal to skip feeding
            ''' and evaluating expressions while suspended.
            ''' </summary>
            Public ReadOnly Property IsSuspended() As Boolean
                Get
                    Return lIsSuspended
                End Get
            End Property

            ''' <summary>
            ''' The name of the series is the tag used in the legend
            ''' </summary>
            Public Overloads Property Name() As String
                Get
                    Name = nameInternal
                End Get

                Set(ByVal Value As String)
                    ' An empty string throws, so the legend never receives an empty entered name;
                    ' an unchanged name returns without reprocessing.
                    If Value = "" Then
                        Throw New System.Exception("Blank names not allowed")
                    ElseIf Value = nameInternal Then
                        Return
                    End If
                    nameInternal = Value
                    ' UpdateName runs the kind's tag substitution on the new entered text and
                    ' pushes the result into the base Name.
                    UpdateName()
                End Set
            End Property

            ''' <summary>
            ''' The RenderTextMode1 is for the name of the series and is analogous to the Appearance.TextRenderMode of the Chart,
            ''' except that this property has Auto option.  
            ''' When this option is selected, then the series name is first processed to substitute tag values, and then, if the
            ''' resulting text, in enclosed in dollar signs and does not contain any other tags, then it is rendered as a math expression.
            ''' Otherwise it is rendered as text.  This tag is useful when the name contains tags referring to math expressions.  For example,
            ''' if the name is "<x>", and the chart x-axis variable has been set to "10 F", then it renders as "10 \text{ \rm{N}}".
            ''' </summary>
            Public Property RenderTextMode1() As RenderTextModeEnum
                Get
                    RenderTextMode1 = lRenderTextMode1
                End Get
                Set(ByVal Value As RenderTextModeEnum)
                    If lRenderTextMode1 = Value Then Return
                    lRenderTextMode1 = Value
                    ' The returned text is discarded; the call is made for its side effect of
                    ' setting RenderTextMode according to the new mode and the current name.
                    ProcessTagsInName(nameInternal)
                    ' Notifies listeners through the base OnChanged with the property name, so the
                    ' change is reported like other appearance changes.
                    OnChanged(New ObjectChangedEventArgs(Me, "RenderTextMode1"))
                End Set
            End Property

            Public Property ShowLegend() As Boolean
                Get
                    ' Legend visibility means the Internal location; any other location reads as
                    ' False, not only None.
                    ShowLegend = Me.LegendLocation = LegendLocationEnum.Internal
                End Get
                Set(ByVal Value As Boolean)
                    ' Comparing against the getter first means assigning False to a series whose
                    ' legend sits somewhere other than Internal leaves that location alone.
                    If Value = ShowLegend Then Return
                    If Value Then
                        LegendLocation = LegendLocationEnum.Internal
                    Else
                        LegendLocation = LegendLocationEnum.None
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Default compatibility for matching is an equal adapter type; TableCells narrows it
            ''' further to equal master status.
            ''' </summary>
            Public Overridable Function CanMatch(ByVal sa As SeriesAdapter) As Boolean
                Return AdapterType = sa.AdapterType
            End Function

            ''' <summary>
            ''' Creates an adapter of the same type on the target chart, appended to its collection,
            ''' and copies everything through Match. Returns False without creating anything for a
            ''' non-master table-cells adapter, since row adapters are produced by their manager.
            ''' </summary>
            Public Function CopyTo(ByVal cht As ChartRenderer, ByRef returnSeries As ChartRenderer.SeriesAdapter) As Boolean
                Dim saThis As SeriesAdapter = Me
                ' The DirectCast is reached only when AdapterType is TableCells, so it cannot fail
                ' for other kinds; returnSeries stays untouched on the False path.
                If AdapterType = SeriesAdapterTypeEnum.TableCells AndAlso Not DirectCast(saThis, SeriesAdapterTableCells).IsMaster Then Return False
                ' The entered name, tags included, is passed so the copy substitutes tags from its
                ' own settings.
                returnSeries = cht.AddNewSeries(AdapterType, Name)
                ' Match copies base series state, render mode and expression system, then the
                ' kind's settings, which re-runs Init on the copy and evaluates it.
                SeriesAdapter.Match(Me, returnSeries)
                Return True
            End Function

            ''' <summary>
            ''' Every Evaluated event from the system asks for an update; UpdateData itself returns
            ''' when data is still valid, suspended, or the system is still evaluating.
            ''' </summary>
            Protected Overridable Sub ExpressionSystem_Evaluated(ByVal sender As Object, ByVal e As EventArgs)
                UpdateData()
            End Sub

            ''' <summary>
            ''' Expands label placeholders for one point: &lt;s&gt; becomes the processed series
            ''' name, and for table-column series each &lt;col(Name)&gt; becomes that column's cell
            ''' in the table row behind the point. For example, "&lt;s&gt;: &lt;col(Temp)&gt;" for a
            ''' point taken from row 7 becomes the name followed by row 7's Temp cell.
            ''' </summary>
            Protected Overrides Function GetLabelText(ByVal pointIndex As Integer) As String
                Dim strReturn As String = MyBase.GetLabelText(pointIndex)
                strReturn = strReturn.Replace("<s>", DisplayName)

                If AdapterType = SeriesAdapterTypeEnum.TableColumns Then
                    ' Note that this section implements case in which point symbol is set to data
                    '   column adapted and it replaces <col(MyColumn.)> with the value in MyColumn.
                    '   in the row corresponding to the mouse-clicked point.
                    Dim reg As New Regex("<col\((.*?)\)>")
                    ' The lazy (.*?) in the pattern stops at the first ")>", so two placeholders
                    ' on one label are matched separately.
                    Dim regMatch As System.Text.RegularExpressions.Match = reg.Match(strReturn)
                    If regMatch.Success Then
                        Dim sa As ChartRenderer.SeriesAdapterTableColumns = CType(Me, ChartRenderer.SeriesAdapterTableColumns)
                        Dim tbl As Table = sa.Table
                        ' The default indexer maps the point index to its source row and returns
                        ' -1 for points past the recorded rows; such labels keep their
                        ' placeholders.
                        Dim indx As Integer = sa(pointIndex)
                        If indx >= 0 AndAlso regMatch.Success Then
                            ' Every match is replaced in turn; strReturn is rewritten inside the
                            ' loop while the match collection was built from the text before any
                            ' replacement.
                            For Each regMatch In reg.Matches(strReturn)
                                ' The captured name is trimmed, so "<col( Temp )>" finds the
                                ' column Temp.
                                Dim nm As String = regMatch.Result("$1").Trim
                                ' A name that is not a column of the table is left in the label as
                                ' typed.
                                If tbl.IsColumnName(nm) Then
                                    Dim col As Table.Column = tbl.Columns(nm)
                                    Dim val As String = col(indx).Value.ToString
                                    strReturn = strReturn.Replace(regMatch.Value, val)
                                End If
                            Next
                        End If
                    End If
                End If
                Return strReturn
            End Function

            ''' <summary>
            ''' Marks the adapter stale without evaluating it and shows "Pending evaluation..."
            ''' until the next successful update; UpdateAllSeriesData uses this so UpdateData does
            ''' not return early.
            ''' </summary>
            Public Shared Sub InvalidateData(ByVal sa As SeriesAdapter)
                sa.lHasValidData = False
                Series.SetError(sa, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Shadows the base Match to add adapter settings. Order matters: the expression system
            ''' is copied before MatchInternal, so the kind's Init evaluates against the source's
            ''' system.
            ''' </summary>
            Public Shared Shadows Sub Match(ByVal source As SeriesAdapter, ByVal destination As SeriesAdapter)
                Series.Match(source, destination)
                ' Copied into the field directly, so the name is not reprocessed here; the Init
                ' that follows refreshes it.
                destination.lRenderTextMode1 = source.lRenderTextMode1
                ' Going through the property detaches the old Evaluated handler, attaches the new
                ' one and triggers an update.
                destination.ExpressionSystem = source.ExpressionSystem
                ' Kind-specific settings move only between identical types; a mismatch copies just
                ' the shared state.
                If destination.AdapterType = source.AdapterType Then destination.MatchInternal(source)
            End Sub

            ''' <summary>
            ''' Appearance-only counterpart of Match: no expression system and no Init, so the
            ''' destination's data stays as it is.
            ''' </summary>
            Public Shared Shadows Sub MatchAppearance(ByVal source As SeriesAdapter, ByVal destination As SeriesAdapter)
                Series.MatchAppearance(source, destination)
                destination.lRenderTextMode1 = source.lRenderTextMode1
                ' Kind-specific appearance is copied only between identical types.
                If destination.AdapterType = source.AdapterType Then destination.MatchAppearanceInternal(source)
            End Sub

            ''' <summary>
            ''' Empty by default; CustomGrid copies label location and orientation, and TableColumns
            ''' copies its sort order.
            ''' </summary>
            Protected Overridable Sub MatchAppearanceInternal(ByVal source As SeriesAdapter)

            End Sub

            ''' <summary>
            ''' Expressions, TableColumns, Vectors and CustomGrid call this at the end of every
            ''' UpdateDataInternal pass, success or failure; TableCells calls it only on the master
            ''' and only when its validity flips.
            ''' </summary>
            Protected Sub OnDataUpdated(ByVal e As EventArgs)
                RaiseEvent DataUpdated(Me, e)
            End Sub

            ''' <summary>
            ''' Walks a subexpression tree and binds every atom whose symbol text equals sd.Symbol
            ''' to sd, converting a non-symbol atom with that text into a symbol atom first. Query
            ''' uses it to bind column names in a filter to per-row local definitions; the tree is
            ''' changed in place.
            ''' </summary>
            Friend Shared Sub PropagateLocalSymbol(ByVal sd As SymbolDefinition, ByVal sx As Subexpression)

                Select Case sx.SubexpressionType
                    ' Arrays and parentheticals are both read as a SubexpressionParenthetical and
                    ' walked as child lists.
                    Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
                        Dim px As SubexpressionParenthetical = CType(sx, SubexpressionParenthetical)
                        For Each sx1 As Subexpression In px
                            PropagateLocalSymbol(sd, sx1)
                        Next

                    Case SubexpressionTypeEnum.Atom
                        Dim sxa As SubexpressionAtom = CType(sx, SubexpressionAtom)
                        Dim a As Atom = sxa.Atom
                        If a.Symbol = sd.Symbol Then
                            ' Only AtomSymbol carries a SymbolDef, so an atom of another type with
                            ' matching text is replaced by a new symbol atom in the same parent
                            ' expression.
                            If a.AtomType <> AtomTypeEnum.Symbol Then
                                sxa.Atom = New AtomSymbol(sx.ParentExpression, sxa.Atom.Symbol) ' coerce it to type symbol
                            End If
                            Dim asym As AtomSymbol = CType(sxa.Atom, AtomSymbol)
                            ' Binding the definition means later evaluation of this atom reads
                            ' sd's value, which Query sets per row.
                            asym.SymbolDef = sd
                        End If

                    ' Compound parts: the base is always walked; the exponent and denominator only
                    ' when present.
                    Case SubexpressionTypeEnum.Compound
                        Dim sxc As SubexpressionCompound = CType(sx, SubexpressionCompound)
                        PropagateLocalSymbol(sd, sxc.BaseExpression)
                        If Not sxc.ExponentExpression Is Nothing Then PropagateLocalSymbol(sd, sxc.ExponentExpression)
                        If Not sxc.DenominatorExpression Is Nothing Then PropagateLocalSymbol(sd, sxc.DenominatorExpression)

                    ' Functions: every argument in the parenthetical list, then the optional
                    ' exponent and denominator. Subexpression types not listed are left as they
                    ' are.
                    Case SubexpressionTypeEnum.Function
                        Dim sxf As SubexpressionFunction = CType(sx, SubexpressionFunction)
                        For Each sx1 As Subexpression In sxf.ParentheticalExpression
                            PropagateLocalSymbol(sd, sx1)
                        Next
                        If Not sxf.ExponentExpression Is Nothing Then PropagateLocalSymbol(sd, sxf.ExponentExpression)
                        If Not sxf.DenominatorExpression Is Nothing Then PropagateLocalSymbol(sd, sxf.DenominatorExpression)

                End Select
            End Sub

            ''' <summary>
            ''' Applies find and replace to the processed name and assigns the result through the
            ''' Name setter, so any tags in the entered name are replaced by their substituted text.
            ''' When Replace returns False the name is unchanged.
            ''' </summary>
            Public Shared Sub ReplaceInName(ByVal sa As SeriesAdapter, ByVal frc As FindReplaceCriteria)
                Dim nmOld As String = sa.DisplayName, nmNew As String = "", msg As String = ""
                If FindReplaceCriteria.Replace(nmOld, frc, nmNew, msg) Then
                    ' Assigning through Name reruns tag substitution; an empty replacement result
                    ' makes the setter throw.
                    sa.Name = nmNew
                End If
            End Sub

            ''' <summary>
            ''' Resume order: clear the flag so UpdateData is not blocked, let the kind refill its
            ''' expressions and handlers, then evaluate. SuspendAutoUpdate left the data invalid, so
            ''' UpdateData recomputes; repeated calls while not suspended do nothing.
            ''' </summary>
            Public Sub ResumeAutoUpdate()
                If Not lIsSuspended Then Return
                lIsSuspended = False
                ResumeAutoUpdateInternal()
                UpdateData()
            End Sub

            ''' <summary>
            ''' Suspension empties the kind's expressions, marks data invalid and shows "Suspended"
            ''' as the series error; repeated calls are ignored.
            ''' </summary>
            Public Sub SuspendAutoUpdate()
                If (lIsSuspended) Then Return
                lIsSuspended = True
                SuspendAutoUpdateInternal()
                lHasValidData = False
                SetError(Me, "Suspended")
            End Sub

            ''' <summary>
            ''' Chart text followed by the entered name, tags included; TableCells appends its row
            ''' index.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return lChart.ToString & "/series: " & Name
            End Function

            ''' <summary>
            ''' The single gate for evaluation. It returns without work when suspended, when data is
            ''' still valid, when already inside an update, or when the system is suppressing or
            ''' running evaluation; the system's Evaluated event calls back here afterwards.
            ''' </summary>
            Public Sub UpdateData()
                ' Suspended adapters skip evaluation altogether; ResumeAutoUpdate clears the flag
                ' and calls back here.
                If IsSuspended Then Return
                If lHasValidData Then Return
                If isUpdating Then Return
                ' Without a system the kind's own checks decide what happens, for example a
                ' missing-system error.
                If Not Me.ExpressionSystem Is Nothing Then
                    If Me.ExpressionSystem.SuppressEvaluation Then Return
                    If Me.lExpressionSystem.IsEvaluating Then Return
                End If
                ' The flag brackets the kind's evaluation so events raised during it cannot start
                ' a second pass on this adapter.
                isUpdating = True
                Me.UpdateDataInternal()
                isUpdating = False

            End Sub

            ''' <summary>
            ''' Pushes processed text into the base Name. An empty result falls back to the entered
            ''' text, so the legend shows something when substitution yields nothing.
            ''' </summary>
            Protected Sub UpdateName()
                Dim nm As String = ProcessTagsInName(nameInternal)
                If nm = "" Then
                    MyBase.Name = nameInternal
                Else
                    MyBase.Name = nm
                End If
            End Sub

            ''' <summary>
            ''' Parses the string in the shared scratch expression and rejects parse errors,
            ''' assignments, function definitions and requests for a value, recording the reason
            ''' with SetError on the given series. True means an expression that can be evaluated
            ''' for plotting.
            ''' </summary>
            Protected Shared Function ValidateInputString(ByVal sa As SeriesAdapter, ByVal inputString As String) As Boolean

                ' Created on first use and kept for every later validation by any adapter.
                If tmpExpression Is Nothing Then tmpExpression = New MathExpression
                Dim me1 As MathExpression = tmpExpression
                me1.InputString = inputString

                ' The function name holds the result; the checks below can only turn it False, and
                ' only the first failing check sets its message.
                ValidateInputString = True
                If Not me1.IsValid Then
                    SetError(sa, "Expression '" & inputString & "' could not be parsed: " & me1.ValidationLog)
                    ValidateInputString = False
                ElseIf (me1.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) Then
                    SetError(sa, "Assigning a symbol is not appropriate for expressions.")
                    ValidateInputString = False
                ElseIf (me1.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) Then
                    SetError(sa, "Defining a function is not appropriate for expressions.")
                    ValidateInputString = False
                ElseIf (me1.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue) Then
                    SetError(sa, "A request for value not appropriate for expressions.")
                    ValidateInputString = False
                End If

                ' Resetting the shared expression leaves no parsed input behind for the next
                ' caller.
                me1.InputString = ""
                Return ValidateInputString

            End Function

        End Class

        ''' <summary>
        ''' ICollection view that forwards every call to the wrapped ISeries collection. Adapters
        ''' pass in as ISeries and come back out through the enumerator's conversion, so the wrapper
        ''' and the chart stay in step.
        ''' </summary>
        Private Class SeriesAdapterCollection
            Implements ICollection(Of SeriesAdapter)
            ''' <summary>
            ''' Reference to the chart's collection, not a copy; changes to either show through the
            ''' other.
            ''' </summary>
            Private seriesCollection As ICollection(Of ISeries)

            Public Sub New(ByVal seriesCollection As ICollection(Of ISeries))
                Me.seriesCollection = seriesCollection
            End Sub

            Public ReadOnly Property Count As Integer Implements ICollection(Of SeriesAdapter).Count
                Get
                    Return seriesCollection.Count

                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of SeriesAdapter).IsReadOnly
                Get
                    Return seriesCollection.IsReadOnly
                End Get
            End Property

            ''' <summary>
            ''' Adding through the view adds to the chart's own collection.
            ''' </summary>
            Public Sub Add(item As SeriesAdapter) Implements ICollection(Of SeriesAdapter).Add
                seriesCollection.Add(item)
            End Sub

            Public Sub Clear() Implements ICollection(Of SeriesAdapter).Clear
                seriesCollection.Clear()
            End Sub

            Public Function Contains(item As SeriesAdapter) As Boolean Implements ICollection(Of SeriesAdapter).Contains
                Return seriesCollection.Contains(item)
            End Function

            ''' <summary>
            ''' Relies on array covariance: the SeriesAdapter array is passed where an ISeries array
            ''' is expected.
            ''' </summary>
            Public Sub CopyTo(array() As SeriesAdapter, arrayIndex As Integer) Implements ICollection(Of SeriesAdapter).CopyTo
                seriesCollection.CopyTo(array, arrayIndex)

            End Sub

            ''' <summary>
            ''' Each call wraps a fresh enumerator from the collection, so every enumeration starts
            ''' at the first series.
            ''' </summary>
            Public Function GetEnumerator() As IEnumerator(Of SeriesAdapter) Implements IEnumerable(Of SeriesAdapter).GetEnumerator
                Return New SeriesAdapterCollectionEnumerator(seriesCollection)
            End Function

            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
                Return New SeriesAdapterCollectionEnumerator(seriesCollection)
            End Function

            Public Function Remove(item As SeriesAdapter) As Boolean Implements ICollection(Of SeriesAdapter).Remove
                Return seriesCollection.Remove(item)
            End Function
        End Class

        ''' <summary>
        ''' Converts each ISeries from the wrapped enumerator into a SeriesAdapter on Current; any
        ''' other series type fails that conversion.
        ''' </summary>
        Private Class SeriesAdapterCollectionEnumerator
            Implements IEnumerator(Of SeriesAdapter)
            Private seriesCollectionEnumrerator As IEnumerator(Of ISeries)

            Public Sub New(ByVal seriesCollection As IEnumerable(Of ISeries))
                seriesCollectionEnumrerator = seriesCollection.GetEnumerator
            End Sub

            ''' <summary>
            ''' Same item as IEnumerator_Current, returned through the typed interface.
            ''' </summary>
            Public ReadOnly Property Current As SeriesAdapter Implements IEnumerator(Of SeriesAdapter).Current
                Get
                    Return seriesCollectionEnumrerator.Current

                End Get
            End Property

            Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
                Get
                    Return seriesCollectionEnumrerator.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Return seriesCollectionEnumrerator.MoveNext
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                seriesCollectionEnumrerator.Reset()
            End Sub

#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                ' The inner enumerator is disposed once; later calls only set the flag again.
                If Not Me.disposedValue Then
                    If disposing Then
                        seriesCollectionEnumrerator.Dispose()
                    End If
                End If
                Me.disposedValue = True
            End Sub

            ''' <summary>
            ''' No finalizer is declared, so SuppressFinalize only follows the standard dispose
            ''' pattern.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

#End Region ' SeriesAdapter

#Region " Custom Grid "

        ''' <summary>
        ''' Draws one straight grid line at a single evaluated value: a vertical line at x when
        ''' AxisX is set, otherwise a horizontal line at y, with an optional label placed along it.
        ''' SetPoints gives two points sharing the value, and Layout fills the free coordinate with
        ''' the opposite axis's range.
        ''' </summary>
        Public Class SeriesAdapterCustomGrid
            Inherits SeriesAdapter

            Private lAxisX As Boolean ' True if grid is vertical
            Private lDescription As String
            Private lExpression As MathExpression
            Private lExpressionString As String = ""
            ''' <summary>
            ''' Set by Init once the string validates; UpdateDataInternal does nothing until it is
            ''' True.
            ''' </summary>
            Private inputStringsValid As Boolean
            ''' <summary>
            ''' Raised while this adapter itself changes the expression's input or system, so its
            ''' own edits do not mark the data pending.
            ''' </summary>
            Private ignoreEvaluationChanged As Boolean

            ''' <summary>
            ''' Position of the label along the line as a fraction, 0 at one end and 1 at the other;
            ''' values outside 0..1, including NaN, mean no label.
            ''' </summary>
            Private lLabelLocation As Double = 0.0

            ''' <summary>
            ''' Created in the constructor and restyled on every Draw, so its style follows the
            ''' chart's current tick-label style.
            ''' </summary>
            Private label As TextObject

            Public Overrides ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                Get
                    Return SeriesAdapterTypeEnum.CustomGrid
                End Get
            End Property

            ''' <summary>
            ''' If the series adapter represents a custom grid, then AxisX true to indicate that the custom series represents
            ''' a vertical grid that intersects the x-axis.  
            ''' </summary>
            Public ReadOnly Property AxisX() As Boolean
                Get
                    Return lAxisX
                End Get
            End Property

            Public Overrides ReadOnly Property Description() As String
                Get
                    Return lDescription
                End Get
            End Property

            ''' <summary>
            ''' If AxisX is true, then v = f(x) where f(x) returns a series of points that define a custom
            ''' vertical gridline in Cartesian coordinates.  If AxisX is false, then 
            ''' u = f(y) where f(y) returns a series of points that define a custom
            ''' horizontal gridline in Cartisian coordinates.  
            ''' </summary>
            Protected Property Expression() As MathExpression
                Get
                    Expression = lExpression
                End Get
                Set(ByVal Value As MathExpression)
                    ' The handler follows the expression: removed from the old one and attached to
                    ' the new one.
                    If Not lExpression Is Nothing Then
                        RemoveHandler lExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                    lExpression = Value
                    If Not lExpression Is Nothing Then
                        AddHandler lExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                End Set
            End Property

            ''' <summary>
            ''' If AxisX is True, then the ExpressionString defines x, where v = f(x) where f(x) returns a series of points that define a custom
            ''' vertical gridline in Cartesian coordinates.  In this case,the x-intercept of the custom vertical grid is given by Expression, 
            ''' x(yCS=0), and the slope of the custom vertical grid
            ''' is numerically equal to 1/(dx/dyCS).  If AxisX is False, then the ExpressionString defines y, that is v = f(y) returns 
            ''' a series of points that define a custom horizontal gridline in Cartesian coordinates, where the y-intercept
            ''' is given by Expression, y(xCS=0), and the slope of the gridline is numerically equal to dy/dxCS.
            ''' </summary>
            Public ReadOnly Property ExpressionString() As String
                Get
                    ExpressionString = lExpressionString
                End Get
            End Property

            ''' <summary>
            ''' The constructor creates the expression, so it is expected to be set; its input is
            ''' emptied before the reference is dropped.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                RemoveHandler lExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                lExpression.InputString = ""
                lExpression = Nothing
            End Sub

            Public ReadOnly Property HasLabel() As Boolean
                Get
                    ' Written with Not and comparisons so NaN, which fails every comparison,
                    ' returns False along with values below 0 or above 1.
                    If Not (lLabelLocation >= 0) OrElse Not (lLabelLocation <= 1) Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property

            Public ReadOnly Property LabelLocation() As Double
                Get
                    LabelLocation = lLabelLocation
                End Get
            End Property

            ''' <summary>
            ''' Draws the line through the base, then the label: it copies the chart's tick-label
            ''' style, sets the background to the graph-area color so the text masks the line behind
            ''' it, and anchors the text by linear interpolation between the line's two screen
            ''' points.
            ''' </summary>
            Protected Friend Overrides Sub Draw(ByVal g As System.Drawing.Graphics, ByVal context As GraphicsContextEnum)
                MyBase.Draw(g, context)

                Dim loc As Double = lLabelLocation
                ' Checked after the base draw, so the line appears even without a label.
                If Not HasLabel Then Return

                ChartRenderer.MatchTextStyle(Chart, ItemTypeEnum.AxisTickLabel, label.TextStyle)
                label.TextStyle.BackColor = Chart.brushes(ItemTypeEnum.GraphArea).Color
                ' The first two entries of lPointsCS are taken as the ends of the line.
                Dim pntA As System.Drawing.PointF = lPointsCS(0)
                Dim pntB As System.Drawing.PointF = lPointsCS(1)

                Dim reverseOrder As Boolean
                ' A vertical line gets text rotated 90 degrees and takes its direction from the y
                ' axis; a horizontal line uses the x axis.
                If lAxisX Then
                    label.Angle = 90
                    reverseOrder = lChart.AxisY.ReverseOrder
                Else
                    label.Angle = 0
                    reverseOrder = lChart.AxisX.ReverseOrder
                End If

                ' On a reversed axis the ends are swapped, which changes which end a location of 0
                ' refers to.
                If reverseOrder Then
                    pntA = pntB
                    pntB = lPointsCS(0)
                End If

                ' Below 0.3 uses CenterLeft, above 0.7 uses CenterRight, and anything between is
                ' centered.
                Select Case loc
                    Case Is < 0.3
                        label.Alignment = Alignment.CenterLeft
                    Case Is > 0.7
                        label.Alignment = Alignment.CenterRight
                    Case Else
                        label.Alignment = Alignment.CenterCenter
                End Select
                ' Anchor = A + loc·(B − A). For example, loc 0.25 with A = (100, 400) and B =
                ' (100, 0) gives (100, 300).
                label.Anchor = New System.Drawing.PointF(pntB.X * loc + pntA.X * (1 - loc), pntB.Y * loc + pntA.Y * (1 - loc))
                ' The label uses the mode ProcessTagsInName last chose, so a name that is exactly
                ' <x> is drawn as a math expression in Auto mode.
                label.RenderMode = RenderTextMode
                ' Casting to Series reads the base Name, the processed text, rather than the
                ' entered text with tags.
                label.Text = DirectCast(Me, Series).Name
                label.Draw(g)
            End Sub

            ''' <summary>
            ''' Turns an outside re-evaluation into a pending state without recomputing; the
            ''' system's Evaluated event triggers the recompute later.
            ''' </summary>
            Private Sub Expression_EvaluationChanged(ByVal sender As Object, ByVal e As EventArgs)
                ' Changes this adapter causes itself are ignored, and so are changes while data is
                ' already invalid, so the error message is not rewritten.
                If ignoreEvaluationChanged Then Return
                If Not lHasValidData Then Return
                lHasValidData = False
                Series.SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Stores the value expression, orientation and label location, builds the description,
            ''' validates, then feeds the expression and evaluates. It returns True on success and
            ''' also while suspended (validated but not fed), and False on invalid input or failed
            ''' evaluation.
            ''' </summary>
            Public Function Init(ByVal xString As String, ByVal isTickX As Boolean, ByVal labelLocation As Double) As Boolean
                lHasValidData = False
                inputStringsValid = False

                ' Orientation is stored before validation, so a failed Init still changes which
                ' axis the line belongs to.
                lAxisX = isTickX

                lExpressionString = xString
                lLabelLocation = labelLocation

                ' The description lists what was requested, whether or not validation then passes.
                lDescription = "Series type: " & AdapterType.ToString & vbLf
                lDescription &= "Expression: " & xString & vbLf
                lDescription &= "X Axis (vertical grid) : " & isTickX.ToString & vbLf
                lDescription &= "Label location: " & labelLocation.ToString & vbLf


                ' A validation failure leaves inputStringsValid False, so later UpdateData calls
                ' do nothing until Init succeeds.
                If Not SeriesAdapter.ValidateInputString(Me, lExpressionString) Then
                    lHasValidData = False
                    Return False
                End If

                ' Valid strings enable UpdateDataInternal from here on.
                inputStringsValid = True
                ' While suspended the string is only stored; ResumeAutoUpdateInternal feeds it to
                ' the expression later.
                If IsSuspended Then Return True
                ' The ignore flag stops this adapter's own input change from marking the data
                ' pending.
                ignoreEvaluationChanged = True
                lExpression.InputString = xString
                ignoreEvaluationChanged = False
                ' Init has cleared lHasValidData, so this call recomputes unless the system is
                ' suppressing or running evaluation.
                UpdateData()
                Return Me.HasValidData
            End Function

            ''' <summary>
            ''' Layout works on paired x and y arrays, so the constant dimension is filled with the
            ''' opposite axis's current range, making the line span the plot. For example, a
            ''' vertical line at x = 5 with a y axis running 0..10 is laid out from (5, 0) to (5,
            ''' 10).
            ''' </summary>
            Protected Friend Overrides Function Layout(ByRef isTransparent As Boolean) As Boolean

                ' Only done when points exist; otherwise the base layout runs on the arrays as
                ' they are.
                If Me.lHasValidData Then
                    ' fill in the empty dimension so that the layout manager can handle
                    '   this series even though it calls for a grid line, not a series of points.
                    If lAxisX Then
                        valuesInternalY(0) = Me.lChart.AxisY.MinValue
                        valuesInternalY(1) = Me.lChart.AxisY.MaxValue
                    Else
                        valuesInternalX(0) = Me.lChart.AxisX.MinValue
                        valuesInternalX(1) = Me.lChart.AxisX.MaxValue
                    End If
                End If
                ' Base layout decides isTransparent and the result from the completed arrays.
                Return MyBase.Layout(isTransparent)
            End Function

            ''' <summary>
            ''' Copies the definition by re-running Init, which evaluates in this adapter's own
            ''' expression system.
            ''' </summary>
            Protected Overrides Sub MatchInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterCustomGrid = CType(source, SeriesAdapterCustomGrid)
                Init(sa.lExpressionString, sa.lAxisX, sa.lLabelLocation)
            End Sub

            ''' <summary>
            ''' The appearance copy takes the label position and the orientation without touching
            ''' the expression or re-evaluating.
            ''' </summary>
            Protected Overrides Sub MatchAppearanceInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterCustomGrid = CType(source, SeriesAdapterCustomGrid)
                lLabelLocation = sa.lLabelLocation
                lAxisX = sa.lAxisX
            End Sub

            ''' <summary>
            ''' Grid lines are left out of automatic axis extents and out of the legend, so a line
            ''' at x = 1000 does not stretch the x axis to include 1000.
            ''' </summary>
            Protected Friend Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As AddModeEnum)
                MyBase.New(cht, name, addMode)
                ' Set before anything else so the first layout already ignores this series for
                ' auto extents.
                IgnoreForAutoExtents = True
                ShowLegend = False
                label = New TextObject
                label.AddMarginX = True

                ' Going through the property attaches the EvaluationChanged handler.
                Expression = New MathExpression

            End Sub

            ''' <summary>
            ''' Substitutes &lt;x&gt; with the expression text. A name that is exactly &lt;x&gt;
            ''' becomes the expression's prefix or suffix comment when it has one, otherwise the
            ''' expression string itself, which Auto mode renders as math; &lt;x&gt; inside longer
            ''' text is replaced verbatim and rendered as plain text.
            ''' </summary>
            Protected Overrides Function ProcessTagsInName(ByVal nm As String) As String
                Dim ret As Boolean

                ' Without an expression string, or without the tag, the name passes through
                ' unchanged.
                If ExpressionString <> "" AndAlso nm.Contains("<x>") Then
                    If nm = "<x>" Then
                        If Not Expression Is Nothing AndAlso Expression.IsValid Then
                            ' A comment on the expression takes priority as a readable name, and
                            ' ret stays False so it renders as plain text.
                            If Expression.ExpressionDescriptor And MathExpressionDescriptorEnum.PrefixComment Then
                                nm = Expression.CommentPrefix
                            ElseIf Expression.ExpressionDescriptor And MathExpressionDescriptorEnum.SuffixComment Then
                                nm = Expression.CommentSuffix
                            Else
                                nm = ExpressionString
                                ' ret marks that the whole name is an expression, the one case
                                ' Auto mode renders as math.
                                ret = True
                            End If
                        Else
                            nm = ExpressionString
                            ret = True
                        End If
                    Else
                        ' An embedded tag leaves ret False, so Auto mode renders the mixed text as
                        ' plain text.
                        nm = nm.Replace("<x>", ExpressionString)
                    End If
                End If

                ' Auto decides from ret; any other setting is cast directly to the renderer's
                ' mode.
                If RenderTextMode1 = RenderTextModeEnum.Auto Then
                    If ret Then
                        RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    Else
                        RenderTextMode = TextRenderer.RenderModeEnum.Default
                    End If
                Else
                    ' The cast maps the enums by numeric value.
                    RenderTextMode = CType(RenderTextMode1, TextRenderer.RenderModeEnum)
                End If

                Return nm

            End Function

            ''' <summary>
            ''' Refills the expression from the stored string and reattaches the handler that
            ''' SuspendAutoUpdateInternal removed.
            ''' </summary>
            Protected Overrides Sub ResumeAutoUpdateInternal()

                ' The input is set before the handler is reattached, so the refill itself does not
                ' mark data pending.
                lExpression.InputString = lExpressionString
                If Not lExpression Is Nothing Then
                    AddHandler lExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
            End Sub

            ''' <summary>
            ''' Joins the expression to the system with the current member type, or detaches it
            ''' entirely when there is no system or the type is None; the ignore flag hides the
            ''' resulting evaluation changes.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
                ignoreEvaluationChanged = True
                ' None means the expression is evaluated on its own, outside any system.
                If xs Is Nothing OrElse Me.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
                    lExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                Else
                    lExpression.SetExpressionSystem(xs, Me.ExpressionSystemMemberType)
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Same rule as SetExpressionSystemInternal, with the new type and the current system.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
                ignoreEvaluationChanged = True
                If Me.ExpressionSystem Is Nothing OrElse tp = ExpressionSystemMemberTypeEnum.None Then
                    lExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                Else
                    If Not Me.ExpressionSystem Is Nothing Then
                        lExpression.SetExpressionSystem(Me.ExpressionSystem, tp)
                    End If
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Detaches first and empties the input second, so emptying the expression does not
            ''' mark data pending.
            ''' </summary>
            Protected Overrides Sub SuspendAutoUpdateInternal()

                If Not lExpression Is Nothing Then

                    RemoveHandler lExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    lExpression.InputString = ""
                End If
            End Sub

            ''' <summary>
            ''' Turns the expression's value into a two-point line. Dates become file-time numbers
            ''' and are allowed only for vertical lines; numbers are converted into the chart's axis
            ''' units and divided by the axis constant. For example, if the conversion leaves 0.4
            ''' unchanged, an axis set to "%" (constant 0.01) places the line at 40.
            ''' </summary>
            Protected Overrides Sub UpdateDataInternal()

                ' The one-pass Do lets every Exit Do jump straight to the shared DataUpdated
                ' notification at the end.
                Do
                    If Not inputStringsValid Then Exit Do
                    If IsSuspended Then Exit Do

                    ' The name is refreshed before evaluation is checked, so tag substitution
                    ' reflects the current strings even when evaluation fails.
                    If nameInternal.Contains("<x>") OrElse nameInternal.Contains("<y>") Then UpdateName()

                    ' Reads the expression's last evaluation rather than evaluating here;
                    ' evaluation is driven by the expression system.
                    If Not lExpression.IsEvaluated Then
                        lHasValidData = False
                        SetError(Me, "Expression not evaluated: " & lExpression.ValidationLog)
                        Exit Do
                    End If
                    ' Only Date and Number value types can be plotted; anything else falls to the
                    ' final Else with an error naming the type.
                    Dim gv As GeneralValue = lExpression.Value
                    Dim x0 As Double

                    If gv.ValueType = ValueTypeEnum.Date Then

                        ' File time turns the date into a number comparable with other date values
                        ' on the axis; chart units and the constant are not applied to dates.
                        x0 = gv.Date.ToFileTime
                        If lAxisX Then
                            SetPoints(New Double() {x0, x0}, New Double() {0, 0})
                            ' The error is cleared only on a change from invalid to valid, so
                            ' repeat updates do not clear it again.
                            If Not lHasValidData Then
                                ClearError(Me)
                                lHasValidData = True
                            End If
                        Else
                            lHasValidData = False
                            SetError(Me, "Dates are only allowed on the x-axis.")
                            Exit Do
                        End If
                        UpdateName()

                    ElseIf gv.ValueType = ValueTypeEnum.Number Then
                        ' Units and divisor come from the axis the line crosses.
                        Dim u As Units
                        Dim factor As Double
                        If lAxisX Then
                            u = Me.Chart.UnitsX
                            factor = Me.Chart.ConstantX
                        Else
                            u = Me.Chart.UnitsY
                            factor = Me.Chart.ConstantY
                        End If

                        ' Conversion into the axis units must succeed; incompatible units stop
                        ' with an error that names the value's units.
                        If Units.TryConvert(gv.Number, gv.Units, u, x0) Then
                            If Not lHasValidData Then
                                ClearError(Me)
                                lHasValidData = True
                            End If

                            ' Dividing by the axis constant gives the plotted number; with the "%"
                            ' setting (0.01), 0.4 becomes 40.
                            x0 = x0 / factor

                            ' x0 goes into the x array for a vertical line or the y array for a
                            ' horizontal one; the zeros are replaced during Layout.
                            If lAxisX Then
                                SetPoints(New Double() {x0, x0}, New Double() {0, 0})
                            Else
                                SetPoints(New Double() {0, 0}, New Double() {x0, x0})
                            End If
                            UpdateName()

                        Else
                            lHasValidData = False
                            SetError(Me, "X value has units (" & gv.Units.ToString & ") that are inconsistent with the series X units.")
                            Exit Do
                        End If
                    Else
                        lHasValidData = False
                        SetError(Me, "Expression evaluates to non-numeric value type: " & gv.ValueType.ToString & ".")
                        Exit Do
                    End If

                    ' Reached only after a successful branch; both branches already set the flag,
                    ' so this only confirms it.
                    If Not lHasValidData Then
                        ClearError(Me)
                        lHasValidData = True
                    End If
                Loop While False

                ' Raised on every pass, success or failure, so listeners can show the series error
                ' as well as new points.
                OnDataUpdated(New EventArgs())

            End Sub


        End Class

#End Region

#Region " Expressions "

        ''' <summary>
        ''' Plots a parametric curve. A parameter symbol runs from a minimum to a maximum
        ''' expression; the x and y expressions are evaluated at each step inside a private capsule
        ''' that holds the parameter as a local symbol; and each step is refined by recursive
        ''' midpoint subdivision until the curve lies within the error tolerance of its straight
        ''' segments.
        ''' </summary>
        Public Class SeriesAdapterExpressions
            Inherits SeriesAdapter

            ''' <summary>
            ''' Axis divisors sampled at the start of each UpdateDataInternal pass and used by
            ''' Evaluate for every point.
            ''' </summary>
            Private cX As Double
            Private cY As Double
            ''' <summary>
            ''' Set by Init after every string validates; cleared when a reparsed x or y string
            ''' fails validation.
            ''' </summary>
            Private inputStringsValid As Boolean
            ''' <summary>
            ''' Built by Init from the requested values, including a MinPoints value that is later
            ''' raised to 2.
            ''' </summary>
            Private lDescription As String
            Private lErrorTolerance As Double 'The maximum error to be tolerated along an individual step (x(i),x(i+1)) in 
            '                   the parametric expression.  If it is not met, then the mid-points for that step are used to try to 
            '                   meet the tolerance, recursively.
            Private ignoreEvaluationChanged As Boolean
            Private lMinPoints As Integer ' The nominal number of points to make up the interval from min param to max param.
            '              Often, more points will be plotted to meet the tolerance.

            Private paramMaxExpression As MathExpression ' Defines the maximum parametric variable value.
            Private lparamMaxExpressionString As String = "" ' the expression that defines the max parametric variable. It may be a number or another expression.

            Private paramMinExpression As MathExpression ' Defines the minimum parametric variable value.
            Private lparamMinExpressionString As String = "" ' the expression that defines the minimum parametric variable. It may be a number or another expression.

            ''' <summary>
            ''' Parameter name as entered; ValidateParametricExpression requires it to parse to a
            ''' single symbol, unit or function atom.
            ''' </summary>
            Private lparamString As String = ""

            ''' <summary>
            ''' Local symbol created in the capsule on each pass; its constant is set before each x
            ''' and y evaluation.
            ''' </summary>
            Private paramSymbol As SymbolDefinition

            Private uX As Units  ' The units of the x plot data
            Private uY As Units  ' The units of the y plot data

            ''' <summary>
            ''' Receives Parsed events from construction onward, so edits to its input are
            ''' revalidated and recorded.
            ''' </summary>
            Private xExpression As MathExpression
            Private lxExpressionString As String = ""

            Private yExpression As MathExpression
            Private lyExpressionString As String = ""

            ''' <summary>
            ''' Capsule standing between these expressions and the chart's system. All four
            ''' expressions are persistent members of it, which lets them reference each other and
            ''' the parameter symbol created in it.
            ''' </summary>
            Private lXsCapsule As ExpressionSystemCapsule


            ''' <summary>
            ''' Identifies the kind for CanMatch, CopyTo and the factory.
            ''' </summary>
            Public Overrides ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                Get
                    Return SeriesAdapterTypeEnum.Expressions
                End Get
            End Property

            Public Overrides ReadOnly Property Description() As String
                Get
                    Return lDescription
                End Get
            End Property

            ''' <summary>
            ''' The maximum error allowed in a linear regression having only two points. The length of the longest
            ''' line segment between two points in Cartesian coordinates to the corresponding value on the curve 
            ''' should not exceed the Chart span times ErrorTolerance.
            ''' </summary>
            Public ReadOnly Property ErrorTolerance() As Double
                Get
                    Return lErrorTolerance
                End Get
            End Property

            ''' <summary>
            ''' The minimum number of points to use to construct the series.  These points are linearly
            ''' interpolated to produce a piece-wise graph that represents the graph of the data.  Additional
            ''' points will be added if needed to meet the error tolerance specified by ErrorTolerance.
            ''' </summary>
            Public ReadOnly Property MinPoints() As Integer
                Get
                    Return lMinPoints
                End Get
            End Property

            Public ReadOnly Property paramMaxExpressionString() As String
                Get
                    Return lparamMaxExpressionString
                End Get
            End Property


            Public ReadOnly Property paramMinExpressionString() As String
                Get
                    Return lparamMinExpressionString
                End Get
            End Property

            Public ReadOnly Property ParamString() As String
                Get
                    Return lparamString
                End Get
            End Property

            Public ReadOnly Property xExpressionString() As String
                Get
                    Return lxExpressionString
                End Get
            End Property

            ''' <summary>
            ''' If AdapterType is Expressions, then XsCapsule is the ExpressionSystemCapsule used to hold local symbols to float the
            ''' series from other expressions.
            ''' </summary>
            Protected Property XsCapsule() As ExpressionSystemCapsule
                Get
                    XsCapsule = lXsCapsule
                End Get
                Set(ByVal Value As ExpressionSystemCapsule)
                    ' Moving to another capsule first detaches the Invalidated handler and all
                    ' four expressions from the old one.
                    If Not lXsCapsule Is Nothing Then
                        RemoveHandler lXsCapsule.Invalidated, AddressOf ExpressionCapsule_Invalidated
                        MathExpression.SetExpressionSystem(paramMaxExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                        MathExpression.SetExpressionSystem(paramMinExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                        MathExpression.SetExpressionSystem(xExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                        MathExpression.SetExpressionSystem(yExpression, Nothing, ExpressionSystemMemberTypeEnum.None)

                    End If
                    ' Nothing is accepted, leaving the four expressions outside any system.
                    lXsCapsule = Value
                    If Not lXsCapsule Is Nothing Then
                        AddHandler lXsCapsule.Invalidated, AddressOf ExpressionCapsule_Invalidated
                        ' Each expression joins as persistent so they can reference each other and
                        ' the local parameter symbol.
                        MathExpression.SetExpressionSystem(paramMaxExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                        MathExpression.SetExpressionSystem(paramMinExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                        MathExpression.SetExpressionSystem(xExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                        MathExpression.SetExpressionSystem(yExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    End If
                End Set
            End Property

            Public ReadOnly Property yExpressionString() As String
                Get
                    Return lyExpressionString
                End Get
            End Property

            ''' <summary>
            ''' Detaches every handler and the capsule from all four expressions and drops them; the
            ''' adapter cannot be evaluated afterwards.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                ' Removing a handler that was never attached does nothing, so the x and y removals
                ' are harmless when no resume has attached them.
                RemoveHandler paramMaxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler paramMinExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler xExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler yExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged

                ' The capsule is expected to exist; the constructor creates it.
                RemoveHandler lXsCapsule.Invalidated, AddressOf ExpressionCapsule_Invalidated
                MathExpression.SetExpressionSystem(paramMaxExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                MathExpression.SetExpressionSystem(paramMinExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                MathExpression.SetExpressionSystem(xExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                MathExpression.SetExpressionSystem(yExpression, Nothing, ExpressionSystemMemberTypeEnum.None)

                ' Dropping the references makes any later use of these expressions fail rather
                ' than run on stale state.
                paramMaxExpression = Nothing
                paramMinExpression = Nothing
                xExpression = Nothing
                yExpression = Nothing
            End Sub

            ''' <summary>
            ''' Evaluates x and y at the parameter value currently set in paramSymbol and returns
            ''' plotted coordinates, or False with a message. It calls each main subexpression's
            ''' Evaluate directly, so every parameter value yields fresh results.
            ''' </summary>
            Private Function Evaluate(ByRef retX As Double, ByRef retY As Double, ByRef errorMsg As String) As Boolean

                ' Symbols hosted by the capsule are evaluated first so x and y see current values.
                If lXsCapsule.HasHostedSymbols Then lXsCapsule.Evaluate()
                Dim em As String = ""

                ' New values per call, so a failed evaluation leaves nothing behind for the next
                ' point.
                Dim vx As New GeneralValue
                Dim vy As New GeneralValue
                ' x is evaluated before y, so when both fail only the x error is reported.
                If Not xExpression.subexpressionMain.Evaluate(vx, em) Then
                    errorMsg = "X expression not evaluated: " & em
                    Return False
                ElseIf Not yExpression.subexpressionMain.Evaluate(vy, em) Then
                    errorMsg = "Y expression not evaluated: " & em
                    Return False
                ElseIf vx.ValueType <> vy.ValueType Then
                    errorMsg = "X and Y expressions are of different value types: " & vx.ValueType.ToString & " and " & vy.ValueType.ToString & "."
                    Return False
                End If

                With vx
                    If .ValueType = ValueTypeEnum.Date Then
                        ' A date becomes its file time, without unit conversion or the divisor.
                        retX = .Date.ToFileTime

                    ElseIf .ValueType = ValueTypeEnum.Number Then

                        ' Infinite or NaN values stop the whole curve rather than leaving a gap.
                        If Double.IsInfinity(.Number) Then
                            errorMsg = "Infinite X value." : Return False
                        ElseIf Double.IsNaN(.Number) Then
                            errorMsg = "NaN X value." : Return False
                        End If

                        ' If this is the first number evaluated and uX wasn't specified in the
                        '   Chart renderer, then use this unit as the default.
                        '
                        If uX Is Nothing AndAlso Not .Units Is Nothing Then uX = .Units

                        ' The number is divided by cX first and then converted into uX, the chart
                        ' units or the first units seen in this pass.
                        If Not Units.TryConvert(.Number / cX, .Units, uX, retX) Then
                            errorMsg = "X value has units that are inconsistent with the chart axis-X units." : Return False
                        End If

                    Else
                        errorMsg = "X value not numeric; value type: " & vx.ValueType.ToString & "; value: '" & vx.ToString & "'." : Return False
                    End If
                End With

                ' Do the same to the y data...
                With vy
                    ' Only numeric y values are converted; every other type ends the pass with a
                    ' message naming the type and value.
                    If .ValueType = ValueTypeEnum.Number Then

                        If Double.IsInfinity(.Number) Then
                            errorMsg = "Infinite Y value." : Return False
                        ElseIf Double.IsNaN(.Number) Then
                            errorMsg = "NaN Y value." : Return False
                        End If

                        ' The first y units seen become the target when the chart set none, so
                        ' every later point must convert to them.
                        If uY Is Nothing AndAlso Not .Units Is Nothing Then uY = .Units

                        ' Divided by cY, then converted into uY, in the same order as x.
                        If Not Units.TryConvert(.Number / cY, .Units, uY, retY) Then
                            errorMsg = "Y value has units that are inconsistent with the chart axis-Y units." : Return False
                        End If
                    Else
                        errorMsg = "Y value not numeric; value type: " & vy.ValueType.ToString & "; value: '" & vy.ToString & "'." : Return False
                    End If
                End With

                ' Both coordinates are set only when every check passed.
                Return True

            End Function

            ''' <summary>
            ''' Marks the curve pending when the min or max expression re-evaluates; x and y changes
            ''' arrive through Expression_Parsed instead.
            ''' </summary>
            Private Sub Expression_EvaluationChanged(ByVal sender As Object, ByVal e As EventArgs)
                If ignoreEvaluationChanged Then Return
                If Not lHasValidData Then Return
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Runs on each Parsed event of x or y. Changed text is copied into the stored string
            ''' and revalidated; valid text marks the data pending unless this adapter caused the
            ''' change.
            ''' </summary>
            Private Sub Expression_Parsed(ByVal sender As Object, ByVal e As EventArgs)
                ' Any sender other than xExpression is treated as yExpression, the only other
                ' expression wired to this handler.
                If sender Is xExpression Then
                    ' Keeping the stored string in step with the expression's input keeps tag
                    ' substitution, the description used by Match and later resumes consistent
                    ' with edits made directly on the expression.
                    If lxExpressionString <> xExpression.InputString Then
                        lxExpressionString = xExpression.InputString
                        ' Invalid text disables updates until a later Init succeeds.
                        If Not SeriesAdapter.ValidateInputString(Me, lxExpressionString) Then
                            inputStringsValid = False
                            lHasValidData = False
                            Return
                        End If
                    End If
                Else
                    If lyExpressionString <> yExpression.InputString Then
                        lyExpressionString = yExpression.InputString
                        If Not SeriesAdapter.ValidateInputString(Me, lyExpressionString) Then
                            inputStringsValid = False
                            lHasValidData = False
                            Return
                        End If
                    End If
                End If

                ' Parses caused by this adapter's own Init or update are not treated as outside
                ' changes.
                If ignoreEvaluationChanged Then Return
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Capsule invalidation re-evaluates at once, unlike EvaluationChanged, which only
            ''' marks the curve pending.
            ''' </summary>
            Private Sub ExpressionCapsule_Invalidated(ByVal sender As Object, ByVal e As EventArgs)
                If ignoreEvaluationChanged Then Return
                lHasValidData = False
                UpdateData()
            End Sub

            ''' <summary>
            ''' While the capsule has an invalidation queued, the system's Evaluated event is
            ''' skipped and the update is left to that invalidation.
            ''' </summary>
            Protected Overrides Sub ExpressionSystem_Evaluated(ByVal sender As Object, ByVal e As EventArgs)
                If lXsCapsule.IsInvalidatedQueued Then Return
                MyBase.ExpressionSystem_Evaluated(sender, e)
            End Sub

            ''' <summary>
            ''' Sets values needed to evaluate the coefficients to create a plot of x- and y-values generated by two
            ''' expressions, where the x- and y-expressions share parameters (variables) that are defined as other expressions.
            ''' These shared variables may refer to parameter values also produced by expressions.  All parameter and coefficient
            ''' inputs are typically assigned expression in some MathExpressionSystem and are parsed by the controlling MathExpressionSystem
            ''' class to evaluate the series values.  Once evaluated, the appropriate coefficients are available to this class
            ''' through the MathExpressionSystem.
            ''' </summary>
            Public Function Init(ByVal xString As String, ByVal yString As String, ByVal paramString As String, ByVal paramMaxString As String, ByVal paramMinString As String, ByVal minPoints As Integer, ByVal errorTolerance As Double) As Boolean

                ' Everything is stored first, so the description and tags reflect the request even
                ' when validation fails.
                lHasValidData = False
                inputStringsValid = False

                ' The stored strings are what ResumeAutoUpdateInternal and Match feed back in
                ' later.
                lparamMaxExpressionString = paramMaxString
                lparamMinExpressionString = paramMinString
                lparamString = paramString

                lxExpressionString = xString
                lyExpressionString = yString

                lMinPoints = minPoints
                lErrorTolerance = errorTolerance

                ' The description records the requested values, including MinPoints before the
                ' minimum of 2 is applied.
                lDescription = "Series type: " & AdapterType.ToString & vbLf
                lDescription &= "X expression: " & xString & vbLf
                lDescription &= "Y expression: " & yString & vbLf
                lDescription &= "Parameter expression: " & paramString & vbLf
                lDescription &= "Min. parameter expression: " & paramMinString & vbLf
                lDescription &= "Max. parameter expression: " & paramMaxString & vbLf

                lDescription &= "Min. points expression: " & minPoints.ToString & vbLf
                lDescription &= "ErrorTolerance: " & errorTolerance.ToString & vbLf

                ' Fewer than two nominal points is raised to two, so the range is divided into at
                ' least one step and the step size is finite.
                If minPoints < 2 Then lMinPoints = 2
                ' The tolerance must lie in (0, 1]. It is compared with the ratio of midpoint
                ' deviation to chord length in InsertSubPoints, so 0 would fail every midpoint
                ' that is off the chord.
                If errorTolerance <= 0 OrElse errorTolerance > 1 Then
                    lHasValidData = False
                    SetError(Me, "Error tolerance must be between 0 (exclusive) and 1 (inclusive)")
                    Return False

                ElseIf Not SeriesAdapter.ValidateInputString(Me, lparamMaxExpressionString) OrElse
                        Not SeriesAdapter.ValidateInputString(Me, lparamMinExpressionString) OrElse
                       Not SeriesAdapter.ValidateInputString(Me, lxExpressionString) OrElse
                       Not SeriesAdapter.ValidateInputString(Me, lyExpressionString) OrElse
                       Not SeriesAdapter.ValidateInputString(Me, lparamString) OrElse
                       Not ValidateParametricExpression(paramString) Then
                    ' The validators have already set the error text on this series, so only the
                    ' flags are updated here.
                    lHasValidData = False
                    Return False
                Else
                    ' Suspended: the strings are validated and stored, and
                    ' ResumeAutoUpdateInternal feeds them into the expressions later.
                    If IsSuspended Then
                        inputStringsValid = True
                        Return True
                    End If
                    ' Held until all four inputs are set and rejoined, so no partial configuration
                    ' triggers an update.
                    ignoreEvaluationChanged = True

                    ' Clearing the capsule drops symbols from the previous definition before it is
                    ' bound to the chart's current system.
                    lXsCapsule.Clear()
                    lXsCapsule.ExpressionSystem = Me.ExpressionSystem

                    ' Inputs are set before the expressions rejoin the capsule.
                    paramMaxExpression.InputString = paramMaxString
                    paramMinExpression.InputString = paramMinString
                    xExpression.InputString = xString
                    yExpression.InputString = yString
                    ' Rejoining after the inputs change attaches the freshly parsed expressions to
                    ' the capsule as persistent members.
                    MathExpression.SetExpressionSystem(paramMaxExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(paramMinExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(xExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(yExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    ' From here UpdateDataInternal will run.
                    inputStringsValid = True
                    ignoreEvaluationChanged = False
                    ' Names containing <x> or <y> are refreshed now that the new strings are
                    ' stored.
                    If nameInternal.Contains("<x>") OrElse nameInternal.Contains("<y>") Then UpdateName()
                    ' lHasValidData was cleared above, so this recomputes the curve unless the
                    ' system is busy or suppressed.
                    UpdateData()
                    Return HasValidData
                End If

            End Function

            ''' <summary>
            ''' Inserts the parameter value and evaluated points if needed to satisfy the error tolerance conditions
            ''' Returns false if unsuccessful or break conditions are met.
            ''' </summary>
            ''' <param name="paramVal">The GeneralValue to be inserted into the local symbol that represents the curve's parameter.  It is a 
            ''' parameter of this function because it allows the same object to be used in the recursive calls, reducing quite a bit of overhead.</param>
            ''' <param name="xLst">The list of x values to plot. This function adds points if a local linear model does not meet the error tolerance.</param>
            ''' <param name="yLst">The list of y values to plot.  This function adds points if a local linear model does not meet the error tolerance.</param>
            ''' <remarks>
            ''' When the Cartesian distance between successive points (x0, y0) and (x1, Y1) is greater than
            ''' MaxError * (maxX - minX), then expression is evaluated at the mid-point of the value of the parameter that gave rise
            ''' to these two x-y point pairs.
            '''
            ''' This function evalutes:
            ''' x2 = expression(param = p0+(p1-p0)/2), y2 = expression(p)
            ''' then it calculates the Cartesian distances d0 = Norm(x0-x2, y0-y2) and d2 = Norm(x2-x3, y2-y3)
            ''' The function then calls itself recursively with x2, y2 as the new (x1, y2) pair with p1 = (p0+p1)/2.
            ''' </remarks>
            Private Function InsertSubPoints(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double,
                               ByVal paramVal As GeneralValue, ByVal p0 As Double, ByVal p1 As Double, ByRef xLst As List(Of Double),
                               ByRef yLst As List(Of Double), ByRef errorMsg As String) As Boolean

                Dim v0 As New Vector2d(x0, y0)
                Dim v1 As New Vector2d(x1, y1)
                Dim d01, d02 As Double
                ' d01 is the chord length between the segment's ends; the test below divides by
                ' it, so the tolerance does not depend on the plot's scale.
                d01 = Vector2d.Distance(v0, v1)

                ' Midpoint of the parameter interval; for example p0 = 2 and p1 = 3 give 2.5.
                Dim p2 As Double = p0 + (p1 - p0) / 2

                ' The same GeneralValue is reused and reassigned as the parameter's constant for
                ' each evaluation, avoiding a new object per recursion.
                paramVal.Number = p2
                SymbolDefinition.SetConstant(paramSymbol, paramVal)

                Dim x2, y2 As Double
                ' Any evaluation failure ends the whole subdivision, and the message goes back to
                ' UpdateDataInternal.
                If Not Evaluate(x2, y2, errorMsg) Then Return False

                ' Calculate the distance of (x2, y2) from the segment (x0, y0) - (x1, y1) to decide whether to interpolate.
                Dim v2 As New Vector2d(x2, y2)
                Dim nearest As Vector2d = Nothing
                ' d02 is the distance from the new midpoint to the chord segment between the two
                ' ends.
                d02 = Vector2d.Distance(v2, v0, v1, Nothing, nearest)

                ' Deviation ratio d02·2/d01. For example, a chord 10 long with its midpoint 0.3
                ' away gives 0.06; with a tolerance of 0.05 both halves are subdivided again,
                ' while with 0.1 only the midpoint is added.
                If d02 * 2 / d01 > lErrorTolerance Then ' insert some points, otherwise return and proceed to the next segment
                    ' Left half, then the midpoint, then the right half, which keeps points in
                    ' parameter order.
                    If Not InsertSubPoints(x0, y0, x2, y2, paramVal, p0, p2, xLst, yLst, errorMsg) Then Return False
                    ' Inserting before the last element keeps the segment's end point, already
                    ' appended by the caller, at the tail of the list.
                    xLst.Insert(xLst.Count - 1, x2, False)
                    yLst.Insert(yLst.Count - 1, y2, False)
                    If Not InsertSubPoints(x2, y2, x1, y1, paramVal, p2, p1, xLst, yLst, errorMsg) Then Return False
                Else
                    ' Within tolerance the midpoint is still kept, so every segment contributes at
                    ' least one extra point.
                    xLst.Insert(xLst.Count - 1, x2, False)
                    yLst.Insert(yLst.Count - 1, y2, False)
                End If
                Return True
            End Function

            ''' <summary>
            ''' Re-runs Init with the source's strings and settings, evaluating them in this
            ''' adapter's own capsule.
            ''' </summary>
            Protected Overrides Sub MatchInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterExpressions = CType(source, SeriesAdapterExpressions)
                Init(sa.lxExpressionString, sa.lyExpressionString, sa.lparamString, sa.lparamMaxExpressionString, sa.lparamMinExpressionString, sa.lMinPoints, sa.lErrorTolerance)
            End Sub

            ''' <summary>
            ''' Builds the four expressions and the capsule. Only min and max get EvaluationChanged,
            ''' while x and y get Parsed so edits to them are revalidated; the capsule is set last
            ''' so its setter can join all four expressions to it.
            ''' </summary>
            Protected Friend Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As AddModeEnum)

                MyBase.New(cht, name, addMode)

                ' All four exist before any handler or capsule wiring refers to them.
                paramMaxExpression = New MathExpression
                paramMinExpression = New MathExpression
                xExpression = New MathExpression
                yExpression = New MathExpression
                AddHandler paramMaxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler paramMinExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler xExpression.Parsed, AddressOf Expression_Parsed
                AddHandler yExpression.Parsed, AddressOf Expression_Parsed

                ' The setter attaches the Invalidated handler and joins all four expressions to
                ' the new capsule as persistent members.
                XsCapsule = New ExpressionSystemCapsule(Me)

            End Sub

            ''' <summary>
            ''' Tag rule shared with the other expression kinds: a name that is exactly &lt;x&gt; or
            ''' &lt;y&gt; becomes that expression text and renders as math in Auto mode, while
            ''' embedded tags are replaced and render as plain text.
            ''' </summary>
            Protected Overrides Function ProcessTagsInName(ByVal nm As String) As String
                Dim ret As Boolean

                ' An empty expression string leaves the tag in the name.
                If xExpressionString <> "" AndAlso nm.Contains("<x>") Then
                    If nm = "<x>" Then
                        nm = xExpressionString
                        ret = True
                    Else
                        nm = nm.Replace("<x>", xExpressionString)
                    End If
                End If

                ' <y> is handled after <x>, so a name "<x>" already replaced by the x text is
                ' tested again for <y>.
                If yExpressionString <> "" AndAlso nm.Contains("<y>") Then
                    If nm = "<y>" Then
                        nm = yExpressionString
                        ret = True
                    Else
                        nm = nm.Replace("<y>", yExpressionString)
                    End If
                End If

                ' ret is True only when the whole name was a single tag.
                If RenderTextMode1 = RenderTextModeEnum.Auto Then
                    If ret Then
                        RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    Else
                        RenderTextMode = TextRenderer.RenderModeEnum.Default
                    End If
                Else
                    RenderTextMode = CType(RenderTextMode1, TextRenderer.RenderModeEnum)
                End If

                Return nm

            End Function

            ''' <summary>
            ''' Rebinds the capsule to the chart's system, rejoins the four expressions, restores
            ''' their strings, then reattaches every handler that suspension removed, including
            ''' EvaluationChanged on x and y.
            ''' </summary>
            Protected Overrides Sub ResumeAutoUpdateInternal()

                ' The capsule is expected to exist; it is created in the constructor and never set
                ' to Nothing here.
                lXsCapsule.ExpressionSystem = Me.ExpressionSystem
                If Not lXsCapsule Is Nothing Then
                    MathExpression.SetExpressionSystem(paramMaxExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(paramMinExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(xExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                    MathExpression.SetExpressionSystem(yExpression, lXsCapsule, ExpressionSystemMemberTypeEnum.Persistent)
                End If

                ' Inputs are restored after the expressions rejoin the capsule and before handlers
                ' come back, so the refill raises no pending marks.
                paramMaxExpression.InputString = lparamMaxExpressionString
                paramMinExpression.InputString = lparamMinExpressionString
                xExpression.InputString = lxExpressionString
                yExpression.InputString = lyExpressionString

                ' Handlers are reattached last, once the expressions hold their stored strings
                ' again.
                If Not lXsCapsule Is Nothing Then AddHandler lXsCapsule.Invalidated, AddressOf ExpressionCapsule_Invalidated
                AddHandler paramMaxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler paramMinExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler xExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler yExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                AddHandler xExpression.Parsed, AddressOf Expression_Parsed
                AddHandler yExpression.Parsed, AddressOf Expression_Parsed

            End Sub

            ''' <summary>
            ''' While suspended the capsule is left untouched; resume rebinds it to the current
            ''' system.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
                ' The ignore flag stops the capsule's own invalidation from triggering an update
                ' during rebinding.
                If IsSuspended Then Return
                ignoreEvaluationChanged = True
                lXsCapsule.ExpressionSystem = xs
                ignoreEvaluationChanged = False
            End Sub

            Protected Overrides Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
                ' This property always uses XsCapsule as the controlling expressionSystem.
            End Sub

            ''' <summary>
            ''' Suspension detaches every handler before clearing the capsule and emptying the four
            ''' inputs, so the clearing triggers no updates.
            ''' </summary>
            Protected Overrides Sub SuspendAutoUpdateInternal()

                If Not lXsCapsule Is Nothing Then
                    RemoveHandler lXsCapsule.Invalidated, AddressOf ExpressionCapsule_Invalidated
                End If
                RemoveHandler xExpression.Parsed, AddressOf Expression_Parsed
                RemoveHandler yExpression.Parsed, AddressOf Expression_Parsed

                RemoveHandler paramMaxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler paramMinExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler xExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler yExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged

                ' Clearing removes the capsule's symbols, including the local parameter from the
                ' last pass.
                If Not lXsCapsule Is Nothing Then lXsCapsule.Clear()

                ' Emptied inputs leave nothing to evaluate until resume restores them.
                paramMaxExpression.InputString = ""
                paramMinExpression.InputString = ""
                xExpression.InputString = ""
                yExpression.InputString = ""

            End Sub

            ''' <summary>
            ''' Builds the curve: evaluates min and max, checks both are numbers with convertible
            ''' units and min &lt; max, creates the local parameter symbol, and steps from min to
            ''' max in (max − min)/(MinPoints − 1) increments, evaluating x and y at each step and
            ''' subdividing each segment. For example, min 0, max 10 and MinPoints 5 give steps 0,
            ''' 2.5, 5, 7.5 and 10 before subdivision.
            ''' </summary>
            Protected Overrides Sub UpdateDataInternal()

                ' One-pass loop; Exit Do skips to the shared cleanup and notification at the end.
                Do
                    If Not inputStringsValid Then Exit Do
                    If IsSuspended Then Exit Do

                    ' Change events raised by evaluating this adapter's own expressions are
                    ' ignored until the pass ends.
                    ignoreEvaluationChanged = True

                    ' The name is refreshed first so tag text is current even if evaluation fails.
                    If nameInternal.Contains("<x>") OrElse nameInternal.Contains("<y>") Then UpdateName()

                    ' Min and max are evaluated here; x and y are evaluated per point inside
                    ' Evaluate.
                    If Not paramMaxExpression.Evaluate() Then
                        lHasValidData = False
                        SetError(Me, "Expression defining maximum parameter value could not be evaluated: " & paramMaxExpression.ValidationLog)
                        Exit Do
                    ElseIf Not paramMinExpression.Evaluate() Then
                        lHasValidData = False
                        SetError(Me, "Expression defining minimum parameter value could not be evaluated: " & paramMinExpression.ValidationLog)
                        Exit Do
                    End If

                    ' Both values are read after successful evaluation, so they hold this pass's
                    ' results.
                    Dim pMax As GeneralValue = paramMaxExpression.Value
                    Dim pMin As GeneralValue = paramMinExpression.Value
                    ' Insure that both expressions are numeric.
                    If pMin.ValueType <> ValueTypeEnum.Number Then
                        ' The minimum is checked before the maximum, so when both are non-numeric
                        ' only the minimum error is shown.
                        lHasValidData = False
                        SetError(Me, "Minimum parameter value is not numeric.")
                        Exit Do
                    ElseIf pMax.ValueType <> ValueTypeEnum.Number Then
                        lHasValidData = False
                        SetError(Me, "Maximum parameter value is not numeric.")
                        Exit Do
                    End If

                    ' Insure that the units are compatible and convert min and max parameter values to the units of the max expression
                    Dim u As Units = pMax.Units
                    ' The parameter's range arithmetic uses the maximum's units, so the minimum
                    ' must be convertible to them.
                    If Not Units.CanConvert(pMin.Units, u) Then
                        lHasValidData = False
                        SetError(Me, "Maximum and minimum parameter values have incompatible units: " & Convert.ToString(u) & " and " & Convert.ToString(pMin.Units))
                        Exit Do
                    End If

                    ' Minimum expressed in the maximum's units; every comparison and the starting
                    ' value use this number.
                    Dim pMinN As Double = Units.Convert(pMin.Number, pMin.Units, u)

                    ' Equal values are rejected as well as a minimum above the maximum, so the
                    ' loop below has at least one step.
                    If pMinN >= pMax.Number Then
                        lHasValidData = False
                        SetError(Me, "Maximum parameter value must be greater than or equal to minimum.")
                        Exit Do
                    End If

                    ' diff holds max − min as a GeneralValue; only its Number is used for the step
                    ' size.
                    Dim diff As New GeneralValue ' = pMax - pMin
                    Dim errorString As String = ""
                    ' Subtraction is done by GeneralValue so the value's own rules for combining
                    ' units apply.
                    If Not GeneralValue.Operate(pMax, OperatorTypeEnum.Minus, pMin, diff, errorString) Then
                        lHasValidData = False
                        SetError(Me, "Could not calculate parameter range: " & errorString)
                        Exit Do
                    End If


                    'Create the enumerations Local symbol for the parameter range. 
                    paramSymbol = lXsCapsule.CreateLocalSymbol(ParamString)
                    ' The symbol starts at the raw minimum value; the converted value is assigned
                    ' below before the first evaluation.
                    SymbolDefinition.SetConstant(paramSymbol, pMin)

                    ' Propagate the parameter name to the x and y expressions
                    xExpression.atoms.MakeSymbolLocal(paramSymbol)
                    ' Binding occurrences of the parameter in x and y to the local symbol keeps
                    ' them from resolving to a symbol of the same name outside the capsule.
                    yExpression.atoms.MakeSymbolLocal(paramSymbol)

                    ' default values to use in the absence of a plot in the same axis
                    cX = Me.Chart.ConstantX
                    ' Axis settings are sampled once per pass; Evaluate may set uX or uY from the
                    ' first value when the chart has none.
                    cY = Me.Chart.ConstantY
                    uX = Me.Chart.UnitsX
                    uY = Me.Chart.UnitsY
                    ' v is taken from the symbol and reassigned to it with SetConstant at each
                    ' step, so each evaluation sees the new number.
                    Dim v As GeneralValue = paramSymbol.Value

                    ' Set the value to pMins object. All subsequent calls will change the number in pMin to the next parameter value
                    v.Number = pMinN
                    ' Units of the maximum, matching the converted minimum stored in Number.
                    v.Units = u
                    ' Nominal step; the final step is clipped to the maximum.
                    Dim diffN As Double = diff.Number / (lMinPoints - 1) ' minimum difference between successive params
                    ' Points are built in parameter order; InsertSubPoints adds refinement points
                    ' in place.
                    Dim xLst As New List(Of Double)
                    Dim yLst As New List(Of Double)
                    ' p0 starts at the converted minimum and trails one step behind p1 throughout
                    ' the loop.
                    Dim p0 As Double = v.Number, p1 As Double, x0, x1, y0, y1 As Double, errorMsg As String = ""

                    ' First point at the minimum, before the stepping loop.
                    SymbolDefinition.SetConstant(paramSymbol, v)
                    If Not Evaluate(x0, y0, errorMsg) Then
                        lHasValidData = False
                        SetError(Me, errorMsg)
                        Exit Do
                    End If

                    ' The starting point is in place before any segment is refined.
                    xLst.Add(x0)
                    yLst.Add(y0)

                    ' Steps until the maximum is reached; the clip below makes the last point land
                    ' exactly on it.
                    While p0 < pMax.Number

                        ' With min 0, max 1 and a step of 0.3, the steps are 0.3, 0.6, 0.9 and
                        ' then 1.0.
                        If p0 + diffN > pMax.Number Then
                            p1 = pMax.Number
                        Else
                            p1 = p0 + diffN
                        End If

                        ' The shared value object is updated and set again as the symbol's
                        ' constant before each evaluation.
                        v.Number = p1
                        SymbolDefinition.SetConstant(paramSymbol, v)
                        ' Exit Do here leaves both the While and the enclosing one-pass Do.
                        If Not Evaluate(x1, y1, errorMsg) Then
                            lHasValidData = False
                            SetError(Me, errorMsg)
                            Exit Do
                        End If

                        ' The end point is appended before InsertSubPoints, which inserts its
                        ' points ahead of the last entry.
                        xLst.Add(x1)
                        yLst.Add(y1)

                        ' Add subpoints if needed to meet the error condition, then proceed.
                        If Not InsertSubPoints(x0, y0, x1, y1, v, p0, p1, xLst, yLst, errorMsg) Then
                            ' A refinement failure discards the whole curve with the evaluation
                            ' message.
                            lHasValidData = False
                            SetError(Me, errorMsg)
                            Exit Do
                        End If

                        ' The end of this segment becomes the start of the next.
                        p0 = p1
                        x0 = x1
                        y0 = y1
                    End While

                    ' Reached only when every step succeeded.
                    If Not lHasValidData Then
                        ClearError(Me)
                        lHasValidData = True
                    End If
                    ' The capsule's free symbols are cleared once all points are computed and
                    ' before they are published.
                    lXsCapsule.ClearFreeSymbols()
                    ' Publishing happens only on success, so a failed pass leaves whatever points
                    ' were set before.
                    SetPoints(xLst.ToArray, yLst.ToArray)
                Loop While False

                ' Reset on every exit from the one-pass loop, success or failure.
                ignoreEvaluationChanged = False
                ' Refreshed after every pass and followed by DataUpdated, whether the pass
                ' succeeded or failed.
                UpdateName()
                OnDataUpdated(New EventArgs())

            End Sub

            ''' <summary>
            ''' Accepts the parameter string only when it parses to exactly one subexpression that
            ''' is an atom of symbol, unit or function type; anything else sets the error and
            ''' returns False.
            ''' </summary>
            Private Function ValidateParametricExpression(ByVal paramString As String) As Boolean

                ' Uses the same shared scratch expression as ValidateInputString and resets it at
                ' the end.
                If tmpExpression Is Nothing Then tmpExpression = New MathExpression
                Dim me1 As MathExpression = tmpExpression
                me1.InputString = paramString

                ValidateParametricExpression = True
                Dim errMessage As String = "Parameter expression must be a symbol representing the parameter to vary."
                ' Anything other than a single subexpression fails at once.
                If me1.subexpressionMain.SubexpressionCount <> 1 Then
                    SetError(Me, errMessage)
                    ValidateParametricExpression = False
                Else
                    ' The single subexpression must be an atom, not a compound, function or
                    ' parenthetical.
                    If me1.subexpressionMain(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                        SetError(Me, errMessage)
                        ValidateParametricExpression = False
                    Else
                        Dim sxa As SubexpressionAtom = CType(me1.subexpressionMain(0), SubexpressionAtom)
                        ' Symbol, unit and function atom types pass; any other atom type fails.
                        If sxa.Atom.AtomType <> AtomTypeEnum.Symbol AndAlso
                            sxa.Atom.AtomType <> AtomTypeEnum.Units AndAlso
                            sxa.Atom.AtomType <> AtomTypeEnum.Function Then
                            SetError(Me, errMessage)
                            ValidateParametricExpression = False
                        End If
                    End If
                End If

                ' Resetting the shared expression leaves no parsed input behind for the next
                ' caller.
                me1.InputString = ""
                Return ValidateParametricExpression
            End Function

        End Class

#End Region ' Expressions

#Region " Table Cells "

        ''' <summary>
        ''' Plots one series per table row whose data cell holds an array of (x, y) data, naming
        ''' each series from another column of the same row. A master adapter owns a SeriesManager
        ''' that creates, reuses and removes row adapters; the other adapters mirror the manager's
        ''' state.
        ''' </summary>
        Public Class SeriesAdapterTableCells
            Inherits SeriesAdapter

            ''' <summary>
            ''' Written by the manager for each row it fills, listing the table, both columns, the
            ''' filter and the row index.
            ''' </summary>
            Protected lDescription As String

            ''' <summary>
            ''' True for the one adapter the manager currently treats as master; UpdateData can move
            ''' the role to another row's adapter.
            ''' </summary>
            Protected lIsMaster As Boolean
            ''' <summary>
            ''' Shared by the master and every row adapter; only the master disposes it.
            ''' </summary>
            Private lManager As SeriesManager

            ''' <summary>
            ''' Text read from the row's name cell, or "(?)" after a filter with no matches;
            ''' substituted for &lt;c&gt; in the name.
            ''' </summary>
            Protected nameFromCell As String
            ''' <summary>
            ''' Table row this adapter plots; the public constructor uses 0, and row adapters get
            ''' their position in the manager's list.
            ''' </summary>
            Protected lRowIndex As Integer

            Public Overrides ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                Get
                    Return SeriesAdapterTypeEnum.TableCells
                End Get
            End Property

            Public Overrides Function CanMatch(ByVal sa As SeriesAdapter) As Boolean
                ' Only table-cells adapters with the same master status match, which stops Match
                ' from copying a manager's settings into a row adapter.
                If sa.AdapterType <> SeriesAdapterTypeEnum.TableCells OrElse lIsMaster <> DirectCast(sa, ChartRenderer.SeriesAdapterTableCells).IsMaster Then Return False
                Return True
            End Function

            Public Overrides ReadOnly Property Description() As String
                Get
                    Description = lDescription
                End Get
            End Property

            Protected WriteOnly Property FilterExpression() As MathExpression
                Set(ByVal Value As MathExpression)
                    lManager.FilterExpression = Value
                End Set
            End Property

            ''' <summary>
            ''' The member type lives in the manager, so all row adapters share it.
            ''' </summary>
            Public Overrides Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum
                Get
                    Return lManager.ExpressionSystemMemberType
                End Get
                Set(ByVal tp As ExpressionSystemMemberTypeEnum)
                    ' Forwarded to the manager; the base setter's invalidate-and-update step is
                    ' bypassed.
                    lManager.SetExpressionSystemMemberType(tp)
                End Set
            End Property

            Public ReadOnly Property IsMaster() As Boolean
                Get
                    Return lIsMaster
                End Get
            End Property

            Public ReadOnly Property Manager() As SeriesManager
                Get
                    Manager = lManager
                End Get
            End Property

            Public ReadOnly Property RowIndex() As Integer
                Get
                    Return lRowIndex
                End Get
            End Property

            ''' <summary>
            ''' Only the master disposes the shared manager; row adapters leave it intact.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                If lIsMaster Then
                    lManager.Dispose()
                End If
            End Sub

            ''' <summary>
            ''' Factory the manager uses for new rows; overridable so a subclass can supply its own
            ''' row type.
            ''' </summary>
            Protected Overridable Function GetNew(ByVal manager As SeriesManager, ByVal rowIndex As Integer) As SeriesAdapterTableCells
                Return New SeriesAdapterTableCells(manager, rowIndex)
            End Function

            Protected Overrides Sub MatchInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterTableCells = CType(source, SeriesAdapterTableCells)
                ' Managers are copied only from master to master; the manager's Match re-runs its
                ' Init.
                If IsMaster AndAlso sa.IsMaster Then lManager.Match(sa.lManager)
            End Sub

            ''' <summary>
            ''' Public constructor for the master: it is added to the chart per addMode and creates
            ''' the manager that will produce the row adapters.
            ''' </summary>
            Public Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As SeriesAdapter.AddModeEnum)
                MyBase.New(cht, name, addMode)

                ' The manager's constructor puts this adapter at index 0 of its list and
                ' subscribes to the chart's collection.
                lManager = New SeriesManager(Me)
                lIsMaster = True
                lRowIndex = 0
            End Sub

            ''' <summary>
            ''' Row constructor used by the manager. The new adapter is not added to the chart here;
            ''' it copies the previous row's appearance, shifts its colors by 50 so neighbouring
            ''' rows differ, and joins the manager's system.
            ''' </summary>
            Protected Sub New(ByVal manager As ChartRenderer.SeriesAdapterTableCells.SeriesManager,
                                 ByVal rowIndex As Integer)
                ' "<c>" as the entered name means the legend shows the row's name cell once it is
                ' read.
                MyBase.New(manager.Chart, "<c>", SeriesAdapter.AddModeEnum.DoNothing)
                lManager = manager
                lRowIndex = rowIndex
                ' Suppression keeps the appearance copy and color shifts from raising
                ' appearance-changed events.
                suppressAppearanceChangedEvent = True
                ' Row rowIndex − 1 must already be in the manager's list, so rows are created in
                ' order.
                SeriesAdapter.MatchAppearance(manager.SeriesList(rowIndex - 1), Me)
                ' Each row is shifted from the previous row's color, so the hue advances by 50 for
                ' every further row.
                Me.MarkerColor = Color1.IncrementHue(Me.MarkerColor, 50)
                Me.MarkerFillColor = Color1.IncrementHue(Me.MarkerFillColor, 50)
                Me.LineStyle.Color = Color1.IncrementHue(Me.LineStyle.Color, 50)
                suppressAppearanceChangedEvent = False
                ' Setting the system through the property attaches the Evaluated handler and
                ' starts an update, which for a row adapter only copies the manager's validity.
                Me.ExpressionSystem = manager.ExpressionSystem
                ExpressionSystemMemberType = manager.ExpressionSystemMemberType
            End Sub


            ''' <summary>
            ''' &lt;c&gt; becomes the row's name-cell text; in Auto mode these names render as plain
            ''' text.
            ''' </summary>
            Protected Overrides Function ProcessTagsInName(ByVal nm As String) As String
                ' Without a name cell read yet, the tag stays in the name.
                If nameFromCell <> "" AndAlso nm.Contains("<c>") Then
                    nm = nm.Replace("<c>", nameFromCell)
                End If

                If RenderTextMode1 = RenderTextModeEnum.Auto Then
                    RenderTextMode = TextRenderer.RenderModeEnum.Default
                Else
                    RenderTextMode = CType(RenderTextMode1, TextRenderer.RenderModeEnum)
                End If

                Return nm

            End Function

            ''' <summary>
            ''' Only the master forwards resume and suspend; the manager handles every row at once.
            ''' </summary>
            Protected Overrides Sub ResumeAutoUpdateInternal()

                If Not lIsMaster Then Return
                lManager.ResumeAutoUpdateInternal()
            End Sub

            ''' <summary>
            ''' Every adapter forwards its system to the manager, which ignores Nothing and repeated
            ''' values.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
                lManager.SetExpressionSystem(xs)
            End Sub

            ''' <summary>
            ''' Every adapter forwards the type; the manager ignores a repeated value.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
                lManager.SetExpressionSystemMemberType(tp)
            End Sub

            ''' <summary>
            ''' Row adapters ignore suspension; the master's call covers the whole manager.
            ''' </summary>
            Protected Overrides Sub SuspendAutoUpdateInternal()
                If Not lIsMaster Then Return
                lManager.SuspendAutoUpdateInternal()
            End Sub

            Public Overrides Function ToString() As String
                Return MyBase.ToString & ", rowIndex = " & lRowIndex.ToString
            End Function

            ''' <summary>
            ''' The master runs the manager; every adapter then copies the manager's validity, and
            ''' DataUpdated fires from the master only when that validity changed.
            ''' </summary>
            Protected Overrides Sub UpdateDataInternal()
                Dim hadValidData As Boolean = lHasValidData
                ' Row adapters never trigger the manager themselves, so updating a row alone
                ' recomputes nothing.
                If lIsMaster Then lManager.UpdateData()
                lHasValidData = lManager.HasValidData
                If lIsMaster AndAlso hadValidData <> lHasValidData Then OnDataUpdated(New EventArgs)
            End Sub

            ''' <summary>
            ''' The SeriesManager makes collections of SeriesAdapterTableCells to handle a matrix of consecutive 
            ''' Arrays of values in all of the rows that satisfy an optional filter.  The optional filter is actually
            ''' a subexpression (not a full math expression).  Any Arrays of numbers in all cells of any column can then be 
            ''' adapted to plot by series. The user interfaces can access the Series to assign them values, but the type 
            ''' of the series  is  fixed. Users can only edit the appearance of the individual items in the
            ''' Series, not their number.
            ''' </summary>
            Public Class SeriesManager
                Implements IDependentOnSymbol

                ''' <summary>
                ''' Taken from the master at construction and used for every collection change the
                ''' manager makes.
                ''' </summary>
                Private lChart As ChartRenderer
                Private lColumnNameData As String = ""
                Private lColumnNameName As String = ""
                Private lExpressionSystem As ExpressionSystem
                ''' <summary>
                ''' Defaults to Persistent because UpdateData refuses any other type.
                ''' </summary>
                Private lExpressionSystemMemberType As ExpressionSystemMemberTypeEnum = ExpressionSystemMemberTypeEnum.Persistent
                Private lFilterExpression As MathExpression 'A subexpression that serves as criteria for adding rows
                Private lFilterExpressionString As String
                Private lHasValidData As Boolean
                ''' <summary>
                ''' Set while the manager itself adds or removes series, so its own changes are not
                ''' taken for a user deleting the master.
                ''' </summary>
                Private ignoreChartSeriesCollectionChange As Boolean
                Private ignoreEvaluationChanged As Boolean '  If True, then no need to update the plot data
                '                                 based on Subexpressional, Expressions or table symbols.
                Private inputStringsValid As Boolean ' Are all string valid for evaluation? Set in Init
                ''' <summary>
                ''' The current master; UpdateData may hand the role to another row adapter.
                ''' </summary>
                Private lMaster As SeriesAdapterTableCells
                ''' <summary>
                ''' Entry r plots table row r; the constructor puts the first master at index 0.
                ''' </summary>
                Private lSeriesList As New List(Of SeriesAdapterTableCells) ' The list of series adapters.
                Private lSeriesVisibleCount As Integer 'The number of visible series at the last update
                Private lTable As Table ' The table that might contain columns to be expressed as series.
                Private lTableName As String = ""
                ''' <summary>
                ''' Symbol naming the table. The manager registers as a dependent, so changes to the
                ''' symbol call UpdateData.
                ''' </summary>
                Private lTableSymbolDef As SymbolDefinition

                ''' <summary>
                ''' Identifies the manager's series type, the same as its adapters.
                ''' </summary>
                Public ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                    Get
                        Return SeriesAdapterTypeEnum.TableCells
                    End Get
                End Property

                Public ReadOnly Property Chart() As ChartRenderer
                    Get
                        Return lChart
                    End Get
                End Property

                Public ReadOnly Property ColumnNameData() As String
                    Get
                        Return lColumnNameData
                    End Get
                End Property

                Public ReadOnly Property ColumnNameName() As String
                    Get
                        Return lColumnNameName
                    End Get
                End Property

                Public ReadOnly Property ExpressionSystem() As ExpressionSystem
                    Get
                        ExpressionSystem = lExpressionSystem
                    End Get
                End Property

                Public ReadOnly Property ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum Implements IDependentOnSymbol.ExpressionSystemMemberType
                    Get
                        Return lExpressionSystemMemberType
                    End Get
                End Property

                Friend Property FilterExpression() As MathExpression
                    Get
                        FilterExpression = lFilterExpression
                    End Get
                    Set(ByVal Value As MathExpression)
                        ' The handler follows the filter expression: removed from the old one and
                        ' attached to the new one.
                        If Not lFilterExpression Is Nothing Then
                            RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                        End If
                        lFilterExpression = Value
                        If Not lFilterExpression Is Nothing Then
                            AddHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                        End If
                    End Set
                End Property

                ''' <summary>
                ''' FilterExpressionString is just a string representation of the SubexpressionConditional that is used
                ''' to define the filter.  It is not exactly the same.  If SubexpressionString is empty, then no filter is applied.
                ''' </summary>
                Public ReadOnly Property FilterExpressionString() As String
                    Get
                        FilterExpressionString = lFilterExpressionString
                    End Get
                End Property

                ''' <summary>
                ''' Returns true if the series satisfy the current series adapter parameters (Init method) 
                ''' and have been last updated with the last Expressions that were evaluated in the active symbol system.
                ''' </summary>
                Public ReadOnly Property HasValidData() As Boolean
                    Get
                        HasValidData = lHasValidData
                    End Get
                End Property

                Public ReadOnly Property Master() As SeriesAdapterTableCells
                    Get
                        Master = lMaster
                    End Get
                End Property

                ''' <summary>
                ''' The current master's entered name, tags included.
                ''' </summary>
                Public ReadOnly Property Name() As String
                    Get
                        Return lMaster.Name
                    End Get
                End Property

                ''' <summary>
                ''' Read-only view of the row adapters; CopyTo callers and row constructors read it,
                ''' but only the manager changes it.
                ''' </summary>
                Public ReadOnly Property SeriesList() As ReadOnlyList(Of SeriesAdapterTableCells)
                    Get
                        SeriesList = lSeriesList.ReadOnlyList
                    End Get
                End Property

                Public ReadOnly Property SeriesVisibleCount() As Integer
                    Get
                        SeriesVisibleCount = lSeriesVisibleCount
                    End Get
                End Property

                Public ReadOnly Property Table() As Table
                    Get
                        Return lTable
                    End Get
                End Property


                Public ReadOnly Property TableName() As String
                    Get
                        Return lTableName
                    End Get
                End Property

                Public ReadOnly Property TableSymbolDef() As SymbolDefinition
                    Get
                        Return lTableSymbolDef
                    End Get
                End Property

                ''' <summary>
                ''' Watches the chart's collection. When a removal includes this manager's master,
                ''' every other adapter of the manager still in the chart is removed and disposed,
                ''' and the manager stops listening.
                ''' </summary>
                Private Sub ChartSeriesCollection_ListChanged(sender As Object, e As ListChangedEventArgs)

                    ' Changes the manager makes itself are ignored.
                    If ignoreChartSeriesCollectionChange Then Return

                    ' We arrive here either from within the manager or from a user.  If we are deleting the
                    ' master, then remove all of the series of this manager.
                    If e.ListChangedType <> ListChangedType.RemoveItems Then Return

                    ' Only table-cells adapters, or types derived from them, can belong to a
                    ' manager.
                    Dim t As Type = GetType(ChartRenderer.SeriesAdapterTableCells)
                    For Each obj As ISeries In e.ItemsAddedOrRemoved
                        ' IsAssignableFrom also accepts subclasses of the row adapter type.
                        If t.IsAssignableFrom(obj.GetType) Then
                            Dim sa = CType(obj, ChartRenderer.SeriesAdapterTableCells)
                            ' Only this manager's master triggers the cleanup; adapters of other
                            ' managers are skipped.
                            If sa.lManager Is Me AndAlso sa.lIsMaster Then

                                ' Remove the entire series because it is being deleted.
                                Dim lst As New List(Of SeriesAdapterTableCells)
                                ' The loop variable is reused; only adapters still in the chart
                                ' are passed on, since RemoveSeriesRange removes them from it.
                                For Each sa In lSeriesList
                                    If lChart.SeriesCollection.Contains(sa) Then lst.Add(sa)
                                Next
                                If lst.Count > 0 Then
                                    ' RemoveSeriesRange also disposes each adapter it removes.
                                    lChart.RemoveSeriesRange(lst)
                                End If
                                ' Unsubscribing ends the manager's link to the chart's collection.
                                RemoveHandler lChart.SeriesCollection.ListChanged1, AddressOf ChartSeriesCollection_ListChanged
                                ' Stops at the first master found, since a manager has one master.
                                Return ' there is only one master, so
                            End If
                        End If
                    Next

                End Sub

                ''' <summary>
                ''' Master disposal: detaches and empties the filter, unhooks the table's rename
                ''' handler and unregisters from the table symbol.
                ''' </summary>
                Friend Sub Dispose()
                    RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    ' Emptying the input precedes setting it to Nothing; both happen after the
                    ' handler is gone, so neither marks rows pending.
                    lFilterExpression.InputString = ""
                    lFilterExpression.InputString = Nothing
                    If Not lTable Is Nothing Then
                        RemoveHandler lTable.NameChanged, AddressOf table_NameChanged
                    End If
                    ' Unregistering keeps the table symbol from notifying a disposed manager.
                    If Not lTableSymbolDef Is Nothing Then
                        SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                        lTableSymbolDef = Nothing
                    End If
                End Sub

                ''' <summary>
                ''' Returns the adapter for a row, creating one when the index is at or past the end
                ''' of the list. Only one adapter is created per call and it gets row Count, so
                ''' asking for index 5 with three adapters returns a new adapter for row 3.
                ''' </summary>
                Public Function GetOrAddSubseries(ByVal index As Integer) As SeriesAdapterTableCells

                    ' Existing adapters are reused, keeping their appearance and state.
                    If index < lSeriesList.Count Then Return lSeriesList(index)
                    ' The master's factory method creates the row adapter, so a subclass's row
                    ' type is used.
                    Dim sa As SeriesAdapterTableCells = lMaster.GetNew(Me, lSeriesList.Count)
                    lSeriesList.Add(sa)
                    Return sa

                End Function

                ''' <summary>
                ''' Copies the system, then the definition; Init evaluates and sizes the row list,
                ''' and appearances are then copied row by row. The source must have at least as
                ''' many rows as this manager ends up with.
                ''' </summary>
                Friend Sub Match(ByVal source As SeriesManager)
                    ' The system is set first so the Init below evaluates against it.
                    SetExpressionSystem(source.ExpressionSystem)
                    Init(source.lTableName, source.lColumnNameData, source.lColumnNameName, source.lFilterExpressionString)
                    ' Row n takes its appearance from the source's row n.
                    For n As Integer = 0 To lSeriesList.Count - 1
                        SeriesAdapter.MatchAppearance(source.lSeriesList(n), lSeriesList(n))
                    Next
                End Sub

                ''' <summary>
                ''' Marks every row pending without recomputing; repeated changes while already
                ''' invalid are ignored.
                ''' </summary>
                Private Sub Expression_EvaluationChanged(ByVal sender As Object, ByVal e As EventArgs)
                    If ignoreEvaluationChanged Then Return
                    If Not lHasValidData Then Return
                    lHasValidData = False
                    For Each sa As SeriesAdapter In lSeriesList
                        SetError(sa, "Pending evaluation...")
                    Next
                End Sub

                ''' <summary>
                ''' Stores the table name, data column, name column and filter, validates the filter
                ''' against the master, then evaluates unless suspended. An empty filter is not
                ''' validated and selects every row.
                ''' </summary>
                Public Function Init(ByVal tableName As String, ByVal colNameData As String, ByVal colNameName As String, ByVal filterString As String) As Boolean

                    ' Both flags are cleared first so a failed validation leaves the manager
                    ' disabled.
                    lHasValidData = False
                    inputStringsValid = False

                    lTableName = tableName
                    lColumnNameData = colNameData
                    lColumnNameName = colNameName
                    lFilterExpressionString = filterString

                    ' Validation errors are set on the master series.
                    If filterString <> "" AndAlso Not SeriesAdapter.ValidateInputString(lMaster, lFilterExpressionString) Then
                        lHasValidData = False
                        Return False
                    End If


                    ' From here UpdateData will run its checks.
                    inputStringsValid = True
                    ' Suspended: the strings are stored and validated only;
                    ' ResumeAutoUpdateInternal feeds the filter later.
                    If lMaster.IsSuspended Then Return True
                    ' The ignore flag keeps the filter's own change from marking rows pending.
                    ignoreEvaluationChanged = True
                    lFilterExpression.InputString = filterString
                    ignoreEvaluationChanged = False
                    ' Returns whether every check passed; individual rows may still carry their
                    ' own errors.
                    UpdateData()
                    Return Me.HasValidData

                End Function

                ''' <summary>
                ''' The chart comes from the master; the master becomes row 0 and the manager starts
                ''' watching the chart's collection for the master's removal.
                ''' </summary>
                Friend Sub New(ByVal master As SeriesAdapterTableCells)

                    lChart = master.Chart
                    lMaster = master
                    ' Marks the creating adapter as master from the start.
                    lMaster.lIsMaster = True
                    lSeriesList.Add(master)
                    ' The property setter attaches EvaluationChanged to the new filter.
                    Me.FilterExpression = New MathExpression
                    ' Subscribing here lets the manager react when the user deletes the master.
                    AddHandler Chart.SeriesCollection.ListChanged1, AddressOf ChartSeriesCollection_ListChanged
                End Sub

                ''' <summary>
                ''' Changes to the table symbol trigger a full update at once, unlike the filter,
                ''' which only marks rows pending.
                ''' </summary>
                Private Sub IDependentOnSymbol_NotifySymbolAssignmentTypeChanged(ByVal sd As MainClassLibrary.MathExpressions.SymbolDefinition) Implements MainClassLibrary.MathExpressions.IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
                    UpdateData()
                End Sub

                Private Sub IDependentOnSymbol_NotifySymbolEvaluationChanged(ByVal sd As MainClassLibrary.MathExpressions.SymbolDefinition, ByVal e As System.EventArgs) Implements MainClassLibrary.MathExpressions.IDependentOnSymbol.NotifySymbolEvaluationChanged
                    UpdateData()
                End Sub

                ''' <summary>
                ''' Refills the filter, evaluates, then reattaches the filter handler, so the refill
                ''' and the update raise no pending marks.
                ''' </summary>
                Friend Sub ResumeAutoUpdateInternal()
                    lFilterExpression.InputString = lFilterExpressionString
                    UpdateData()
                    If Not lFilterExpression Is Nothing Then
                        AddHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                End Sub


                ''' <summary>
                ''' Nothing is ignored, so the manager stays tied to its last system, and a repeated
                ''' system does nothing.
                ''' </summary>
                Friend Sub SetExpressionSystem(ByVal xs As ExpressionSystem)
                    If lExpressionSystem Is xs Then
                        Return
                    ElseIf xs Is Nothing Then
                        Return ' can't disconnect from expersionSystem.
                    End If

                    ' Stored before the filter is rejoined, so ExpressionSystemMemberType and
                    ' UpdateData see the new system.
                    lExpressionSystem = xs

                    ' The ignore flag hides the filter's re-evaluation while it moves between
                    ' systems.
                    ignoreEvaluationChanged = True
                    If xs Is Nothing OrElse ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
                        lFilterExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    Else
                        lFilterExpression.SetExpressionSystem(xs, ExpressionSystemMemberType)
                    End If
                    ignoreEvaluationChanged = False

                End Sub

                ''' <summary>
                ''' Same rule as SetExpressionSystem, applied to the member type with the current
                ''' system.
                ''' </summary>
                Friend Sub SetExpressionSystemMemberType(ByVal tp As ExpressionSystemMemberTypeEnum)
                    If lExpressionSystemMemberType = tp Then Return
                    lExpressionSystemMemberType = tp

                    ignoreEvaluationChanged = True
                    If Me.ExpressionSystem Is Nothing OrElse tp = ExpressionSystemMemberTypeEnum.None Then
                        lFilterExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    ElseIf Not Me.ExpressionSystem Is Nothing Then
                        lFilterExpression.SetExpressionSystem(Me.ExpressionSystem, tp)
                    End If
                    ignoreEvaluationChanged = False

                End Sub

                ''' <summary>
                ''' Empties and detaches the filter, and drops the table and the symbol dependency;
                ''' UpdateData re-establishes both.
                ''' </summary>
                Friend Sub SuspendAutoUpdateInternal()

                    ' Emptied before the handler is removed; the flag check in the handler decides
                    ' whether this marks rows pending.
                    lFilterExpression.InputString = ""
                    If Not lFilterExpression Is Nothing Then
                        RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If

                    ' The table reference is cleared only when a symbol dependency exists.
                    If Not lTableSymbolDef Is Nothing Then
                        If Not lTable Is Nothing Then
                            RemoveHandler Table.NameChanged, AddressOf table_NameChanged
                            lTable = Nothing
                        End If
                        SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                        lTableSymbolDef = Nothing
                    End If
                End Sub

                ''' <summary>
                ''' Follows a rename of the table so the stored name still finds it, and marks every
                ''' row pending.
                ''' </summary>
                Private Sub table_NameChanged(ByVal sender As Object, ByVal e As EventArgs)
                    ' The new name is taken only when the table reports itself valid.
                    If lTable.IsValid Then lTableName = lTable.SymbolName
                    lHasValidData = False
                    For Each sa As SeriesAdapter In lSeriesList
                        SetError(sa, "Pending evaluation...")
                    Next
                End Sub

                ''' <summary>
                ''' Rebuilds the row series. It needs a persistent expression system; it resolves
                ''' the table symbol, checks both columns, sizes the adapter list to the row count,
                ''' filters rows and shows only rows whose data cell is an array. On any failure the
                ''' master alone stays in the chart with the error, and other rows are removed.
                ''' </summary>
                Friend Sub UpdateData()

                    ' Without a persistent system every row shows the same error and the list is
                    ' left unchanged.
                    If Me.ExpressionSystem Is Nothing OrElse ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
                        lHasValidData = False
                        For Each s As SeriesAdapter In lSeriesList
                            SetError(s, "Must be a member of an expression system.")
                        Next
                        Return
                    End If

                    ' The manager's own additions and removals below must not be mistaken for the
                    ' user deleting the master.
                    ignoreChartSeriesCollectionChange = True
                    Dim sa As SeriesAdapterTableCells

                    ' Invalid strings skip straight to the failure handling below.
                    If inputStringsValid Then
                        Do
                            ' A suspended master also goes to the failure handling.
                            If lMaster.IsSuspended Then Exit Do

                            ' Expressions are valid. Set up Symbol and Table or confirm it has not changed.
                            If Not lTableSymbolDef Is Nothing Then
                                ' The dependency is dropped each pass so the lookup below uses the
                                ' symbol currently registered under the name.
                                SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                                lTableSymbolDef = Nothing
                            End If

                            If lTableSymbolDef Is Nothing Then
                                lTableSymbolDef = Me.ExpressionSystem.GetSymbolDefinition(lTableName)
                                ' Registering as a dependent makes table changes call UpdateData
                                ' through IDependentOnSymbol.
                                SymbolDefinition.AddDependentExpression(lTableSymbolDef, Me)
                            Else
                                Dim sd As SymbolDefinition = Me.ExpressionSystem.GetSymbolDefinition(lTableName)
                                If sd IsNot lTableSymbolDef Then
                                    SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                                    lTableSymbolDef = sd
                                    SymbolDefinition.AddDependentExpression(lTableSymbolDef, Me)
                                End If
                            End If

                            ' Errors about the table and columns are shown on the master.
                            sa = lMaster
                            ' The symbol must be assigned a table and must evaluate.
                            If lTableSymbolDef.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
                                lHasValidData = False : SetError(sa, "The symbol '" & lTableName & "' does not refer to a table.") : Exit Do
                            ElseIf Not lTableSymbolDef.Evaluate Then
                                lHasValidData = False : SetError(sa, "Table '" & lTableName & "' not evaluated.") : Exit Do
                            Else
                                If Not lTable Is Nothing Then
                                    RemoveHandler Table.NameChanged, AddressOf table_NameChanged
                                End If

                                ' Rename handlers move from the previous table object to the
                                ' current one.
                                lTable = CType(lTableSymbolDef.AssigningExpression, Table)
                                If Not lTable Is Nothing Then
                                    AddHandler Table.NameChanged, AddressOf table_NameChanged
                                End If
                            End If

                            ' Both the data column and the name column are required.
                            If lColumnNameData = "" OrElse lColumnNameName = "" Then
                                lHasValidData = False : SetError(sa, "Blank column name.") : Exit Do
                            ElseIf Not lTable.IsColumnName(lColumnNameData) Then
                                lHasValidData = False : SetError(sa, "The symbol for the data '" & lColumnNameData & "' does not refer to a column.") : Exit Do
                            ElseIf Not lTable.IsColumnName(lColumnNameName) Then
                                lHasValidData = False : SetError(sa, "The symbol for the name '" & lColumnNameName & "' does not refer to a column.") : Exit Do
                            End If

                            ' Both columns exist, as checked above.
                            Dim colN As Table.Column = lTable.Columns(lColumnNameName)
                            Dim colD As Table.Column = lTable.Columns(lColumnNameData)

                            ' The variable colD has been tested that it is valid.  
                            ' If needed, then add another series to the end of the list to match the row count
                            '   and set it's number of bound rows to the current filter.
                            '
                            If lSeriesList.Count < lTable.RowCount Then
                                ' Adds row adapters in order, each copying the appearance of the
                                ' one before it, until there is one per table row.
                                While lSeriesList.Count < lTable.RowCount
                                    lSeriesList.Add(lMaster.GetNew(Me, lSeriesList.Count))
                                End While
                            ElseIf lSeriesList.Count > lTable.RowCount Then
                                ' Shrinks the list: entries past the row count leave the chart and
                                ' the list, and every one except the master is detached and
                                ' disposed. Going from 5 rows to 3 removes the entry at index 3
                                ' twice, first row 3 and then the former row 4.
                                While lSeriesList.Count > lTable.RowCount
                                    Dim saLast As ChartRenderer.SeriesAdapterTableCells = lSeriesList(lTable.RowCount)
                                    If Chart.SeriesCollection.Contains(saLast) Then Chart.SeriesCollection.Remove(saLast)
                                    lSeriesList.Remove(saLast)
                                    ' The master is only unlisted, because its disposal would
                                    ' dispose the manager itself.
                                    If saLast IsNot lMaster Then
                                        ' Clearing the system removes the adapter's Evaluated
                                        ' handler before Dispose.
                                        saLast.ExpressionSystem = Nothing
                                        saLast.Dispose()
                                    End If
                                End While
                            End If


                            ' Now do the filtering
                            Dim matches As New List(Of Integer)
                            ' An empty filter selects every row.
                            If FilterExpressionString = "" Then
                                For r As Integer = 0 To lTable.RowCount - 1
                                    matches.Add(r) ' Return all rows
                                Next
                            Else
                                Dim errMsg As String = ""
                                ' The filter is evaluated once per row by the table-columns Query,
                                ' with column names in it bound to that row's cells.
                                If Not SeriesAdapterTableColumns.Query(Me.lTable, Me.lFilterExpression.subexpressionMain, matches, errMsg) Then
                                    lHasValidData = False
                                    SetError(sa, "Filter criteria could not be evaluated: " & errMsg)
                                    Exit Do
                                End If
                            End If

                            ' No rows match: the master shows the error and its <c> text becomes
                            ' "(?)".
                            If matches.Count = 0 Then
                                lHasValidData = False
                                sa.nameFromCell = "(?)"
                                SetError(sa, "Filter expression resulted in zero matches.")
                                Exit Do
                            End If


                            ' Nothing can change after this point

                            Dim newSeriesList As New List(Of SeriesAdapterTableCells) ' the series that are visible after this update
                            ' Visible adapters not yet in the chart, to be added in one batch.
                            Dim newSeriesUnassigned As New List(Of SeriesAdapterTableCells) ' newSeries that are not yet added to the chart
                            ' Starts as every adapter and loses each one shown, leaving the ones
                            ' to hide.
                            Dim delSeries As New List(Of SeriesAdapterTableCells)(lSeriesList) ' the series that are not visible after this update

                            ' Only matched rows whose data cell holds an array are shown; the
                            ' master role passes to each shown row, so after the loop the last
                            ' such row is the master.
                            For Each m As Integer In matches
                                If colD(m).Value.ValueType = ValueTypeEnum.Array Then
                                    sa = lSeriesList(m)
                                    newSeriesList.Add(sa)
                                    If Not Chart.SeriesCollection.Contains(sa) Then newSeriesUnassigned.Add(sa)
                                    delSeries.Remove(sa)

                                    ' Now set the filter to match appearance
                                    If sa IsNot lMaster Then
                                        ' The old master gives up the role before the new one
                                        ' takes it, so exactly one adapter is marked master.
                                        lMaster.lIsMaster = False
                                        lMaster = sa
                                        lMaster.lIsMaster = True
                                    End If
                                End If
                            Next

                            ' The master is never hidden; if no row qualified it stays counted
                            ' among the visible series.
                            If delSeries.Contains(lMaster) Then
                                delSeries.Remove(lMaster)
                                newSeriesList.Add(lMaster)
                            End If

                            ' Removals and additions happen in two batch calls while change
                            ' tracking is suppressed.
                            Chart.SeriesCollection.RemoveRange(delSeries)
                            Chart.SeriesCollection.AddRange(newSeriesUnassigned)

                            ' The visible count includes the master even when it was kept without
                            ' a qualifying row.
                            lSeriesVisibleCount = newSeriesList.Count
                            ' The overload below fills points for the visible rows.
                            UpdateData(newSeriesList, colD, colN)

                            ' The manager counts as valid even if some rows fail during the fill;
                            ' those rows carry their own errors.
                            lHasValidData = True
                            ' Reset here because this path returns before the shared reset at the
                            ' end.
                            ignoreChartSeriesCollectionChange = False
                            Return
                        Loop While False
                    End If

                    ' if we got here, then something failed the checks:
                    Dim toDelete As New List(Of SeriesAdapterTableCells)
                    ' Failure path: every row is marked invalid, and every row other than the
                    ' master is collected for removal.
                    For N As Integer = 0 To lSeriesList.Count - 1
                        sa = lSeriesList(N)
                        If sa IsNot lMaster AndAlso Chart.SeriesCollection.Contains(sa) Then toDelete.Add(sa)
                        sa.lHasValidData = False
                    Next
                    ' The master is re-added if missing so its error stays visible.
                    If Not Chart.SeriesCollection.Contains(lMaster) Then Chart.SeriesCollection.Add(lMaster)
                    ' The fields are written directly so the master reports the manager's system
                    ' without rewiring handlers.
                    lMaster.lExpressionSystem = lExpressionSystem
                    lMaster.lExpressionSystemMemberType = lExpressionSystemMemberType

                    Chart.SeriesCollection.RemoveRange(toDelete)
                    ' Only the master is visible after a failure.
                    lSeriesVisibleCount = 1
                    ignoreChartSeriesCollectionChange = False

                End Sub

                ''' <summary>
                ''' Fills each visible row: reads its name cell (text or number), then turns the
                ''' data cell's array into x and y lists. Three layouts are accepted: a one-row,
                ''' two-cell array holding an x column array and a y column array; a two-row,
                ''' one-cell array holding an x row array and a y row array; or a list whose
                ''' elements are (x, y) pair arrays, or scalars paired with the next column or row.
                ''' </summary>
                Private Sub UpdateData(ByVal lst As List(Of SeriesAdapterTableCells), ByVal colD As Table.Column, ByVal colN As Table.Column)

                    Dim tmpX As Double
                    ' Every row adapter is given the manager's system.
                    Dim lXsGlobal As ExpressionSystem = lExpressionSystem

                    ' Divisors are read once for the whole fill.
                    Dim cX As Double = Chart.ConstantX
                    Dim cY As Double = Chart.ConstantY
                    Dim vD As GeneralValue
                    Dim b As Boolean
                    Dim vN As GeneralValue
                    Dim index1 As Integer
                    ' uX and uY are shared across rows in this pass, so units adopted from the
                    ' first row bind every later row.
                    Dim uX As Units = lChart.UnitsX
                    Dim uY As Units = lChart.UnitsY
                    Dim i As GeneralValue, v As GeneralValue, vX As GeneralValue, vY As GeneralValue
                    Dim lstX As New List(Of Double), lstY As New List(Of Double)

                    For Each sa As SeriesAdapterTableCells In lst
                        ' Previous errors are cleared; a failing row sets a new one below.
                        Series.ClearError(sa)
                        ' Row adapters mirror the manager's system through the fields, without
                        ' handler wiring.
                        sa.lExpressionSystem = lXsGlobal
                        sa.lExpressionSystemMemberType = lExpressionSystemMemberType

                        ' Rebuilt on every fill so each row describes the current table, columns
                        ' and filter.
                        sa.lDescription = "Series type: " & sa.AdapterType.ToString & vbLf
                        sa.lDescription &= "Table: " & lTableName & vbLf
                        sa.lDescription &= "Data column: " & lColumnNameData & vbLf
                        sa.lDescription &= "Name column: " & lColumnNameName & vbLf
                        sa.lDescription &= "Filter: " & lFilterExpressionString & vbLf
                        sa.lDescription &= "Row Index: " & sa.lRowIndex.ToString & vbLf

                        ' The name cell is read from the row the adapter represents.
                        vN = colN(sa.RowIndex).Value
                        ' A number in the name cell is accepted through its text form; any other
                        ' type skips the row with an error.
                        If vN.ValueType = ValueTypeEnum.Text Then
                            sa.nameFromCell = vN.Text
                        ElseIf vN.ValueType = ValueTypeEnum.Number Then
                            sa.nameFromCell = vN.ToString
                        Else
                            sa.lHasValidData = False
                            SetError(sa, "Name cell does not contain text or a number.")
                            Continue For
                        End If

                        ' The lists are reused across rows, so they are cleared for each one.
                        lstX.Clear()
                        lstY.Clear()

                        vD = colD(sa.RowIndex).Value
                        ' Bounds are upper indices, so a bound of 1 means two entries.
                        If vD.ValueType <> ValueTypeEnum.Array Then
                            sa.lHasValidData = False
                            SetError(sa, "Data cell does not contain an array of values.")
                        ElseIf vD.ArrayColumnBound > 1 AndAlso vD.ArrayRowBound > 1 Then
                            sa.lHasValidData = False
                            SetError(sa, "Array of values cannot have more than two rows and more than two columns.")
                        Else
                            Dim failed As Boolean = False

                            ' Column order: one row of two cells whose first cell has at least
                            ' three rows, the x values in the first cell and the y values in the
                            ' second.
                            If vD.ArrayColumnBound = 1 AndAlso vD.ArrayRowBound = 0 AndAlso vD(0, 0).ArrayRowBound > 1 Then
                                ' Column ordered pairs
                                i = vD(0, 0)
                                ' Second cell of the single row holds the y values.
                                v = vD(0, 1)
                                ' The shorter of the two arrays sets the number of points; extra
                                ' entries in the longer one are ignored.
                                index1 = Math.Min(i.ArrayRowBound, v.ArrayRowBound)
                                For index As Integer = 0 To index1
                                    vX = i(index, 0)
                                    ' A date x skips unit conversion and the divisor.
                                    If vX.ValueType = ValueTypeEnum.Date Then
                                        lstX.Add(vX.Date.ToFileTime)
                                    Else
                                        If vX.ValueType <> ValueTypeEnum.Number Then
                                            sa.lHasValidData = False
                                            SetError(sa, "X value not numeric; value type: " & vX.ValueType.ToString & "; value: '" & vX.ToString & "'.")
                                            failed = True
                                            Exit For
                                        ElseIf uX Is Nothing AndAlso Not vX.Units Is Nothing Then
                                            uX = vX.Units
                                        End If

                                        ' Numeric x values are converted into the shared x units,
                                        ' then divided by the x divisor.
                                        If Units.TryConvert(vX.Number, vX.Units, uX, tmpX) Then
                                            lstX.Add(tmpX / cX)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "X value has units (" & vX.Units.ToString & ") that are inconsistent with the series X units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If

                                    ' Now for the corresponding y values
                                    vY = v(index, 0)
                                    ' y values must be numeric.
                                    If vY.ValueType <> ValueTypeEnum.Number Then
                                        sa.lHasValidData = False
                                        SetError(sa, "Y value not numeric; value type: " & vY.ValueType.ToString & "; value: '" & vY.ToString & "'.")
                                        failed = True
                                        Exit For
                                    Else
                                        If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                            uY = vY.Units
                                        End If

                                        ' Numeric y values are converted into the shared y units,
                                        ' then divided by the y divisor.
                                        If Units.TryConvert(vY.Number, vY.Units, uY, tmpX) Then
                                            lstY.Add(tmpX / cY)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "Y value has units (" & vY.Units.ToString & ") that are inconsistent with the series Y units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If
                                Next

                            ElseIf vD.ArrayRowBound = 1 AndAlso vD.ArrayColumnBound = 0 AndAlso vD(0, 0).ArrayColumnBound > 1 Then
                                ' Row ordered pairs
                                i = vD(0, 0)
                                ' Row order: the second row's single cell holds the y values.
                                v = vD(1, 0)
                                ' As in column order, the shorter array sets the number of points.
                                index1 = Math.Min(i.ArrayColumnBound, v.ArrayColumnBound)
                                For index As Integer = 0 To index1
                                    vX = i(0, index)
                                    If vX.ValueType = ValueTypeEnum.Date Then
                                        lstX.Add(vX.Date.ToFileTime)
                                    Else
                                        If vX.ValueType <> ValueTypeEnum.Number Then
                                            sa.lHasValidData = False
                                            SetError(sa, "X value not numeric; value type: " & vX.ValueType.ToString & "; value: '" & vX.ToString & "'.")
                                            failed = True
                                            Exit For
                                        ElseIf uX Is Nothing AndAlso Not vX.Units Is Nothing Then
                                            uX = vX.Units
                                        End If

                                        If Units.TryConvert(vX.Number, vX.Units, uX, tmpX) Then
                                            lstX.Add(tmpX / cX)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "X value has units (" & vX.Units.ToString & ") that are inconsistent with the series X units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If

                                    ' Now for the corresponding y values
                                    vY = v(0, index)
                                    If vY.ValueType <> ValueTypeEnum.Number Then
                                        sa.lHasValidData = False
                                        SetError(sa, "Y value not numeric; value type: " & vY.ValueType.ToString & "; value: '" & vY.ToString & "'.")
                                        failed = True
                                        Exit For
                                    Else
                                        If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                            uY = vY.Units
                                        End If

                                        If Units.TryConvert(vY.Number, vY.Units, uY, tmpX) Then
                                            lstY.Add(tmpX / cY)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "Y value has units (" & vY.Units.ToString & ") that are inconsistent with the series Y units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            Else

                                ' b is True when the outer array has at most two columns and is
                                ' walked row by row; otherwise it is walked column by column.
                                b = (vD.ArrayColumnBound <= 1)
                                If b Then
                                    index1 = vD.ArrayRowBound
                                Else
                                    index1 = vD.ArrayColumnBound
                                End If

                                ' index1 is the upper bound, so the loop visits index1 + 1
                                ' elements.
                                For index As Integer = 0 To index1

                                    ' Each element is taken from the first column when walking
                                    ' rows, or from the first row when walking columns.
                                    If b Then
                                        i = vD(index, 0)
                                    Else
                                        i = vD(0, index)
                                    End If

                                    ' An element that is itself an array supplies x as its first
                                    ' entry; a scalar element is x itself.
                                    If i.ValueType = ValueTypeEnum.Array Then
                                        v = i(0, 0)
                                    Else
                                        v = i
                                    End If

                                    ' A pair array gives y as its second entry.
                                    If i.ValueType = ValueTypeEnum.Array Then
                                        ' A pair must be two rows by one column or one row by two
                                        ' columns.
                                        If i.ArrayRowBound = 1 AndAlso i.ArrayColumnBound = 0 Then
                                            vY = i(1, 0)
                                        ElseIf i.ArrayRowBound = 0 AndAlso i.ArrayColumnBound = 1 Then
                                            vY = i(0, 1)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "Array of values must be ordered pairs.")
                                            failed = True
                                            Exit For
                                        End If
                                    Else
                                        ' A scalar x takes its y from the neighbouring column or
                                        ' row of the outer array.
                                        If b Then
                                            ' Walking rows of scalars needs exactly two columns; a
                                            ' single column has no y values.
                                            If vD.ArrayColumnBound <> 1 Then
                                                sa.lHasValidData = False
                                                SetError(sa, "Invalid array: single column.")
                                                failed = True
                                                Exit For
                                            Else
                                                vY = vD(index, 1)
                                            End If
                                        Else
                                            ' Walking columns of scalars needs exactly two rows.
                                            If vD.ArrayRowBound <> 1 Then
                                                sa.lHasValidData = False
                                                SetError(sa, "Invalid array: single row.")
                                                failed = True
                                                Exit For
                                            Else
                                                vY = vD(1, index)
                                            End If
                                        End If
                                    End If

                                    ' x is handled the same way in all three layouts once it has
                                    ' been located.
                                    If v.ValueType = ValueTypeEnum.Date Then
                                        lstX.Add(v.Date.ToFileTime)
                                    Else
                                        If v.ValueType <> ValueTypeEnum.Number Then
                                            sa.lHasValidData = False
                                            SetError(sa, "X value not a number nora date; value type: " & i.ValueType.ToString & "; value: '" & i.ToString & "'.")
                                            failed = True
                                            Exit For
                                        ElseIf uX Is Nothing AndAlso Not v.Units Is Nothing Then
                                            uX = v.Units
                                        End If

                                        ' The x value is converted into the shared units and
                                        ' divided by the x divisor.
                                        If Units.TryConvert(v.Number, v.Units, uX, tmpX) Then
                                            lstX.Add(tmpX / cX)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "X value has units (" & v.Units.ToString & ") that are inconsistent with the series X units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If

                                    ' Now for the corresponding y values
                                    If vY.ValueType <> ValueTypeEnum.Number Then
                                        sa.lHasValidData = False
                                        SetError(sa, "Y value not numeric; value type: " & i.ValueType.ToString & "; value: '" & i.ToString & "'.")
                                        failed = True
                                        Exit For
                                    Else
                                        If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                            uY = vY.Units
                                        End If

                                        If Units.TryConvert(vY.Number, vY.Units, uY, tmpX) Then
                                            lstY.Add(tmpX / cY)
                                        Else
                                            sa.lHasValidData = False
                                            SetError(sa, "Y value has units (" & vY.Units.ToString & ") that are inconsistent with the series Y units.")
                                            failed = True
                                            Exit For
                                        End If
                                    End If
                                Next

                            End If

                            ' A failed row keeps its error and its previous points; only a clean
                            ' pass publishes points and refreshes the name.
                            If Not failed Then
                                If Not sa.lHasValidData Then
                                    ClearError(sa)
                                    sa.lHasValidData = True
                                End If

                                ' Each row gets its own arrays copied from the reused lists.
                                sa.SetPoints(lstX.ToArray, lstY.ToArray)
                                ' The name refresh picks up the nameFromCell text read above.
                                sa.UpdateName()
                            End If
                        End If
                    Next

                End Sub

            End Class

        End Class

#End Region '   SeriesAdapterTableCells

#Region " Table Columns "

        ''' <summary>
        ''' The SeriesAdapterTableColumns base class is an extension of the Chart class that connects to 
        ''' a mathematicsEnvironment and adapts Table-defined Arrays to 
        ''' make charts.
        ''' </summary>
        Public Class SeriesAdapterTableColumns
            Inherits SeriesAdapter
            Implements IDependentOnSymbol

            ''' <summary>
            ''' Start of an x column range when lColumnNameX1 is set; otherwise the single x column.
            ''' </summary>
            Private lColumnNameX As String = ""
            Private lColumnNameX1 As String = "" ' If the data is split up into two columns,
            '                                               with x values in Table.columns(lColumnNameX) and
            '                                               Table.Columns(lColumnNameX1) and the corresponding
            '                                               y values in Table.columns(lColumnNameY). 
            '                                               In this case lColumnNameX and lColumnNameX1
            '                                               must be different.
            Private lColumnNameY As String = ""
            ''' <summary>
            ''' Second end of a y column range, used as described; when x is blank,
            ''' UpdateDataInternal requires it to name a column.
            ''' </summary>
            Private lColumnNameY1 As String = "" ' If the data is split up into two columns,
            '                                               with y values in Table.columns(lColumnNameY) and
            '                                               Table.Columns(lColumnNameY1) and the corresponding
            '                                               x values in Table.columns(lColumnNameX). 
            '                                               In this case lColumnNameY and lColumnNameY1
            '                                               must be different.
            Private lDescription As String
            ''' <summary>
            ''' How points sharing a sort key are merged after sorting; All keeps every point.
            ''' </summary>
            Private lDisambiguator As DisambiguatorEnum
            ''' <summary>
            ''' Parsed filter whose main subexpression Query evaluates once per row.
            ''' </summary>
            Private lFilterExpression As MathExpression 'A subexpression that serves as criteria for adding rows
            ''' <summary>
            ''' Filter text as entered; empty means every row matches.
            ''' </summary>
            Private lFilterExpressionString As String
            ''' <summary>
            ''' Set while this adapter changes its own filter, so the change does not mark data
            ''' pending.
            ''' </summary>
            Private ignoreEvaluationChanged As Boolean '  If True, then no need to update the plot data
            ''' <summary>
            ''' Set by Init after the filter validates; UpdateDataInternal does nothing until it is
            ''' True.
            ''' </summary>
            Private inputStringsValid As Boolean ' Are all strings valid for evaluation? Set in Init

            ''' <summary>
            ''' Sort options; merging with a disambiguator happens only after one of the non-None
            ''' sorts.
            ''' </summary>
            Public Enum SortByEnum
                None
                AscendingX
                AscendingY
                DescendingX
                DescendingY
            End Enum

            Private lSortBy As SortByEnum 'The field by which to sort the data.
            ' The sort is done in increasing order of the variable.  This is needed to use
            ' Disambiguators to choose among values for which there is a duplicate value.
            Private tableRowIndices As New List(Of Integer) ' The table row corresponding to each point in the series.
            ''' <summary>
            ''' Current table object; its rename and sort handlers follow it when the symbol
            ''' resolves to a different table.
            ''' </summary>
            Private lTable As Table ' The table that might contain columns to be expressed as series.
            ''' <summary>
            ''' The name is updated when the table is renamed.
            ''' </summary>
            Private lTableName As String = ""
            Private lTableSymbolDef As SymbolDefinition ' The symbol that refers to the table.

            ''' <summary>
            ''' Also substituted for &lt;x&gt; in the name.
            ''' </summary>
            Public ReadOnly Property ColumnNameX() As String
                Get
                    Return lColumnNameX
                End Get
            End Property

            Public ReadOnly Property ColumnNameX1() As String
                Get
                    Return lColumnNameX1
                End Get
            End Property

            Public ReadOnly Property ColumnNameY() As String
                Get
                    Return lColumnNameY
                End Get
            End Property

            Public ReadOnly Property ColumnNameY1() As String
                Get
                    Return lColumnNameY1
                End Get
            End Property

            Public Overrides ReadOnly Property Description() As String
                Get
                    Description = lDescription
                End Get
            End Property

            Public ReadOnly Property Disambiguator() As DisambiguatorEnum
                Get
                    Return lDisambiguator
                End Get
            End Property

            ''' <summary>
            ''' Reports the base class's member type to the symbol system through
            ''' IDependentOnSymbol.
            ''' </summary>
            Private ReadOnly Property IDependentOnSymbol_ExpressionSystemMemberType() As ExpressionSystemMemberTypeEnum Implements IDependentOnSymbol.ExpressionSystemMemberType
                Get
                    Return MyBase.ExpressionSystemMemberType
                End Get
            End Property

            ''' <summary>
            ''' Protected setter attaches and detaches EvaluationChanged as the filter changes.
            ''' </summary>
            Protected Friend Property FilterExpression() As MathExpression
                Get
                    FilterExpression = lFilterExpression
                End Get
                Protected Set(ByVal Value As MathExpression)
                    ' The handler follows the filter: removed from the old one, attached to the
                    ' new one.
                    If Not lFilterExpression Is Nothing Then
                        RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                    lFilterExpression = Value
                    If Not lFilterExpression Is Nothing Then
                        AddHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                End Set
            End Property

            ''' <summary>
            ''' FilterExpressionString is just a string representation of the SubexpressionConditional that is used
            ''' to define the filter.  It is not exactly the same.  If SubexpressionString is empty, then no filter is applied.
            ''' </summary>
            Public ReadOnly Property FilterExpressionString() As String
                Get
                    FilterExpressionString = lFilterExpressionString
                End Get
            End Property

            Public ReadOnly Property SortBy() As SortByEnum
                Get
                    Return lSortBy
                End Get
            End Property

            Public ReadOnly Property Table() As Table
                Get
                    Return lTable
                End Get
            End Property

            Public ReadOnly Property TableName() As String
                Get
                    Return lTableName
                End Get
            End Property

            ''' <summary>
            ''' Maps a point index to its source row, used by label placeholders; returns -1 past
            ''' the end.
            ''' </summary>
            Default Public ReadOnly Property TableRowIndex(ByVal pointIndex As Integer) As Integer
                Get
                    ' Points can outnumber recorded rows only in paths that skip recording, so -1
                    ' keeps labels from reading a wrong row.
                    If pointIndex >= tableRowIndices.Count Then
                        Return -1
                    Else
                        Return tableRowIndices(pointIndex)
                    End If
                End Get
            End Property

            Public ReadOnly Property TableSymbolDef() As SymbolDefinition
                Get
                    Return lTableSymbolDef
                End Get
            End Property

            Public Overrides ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                Get
                    Return SeriesAdapterTypeEnum.TableColumns
                End Get
            End Property

            ''' <summary>
            ''' Collapses runs of equal neighbouring values in lstContract into one point whose
            ''' lstCombine value is chosen by d, removing the same positions from lstIndices so all
            ''' three stay aligned. Runs are found only among neighbours, so the lists must be
            ''' sorted on lstContract. With Avg, contract [1, 1, 2] and combine [4, 6, 5] become [1,
            ''' 2] and [5, 5].
            ''' </summary>
            Private Shared Sub Disambiguate(ByVal d As DisambiguatorEnum, ByRef lstCombine As System.Collections.IList,
                                             ByRef lstContract As System.Collections.IList, ByRef lstIndices As System.Collections.IList)

                ' In the disambiguate method, all c's represent values that are meant to be averaged.

                Dim cCount As Integer, cSum As Double
                Dim index As Integer

                ' If d is not All, then remove redundant values according to the disambiguator code.
                '
                Select Case d

                    ' Avg replaces each run by its mean and keeps the row index of the run's first
                    ' point.
                    Case DisambiguatorEnum.Avg

                        ' index is the start of the current run; removals happen just after it.
                        index = 0
                        While index + 1 < lstCombine.Count
                            Dim isFirst As Boolean = True
                            cCount = 0
                            ' Each pass of the inner loop compares the run's first value with the
                            ' next one and absorbs it.
                            While index + 1 < lstCombine.Count AndAlso lstContract(index) = lstContract(index + 1)
                                ' The first merge counts both values of the pair, later merges add
                                ' one each.
                                If isFirst Then
                                    cCount = 2 : cSum = lstCombine(index) + lstCombine(index + 1) : isFirst = False
                                Else
                                    cSum += lstCombine(index + 1) : cCount += 1
                                End If
                                lstCombine.RemoveAt(index + 1)
                                lstContract.RemoveAt(index + 1)
                                lstIndices.RemoveAt(index + 1)
                            End While
                            ' cCount stays 0 for a value with no duplicate, which leaves it
                            ' unchanged; a nonzero count is treated as True.
                            If cCount Then lstCombine.Item(index) = cSum / cCount
                            index += 1
                        End While

                    ' First keeps the earliest point of each run.
                    Case DisambiguatorEnum.First
                        index = 0
                        While index + 1 < lstCombine.Count
                            While index + 1 < lstCombine.Count AndAlso lstContract(index) = lstContract(index + 1)
                                lstCombine.RemoveAt(index + 1)
                                lstContract.RemoveAt(index + 1)
                                lstIndices.RemoveAt(index + 1)
                            End While
                            index += 1
                        End While

                    ' Last removes the earlier point each time, so the final member of each run
                    ' ends up at position index.
                    Case DisambiguatorEnum.Last
                        index = 0
                        While index + 1 < lstCombine.Count
                            While index + 1 < lstCombine.Count AndAlso lstContract(index) = lstContract(index + 1)
                                lstCombine.RemoveAt(index)
                                lstContract.RemoveAt(index)
                                lstIndices.RemoveAt(index)
                            End While
                            index += 1
                        End While

                    ' Max and Min keep the extreme value of each run and carry that point's row
                    ' index along.
                    Case DisambiguatorEnum.Max, DisambiguatorEnum.Min

                        index = 0
                        While index + 1 < lstCombine.Count
                            Dim tmp As Double = lstCombine(index)
                            While index + 1 < lstCombine.Count AndAlso lstContract(index) = lstContract(index + 1)
                                ' And binds more tightly than OrElse, so this reads as (Max and
                                ' smaller) or (Min and larger).
                                If d = DisambiguatorEnum.Max AndAlso tmp < lstCombine(index + 1) OrElse
                                    d = DisambiguatorEnum.Min AndAlso tmp > lstCombine(index + 1) Then
                                    lstCombine.Item(index) = lstCombine(index + 1)
                                    ' The row index moves with the kept value, so labels point at
                                    ' the row that supplied it.
                                    lstIndices.Item(index) = lstIndices(index + 1)
                                    tmp = lstCombine(index + 1)
                                End If
                                lstCombine.RemoveAt(index + 1)
                                lstContract.RemoveAt(index + 1)
                                lstIndices.RemoveAt(index + 1)
                            End While
                            index += 1
                        End While

                    ' MaxAbs keeps the value with the largest magnitude but stores it with its
                    ' sign; a run [3, -7, 5] keeps -7.
                    Case DisambiguatorEnum.MaxAbs

                        index = 0
                        While index + 1 < lstCombine.Count
                            Dim tmp As Double = Math.Abs(lstCombine(index))
                            While index + 1 < lstCombine.Count AndAlso lstContract(index) = lstContract(index + 1)
                                If tmp < Math.Abs(lstCombine(index + 1)) Then
                                    lstCombine.Item(index) = lstCombine(index + 1)
                                    lstIndices.Item(index) = lstIndices(index + 1)
                                    tmp = Math.Abs(lstCombine(index + 1))
                                End If
                                lstCombine.RemoveAt(index + 1)
                                lstContract.RemoveAt(index + 1)
                                lstIndices.RemoveAt(index + 1)
                            End While
                            index += 1
                        End While

                    ' All and None leave the lists as they are.
                    Case Else 'DisambiguatorEnum.All, DisambiguatorEnum.None 
                        ' do nothing

                End Select

            End Sub

            ''' <summary>
            ''' Detaches and empties the filter, unhooks the table's rename and sort handlers, and
            ''' unregisters from the table symbol.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                lFilterExpression.InputString = ""
                lFilterExpression.InputString = Nothing
                If Not lTable Is Nothing Then
                    RemoveHandler lTable.NameChanged, AddressOf table_NameChanged
                    RemoveHandler lTable.Sorted, AddressOf table_Sorted
                End If
                ' Unregistering keeps the symbol from notifying a disposed adapter.
                If Not lTableSymbolDef Is Nothing Then
                    SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                    lTableSymbolDef = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Marks the data pending when the filter re-evaluates; recomputation waits for the
            ''' next UpdateData.
            ''' </summary>
            Private Sub Expression_EvaluationChanged(ByVal sender As Object, ByVal e As EventArgs)
                If ignoreEvaluationChanged Then Return
                If Not lHasValidData Then Return
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Collects the distinct names of symbol atoms in the subexpression that name a table
            ''' column; Query turns each into a local symbol.
            ''' </summary>
            Friend Shared Sub FindColumnSymbolsInvoked(ByVal tbl As Table, ByVal sx As Subexpression, ByRef symbols As UniqueList(Of String))

                ' Walks the same subexpression shapes as PropagateLocalSymbol, so every atom bound
                ' there is also found here.
                Select Case sx.SubexpressionType
                    Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
                        Dim px As SubexpressionParenthetical = CType(sx, SubexpressionParenthetical)
                        For Each sx1 As Subexpression In px
                            FindColumnSymbolsInvoked(tbl, sx1, symbols)
                        Next

                    Case SubexpressionTypeEnum.Atom
                        Dim sxa As SubexpressionAtom = CType(sx, SubexpressionAtom)
                        Dim a As Atom = sxa.Atom
                        ' Only symbol atoms that name a table column are collected; UniqueList
                        ' keeps each name once.
                        If a.AtomType = AtomTypeEnum.Symbol AndAlso tbl.IsColumnSymbol(a.Symbol) Then
                            symbols.Add(a.Symbol)
                        End If

                    Case SubexpressionTypeEnum.Compound
                        Dim sxc As SubexpressionCompound = CType(sx, SubexpressionCompound)
                        FindColumnSymbolsInvoked(tbl, sxc.BaseExpression, symbols)
                        If Not sxc.ExponentExpression Is Nothing Then FindColumnSymbolsInvoked(tbl, sxc.ExponentExpression, symbols)
                        If Not sxc.DenominatorExpression Is Nothing Then FindColumnSymbolsInvoked(tbl, sxc.DenominatorExpression, symbols)

                    Case SubexpressionTypeEnum.Function
                        Dim sxf As SubexpressionFunction = CType(sx, SubexpressionFunction)
                        For Each sx1 As Subexpression In sxf.ParentheticalExpression
                            FindColumnSymbolsInvoked(tbl, sx1, symbols)
                        Next
                        If Not sxf.ExponentExpression Is Nothing Then FindColumnSymbolsInvoked(tbl, sxf.ExponentExpression, symbols)
                        If Not sxf.DenominatorExpression Is Nothing Then FindColumnSymbolsInvoked(tbl, sxf.DenominatorExpression, symbols)

                End Select
            End Sub

            ''' <summary>
            ''' Stores the table, the column range ends, the filter, the sort and the disambiguator,
            ''' builds the description, validates the filter, then evaluates unless suspended. X1 or
            ''' Y1 widen a single column into a range of adjacent columns.
            ''' </summary>
            Public Function Init(ByVal tableName As String, ByVal colNameX As String, ByVal colNameX1 As String, ByVal colNameY As String,
                                 ByVal colNameY1 As String, ByVal filterString As String, ByVal sortBy As SortByEnum,
                                 ByVal disambiguator As DisambiguatorEnum) As Boolean

                ' Both flags are cleared first so a failed validation leaves the adapter disabled.
                lHasValidData = False
                inputStringsValid = False

                lTableName = tableName
                lColumnNameX = colNameX
                lColumnNameX1 = colNameX1
                lColumnNameY = colNameY
                lColumnNameY1 = colNameY1

                ' The filter is stored even if it then fails validation, so the description and
                ' tags show it.
                lFilterExpressionString = filterString
                lSortBy = sortBy
                lDisambiguator = disambiguator

                ' Optional columns appear in the description only when given.
                lDescription = "Series type: " & AdapterType.ToString & vbLf
                lDescription &= "Table: " & tableName & vbLf
                lDescription &= "X column: " & colNameX & vbLf
                If colNameX1 <> "" Then lDescription &= "X column 1: " & colNameX1 & vbLf
                lDescription &= "Y column: " & colNameY & vbLf
                If colNameY1 <> "" Then lDescription &= "Y column 1: " & colNameY1 & vbLf
                lDescription &= "Filter: " & filterString & vbLf
                lDescription &= "Sort by: " & sortBy.ToString & vbLf
                lDescription &= "Diambiguator: " & disambiguator.ToString & vbLf

                ' On an invalid filter the stored values remain and inputStringsValid stays False.
                If filterString <> "" AndAlso Not SeriesAdapter.ValidateInputString(Me, lFilterExpressionString) Then
                    Return False
                End If

                inputStringsValid = True
                ' Suspended: only stored and validated; ResumeAutoUpdateInternal feeds the filter
                ' later.
                If IsSuspended Then Return True

                ' The filter's own change is hidden from its handler.
                ignoreEvaluationChanged = True
                lFilterExpression.InputString = filterString
                ignoreEvaluationChanged = False

                ' Init has cleared lHasValidData, so this recomputes unless the system is busy.
                UpdateData()
                Return Me.HasValidData

            End Function

            ''' <summary>
            ''' Sort order counts as appearance and is copied without re-evaluating.
            ''' </summary>
            Protected Overrides Sub MatchAppearanceInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterTableColumns = CType(source, SeriesAdapterTableColumns)
                lSortBy = sa.lSortBy
            End Sub

            ''' <summary>
            ''' Copies the full definition by re-running Init, which evaluates in this adapter's own
            ''' system.
            ''' </summary>
            Protected Overrides Sub MatchInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterTableColumns = CType(source, SeriesAdapterTableColumns)
                Init(sa.lTableName, sa.lColumnNameX, sa.lColumnNameX1, sa.lColumnNameY, sa.lColumnNameY1, sa.lFilterExpressionString,
                     sa.lSortBy, sa.lDisambiguator)
            End Sub

            Protected Friend Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As AddModeEnum)
                MyBase.New(cht, name, addMode)
                ' The setter attaches the filter's EvaluationChanged handler.
                FilterExpression = New MathExpression
            End Sub

            Private Sub IDependentOnSymbol_NotifySymbolAssignmentTypeChanged(ByVal sd As MainClassLibrary.MathExpressions.SymbolDefinition) Implements MainClassLibrary.MathExpressions.IDependentOnSymbol.NotifySymbolAssignmentTypeChanged
                ' In this case the symbol defines the  symbol table or value.  If the value changes, then this
                ' function will be called. Nothing needs to be done here until the plot is actually called for.
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            Private Sub IDependentOnSymbol_NotifySymbolEvaluationChanged(ByVal sd As MainClassLibrary.MathExpressions.SymbolDefinition, ByVal e As System.EventArgs) Implements MainClassLibrary.MathExpressions.IDependentOnSymbol.NotifySymbolEvaluationChanged
                ' In this case the symbol defines the  symbol table or value.  If the value changes, then this
                ' function will be called. Nothing needs to be done here until the plot is actually called for.
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Tags: &lt;f&gt; is the filter, &lt;t&gt; the table, and &lt;x&gt;, &lt;x1&gt;,
            ''' &lt;y&gt;, &lt;y1&gt; the column names. Only a name that is exactly &lt;f&gt;
            ''' renders as math in Auto mode; &lt;t&gt; is substituted only when an x column is set.
            ''' </summary>
            Protected Overrides Function ProcessTagsInName(ByVal nm As String) As String
                Dim ret As Boolean
                ' An exact <f> sets ret, the one case Auto renders as math.
                If FilterExpressionString <> "" AndAlso nm.Contains("<f>") Then
                    If nm = "<f>" Then
                        nm = FilterExpressionString
                        ret = True
                    Else
                        nm = nm.Replace("<f>", FilterExpressionString)
                    End If
                End If
                ' The table tag depends on the x column being set, not on the table name.
                If lColumnNameX <> "" AndAlso nm.Contains("<t>") Then
                    nm = nm.Replace("<t>", lTableName)
                End If
                ' Column tags are replaced wherever they appear in the name.
                If lColumnNameX <> "" AndAlso nm.Contains("<x>") Then
                    nm = nm.Replace("<x>", lColumnNameX)
                End If
                If lColumnNameX1 <> "" AndAlso nm.Contains("<x1>") Then
                    nm = nm.Replace("<x1>", lColumnNameX1)
                End If
                If lColumnNameY <> "" AndAlso nm.Contains("<y>") Then
                    nm = nm.Replace("<y>", lColumnNameY)
                End If

                If lColumnNameY1 <> "" AndAlso nm.Contains("<y1>") Then
                    nm = nm.Replace("<y1>", lColumnNameY1)
                End If

                ' Auto mode picks math only for an exact filter name.
                If RenderTextMode1 = RenderTextModeEnum.Auto Then
                    If ret Then
                        RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    Else
                        RenderTextMode = TextRenderer.RenderModeEnum.Default
                    End If
                Else
                    RenderTextMode = CType(RenderTextMode1, TextRenderer.RenderModeEnum)
                End If

                Return nm

            End Function

            ''' <summary>
            ''' Adds all of the selection criteria in RowCriteria to any consecutive list a tmpRowCriteria
            ''' and appends rows and any intermediate columns that are identified 
            ''' with the criteria to the return list.
            ''' </summary>
            Friend Shared Function Query(ByVal tbl As Table, ByVal criteria As SubexpressionOperand, ByRef matches As List(Of Integer), ByRef errorMessage As String) As Boolean

                ' Symbols in the criteria that refer to columns of the table are made local symbols of the
                '   criteria.  For each row, these symbols are set to the contents of the corresponding cells
                '   before the criteria are evaluated.

                Dim columns As New UniqueList(Of String)
                Dim localDefs As New Dictionary(Of Integer, SymbolDefinition) ' the local symbols, by column index
                ' Gathers the column names the criteria mention, then creates one local definition
                ' per name, keyed by column index. The criteria tree is changed in place:
                ' PropagateLocalSymbol rebinds its atoms to these definitions.
                FindColumnSymbolsInvoked(tbl, criteria, columns)

                Dim sd As SymbolDefinition
                ' One definition per distinct column name, keyed by that column's index.
                For Each s As String In columns
                    sd = New SymbolDefinition(s)
                    SeriesAdapter.PropagateLocalSymbol(sd, criteria)
                    localDefs.Add(tbl.Columns(s).Index, sd)
                Next

                Dim errMsg As String = ""
                Dim GV As New GeneralValue
                ' Starts True; an error returns False at once, and True is returned after the last
                ' row. Rows matched before an error stay in the list.
                Query = True ' tentatively
                ' Every row is tested, in row order, so matches come out sorted by row.
                For r As Integer = 0 To tbl.Rows.Count - 1
                    For Each index As Integer In localDefs.Keys
                        ' Each row overwrites the column symbols' constants before the criteria
                        ' are evaluated.
                        SymbolDefinition.SetConstant(localDefs(index), CType(tbl(r, index).Value, GeneralValue))
                    Next
                    If Not criteria.Evaluate(GV, errMsg) Then
                        errorMessage = "Criteria expression could not be evaluated: " & errMsg : Return False
                    End If

                    ' The criteria must produce a Boolean for every row.
                    If GV.ValueType <> ValueTypeEnum.Boolean Then
                        errorMessage = "Criteria expression does not evaluate to a Boolean." : Return False
                    End If

                    ' Matching rows are appended to whatever the list already held.
                    If GV.Boolean Then matches.Add(r)

                Next
            End Function

            ''' <summary>
            ''' Refills the filter, then reattaches its handler, so the refill raises no pending
            ''' mark.
            ''' </summary>
            Protected Overrides Sub ResumeAutoUpdateInternal()
                lFilterExpression.InputString = lFilterExpressionString
                If Not lFilterExpression Is Nothing Then
                    AddHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
            End Sub

            ''' <summary>
            ''' Joins the filter to the system with the current member type, or detaches it when
            ''' there is no system or the type is None, with change events ignored.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
                ignoreEvaluationChanged = True
                If xs Is Nothing OrElse Me.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
                    lFilterExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                Else
                    lFilterExpression.SetExpressionSystem(xs, Me.ExpressionSystemMemberType)
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Same rule as SetExpressionSystemInternal, applied with the new type.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
                ignoreEvaluationChanged = True
                If Me.ExpressionSystem Is Nothing OrElse tp = ExpressionSystemMemberTypeEnum.None Then
                    lFilterExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                ElseIf Not Me.ExpressionSystem Is Nothing Then
                    lFilterExpression.SetExpressionSystem(Me.ExpressionSystem, tp)
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Also drops the table and the symbol dependency; UpdateDataInternal re-establishes
            ''' them.
            ''' </summary>
            Protected Overrides Sub SuspendAutoUpdateInternal()
                lFilterExpression.InputString = ""
                If Not lFilterExpression Is Nothing Then
                    RemoveHandler lFilterExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
                ' The table reference and its handlers are cleared only when a symbol dependency
                ' exists.
                If Not lTableSymbolDef Is Nothing Then
                    If Not lTable Is Nothing Then
                        RemoveHandler Table.NameChanged, AddressOf table_NameChanged
                        RemoveHandler Table.Sorted, AddressOf table_Sorted
                        lTable = Nothing
                    End If
                    SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                    lTableSymbolDef = Nothing
                End If
                ' Suspension always leaves the data invalid, so resume recomputes.
                lHasValidData = False

            End Sub

            ''' <summary>
            ''' Follows a rename of the table so the stored name still finds it, and marks the
            ''' series pending.
            ''' </summary>
            Private Sub table_NameChanged(ByVal sender As Object, ByVal e As EventArgs)
                If Me.lTable.IsValid Then lTableName = lTable.SymbolName
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Sorting the table reorders its rows, so the recorded row indices are stale; the
            ''' series is recomputed at once.
            ''' </summary>
            Private Sub table_Sorted(ByVal sender As Object, ByVal e As EventArgs)
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
                UpdateData()
            End Sub

            ''' <summary>
            ''' Resolves the table, turns the column names into index lists (one index, or every
            ''' column between two named ends), filters rows, decides for each axis whether the data
            ''' is text, and hands off to UpdateDataNN, NT, TN or TT. With only x or only y named,
            ''' both ends of that range must name columns.
            ''' </summary>
            Protected Overrides Sub UpdateDataInternal()

                Dim dataRowsForXIsString, dataRowsForYIsString As Boolean

                ' One-pass loop; Exit Do goes to the DataUpdated notification.
                Do
                    If Not inputStringsValid Then Exit Do
                    If IsSuspended Then Exit Do

                    ' Expressions are valid. Set up Symbol and Table or confirm it has not changed.
                    If Not lTableSymbolDef Is Nothing Then
                        ' The dependency is dropped each pass and rebuilt below from the current
                        ' name.
                        SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                        lTableSymbolDef = Nothing
                    End If

                    ' The name is refreshed first so tags reflect the stored strings even if the
                    ' pass fails.
                    If nameInternal.Contains("<x>") OrElse nameInternal.Contains("<y>") Then UpdateName()

                    ' A persistent system is required, because the table is found through its
                    ' symbols.
                    If Me.ExpressionSystem Is Nothing OrElse ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.Persistent Then
                        lHasValidData = False
                        SetError(Me, "Must be a member of an expression system.")
                        Exit Do
                    End If

                    If lTableSymbolDef Is Nothing Then
                        ' A missing symbol is reported before GetSymbolDefinition is called.
                        If Not Me.ExpressionSystem.HasSymbol(lTableName) Then
                            lHasValidData = False
                            SetError(Me, "Table symbol '" & lTableName & "' not found.")
                            Exit Do
                        End If
                        ' Registering as a dependent makes changes to the table symbol call the
                        ' IDependentOnSymbol handlers.
                        lTableSymbolDef = Me.ExpressionSystem.GetSymbolDefinition(lTableName)
                        SymbolDefinition.AddDependentExpression(lTableSymbolDef, Me)
                    Else
                        Dim sd As SymbolDefinition = Me.ExpressionSystem.GetSymbolDefinition(lTableName)
                        If sd IsNot lTableSymbolDef Then
                            SymbolDefinition.RemoveDependentExpression(lTableSymbolDef, Me)
                            lTableSymbolDef = sd
                            SymbolDefinition.AddDependentExpression(lTableSymbolDef, Me)
                        End If
                    End If
                    ' The symbol must be assigned a table and must evaluate.
                    If lTableSymbolDef.AssignmentType <> SymbolAssignmentTypeEnum.Table Then
                        lHasValidData = False : SetError(Me, "The symbol '" & lTableName & "' does not refer to a table.") : Exit Do
                    ElseIf Not lTableSymbolDef.Evaluate Then
                        lHasValidData = False : SetError(Me, "Table '" & lTableName & "' not evaluated.") : Exit Do
                    Else
                        ' Rename and sort handlers move from the previous table object to the
                        ' current one.
                        If Not lTable Is Nothing Then
                            RemoveHandler Table.NameChanged, AddressOf table_NameChanged
                            RemoveHandler Table.Sorted, AddressOf table_Sorted
                        End If

                        ' The table is the symbol's assigning expression.
                        lTable = CType(lTableSymbolDef.AssigningExpression, Table)
                        If Not lTable Is Nothing Then
                            AddHandler Table.NameChanged, AddressOf table_NameChanged
                            AddHandler Table.Sorted, AddressOf table_Sorted
                        End If
                    End If

                    ' At least one of x and y must be named.
                    If lColumnNameX = "" AndAlso lColumnNameY = "" Then
                        lHasValidData = False : SetError(Me, "Blank column names.") : Exit Do
                    End If

                    ' Get columns and column index ranges.
                    Dim colX, colY As Table.Column
                    ' Left Nothing for an axis without a column; the text check below relies on
                    ' that.
                    colX = Nothing : colY = Nothing

                    ' Index lists for the x and y columns. Nothing means that axis takes its
                    ' values from column names instead of cells.
                    Dim iColsX() As Integer
                    Dim iColsY() As Integer

                    ' Y only: x values are produced from column names, so both ends of the y range
                    ' must name columns.
                    If lColumnNameX = "" Then
                        If Not lTable.IsColumnName(lColumnNameY) Then
                            lHasValidData = False : SetError(Me, "The symbol for the y-data '" & lColumnNameY & "' does not refer to a column.") : Exit Do
                        ElseIf Not lTable.IsColumnName(lColumnNameY1) Then
                            lHasValidData = False : SetError(Me, "The symbol for the second y-data column '" & lColumnNameY1 & "' does not refer to a column.") : Exit Do
                        Else ' Set up columns and index ranges
                            colY = lTable.Columns(lColumnNameY)
                            Dim colY1 As Table.Column = lTable.Columns(lColumnNameY1)
                            Dim index As Integer
                            ' The range covers every column between the two ends inclusive, in
                            ' either order; Y at index 5 and Y1 at index 2 give columns 2, 3, 4
                            ' and 5.
                            If colY.Index > colY1.Index Then
                                ReDim iColsY(colY.Index - colY1.Index)
                                index = 0
                                For i = colY1.Index To colY.Index
                                    iColsY(index) = i : index += 1
                                Next
                            Else
                                ReDim iColsY(colY1.Index - colY.Index)
                                index = 0
                                For i = colY.Index To colY1.Index
                                    iColsY(index) = i : index += 1
                                Next
                            End If
                            iColsX = Nothing
                        End If
                    ElseIf lColumnNameY = "" Then
                        ' X only: y values become column names, so both ends of the x range must
                        ' exist.
                        If Not lTable.IsColumnName(lColumnNameX) Then
                            lHasValidData = False : SetError(Me, "The symbol for the x-data '" & lColumnNameX & "' does not refer to a column.") : Exit Do
                        ElseIf Not lTable.IsColumnName(lColumnNameX1) Then
                            lHasValidData = False : SetError(Me, "The symbol for the second x-data column '" & lColumnNameX1 & "' does not refer to a column.") : Exit Do
                        Else ' Set up columns and index ranges
                            colX = lTable.Columns(lColumnNameX)
                            Dim colX1 As Table.Column = lTable.Columns(lColumnNameX1)
                            Dim index As Integer
                            If colX.Index > colX1.Index Then
                                ReDim iColsX(colX.Index - colX1.Index)
                                index = 0
                                For i = colX1.Index To colX.Index
                                    iColsX(index) = i : index += 1
                                Next
                            Else
                                ReDim iColsX(colX1.Index - colX.Index)
                                index = 0
                                For i = colX.Index To colX1.Index
                                    iColsX(index) = i : index += 1
                                Next
                            End If
                            iColsY = Nothing
                        End If
                    Else ' All four columns
                        ' Both axes named: the optional ends are checked only when given.
                        If Not lTable.IsColumnName(lColumnNameX) Then
                            lHasValidData = False : SetError(Me, "The symbol for the x-data '" & lColumnNameX & "' does not refer to a column.") : Exit Do
                        ElseIf lColumnNameX1 <> "" AndAlso Not lTable.IsColumnName(lColumnNameX1) Then
                            lHasValidData = False : SetError(Me, "The symbol for the second x-data column '" & lColumnNameX1 & "' does not refer to a column.") : Exit Do
                        ElseIf Not lTable.IsColumnName(lColumnNameY) Then
                            lHasValidData = False : SetError(Me, "The symbol for the y-data '" & lColumnNameY & "' does not refer to a column.") : Exit Do
                        ElseIf lColumnNameY1 <> "" AndAlso Not lTable.IsColumnName(lColumnNameY1) Then
                            lHasValidData = False : SetError(Me, "The symbol for the second y-data column '" & lColumnNameY1 & "' does not refer to a column.") : Exit Do
                        Else  ' Set up columns and index ranges
                            ' Both main columns exist, as checked above.
                            colX = lTable.Columns(lColumnNameX)
                            colY = lTable.Columns(lColumnNameY)
                            Dim aindexX(), aindexY() As Integer
                            Dim index As Integer
                            ' At most one axis widens into a range; X1 takes precedence when both
                            ' X1 and Y1 are set, and Y1 is then ignored.
                            If lColumnNameX1 <> "" Then
                                Dim colX1 As Table.Column = lTable.Columns(lColumnNameX1)
                                If colX.Index > colX1.Index Then
                                    ReDim iColsX(colX.Index - colX1.Index)
                                    index = 0
                                    For i = colX1.Index To colX.Index
                                        iColsX(index) = i : index += 1
                                    Next
                                Else
                                    ReDim iColsX(colX1.Index - colX.Index)
                                    index = 0
                                    For i = colX.Index To colX1.Index
                                        iColsX(index) = i : index += 1
                                    Next
                                End If
                                ' The y axis is a single column alongside the x range.
                                ReDim aindexY(0) : aindexY(0) = colY.Index : iColsY = aindexY
                            ElseIf lColumnNameY1 <> "" Then
                                ' Y range with a single x column.
                                Dim colY1 As Table.Column = lTable.Columns(lColumnNameY1)
                                If colY.Index > colY1.Index Then
                                    ReDim iColsY(colY.Index - colY1.Index)
                                    index = 0
                                    For i = colY1.Index To colY.Index
                                        iColsY(index) = i : index += 1
                                    Next
                                Else
                                    ReDim iColsY(colY1.Index - colY.Index)
                                    index = 0
                                    For i = colY.Index To colY1.Index
                                        iColsY(index) = i : index += 1
                                    Next
                                End If
                                ' A single x column beside the y range.
                                ReDim aindexX(0) : aindexX(0) = colX.Index : iColsX = aindexX
                            Else
                                ' Neither range end given: one x column and one y column.
                                ReDim aindexX(0) : aindexX(0) = colX.Index : iColsX = aindexX
                                ReDim aindexY(0) : aindexY(0) = colY.Index : iColsY = aindexY
                            End If
                        End If
                    End If

                    '   ------------------------------------------------------------------------------
                    ' Set up column and row indices (not caring whether X is date or string - all are allowed sources)
                    tableRowIndices.Clear()
                    ' The row indices are cleared first so the fill methods record rows in point
                    ' order.
                    Dim matches As New List(Of Integer)
                    ' With no filter every row matches; an empty table then gives no matches
                    ' without an error here.
                    If FilterExpressionString = "" Then
                        For r As Integer = 0 To lTable.RowCount - 1
                            matches.Add(r) ' Return all rows
                        Next
                    Else
                        Dim errMsg As String = ""
                        ' Query fills matches in row order using the filter's main subexpression.
                        If Not Query(Me.lTable, Me.lFilterExpression.subexpressionMain, matches, errMsg) Then
                            lHasValidData = False
                            SetError(Me, "Filter criteria could not be evaluated: " & errMsg) : Exit Do
                        End If
                        ' Zero matches is an error only when a filter is set.
                        If matches.Count = 0 Then
                            lHasValidData = False : SetError(Me, "Filter criteria resulted in no matches.") : Exit Do
                        End If
                    End If

                    '   --------------------------------------------------------------------------------

                    ' Determine whether the table columns hold text or numeric data.
                    '
                    Dim indX, indY As Integer
                    ' The text or number choice is made once from the first matched row where both
                    ' cells are non-blank: a text column descriptor or a text cell value makes
                    ' that axis text. If no such row exists both flags stay False and the numeric
                    ' path runs.
                    If Not colX Is Nothing AndAlso Not colY Is Nothing Then ' both columns are defined for a combined x,y coordinate
                        indX = colX.Index : indY = colY.Index
                        ' Only the main x and y columns are inspected, not the other columns of a
                        ' range.
                        For ir As Integer = 0 To matches.Count - 1 ' Pick the first row with non-blank data in both cells
                            If Not lTable(matches(ir), indX).IsBlank AndAlso Not lTable(matches(ir), indY).IsBlank Then
                                dataRowsForXIsString = (colX.Descriptor = Table.Column.DescriptorEnum.Text) OrElse (lTable(matches(ir), indX).Value.ValueType = ValueTypeEnum.Text)
                                dataRowsForYIsString = (colY.Descriptor = Table.Column.DescriptorEnum.Text) OrElse (lTable(matches(ir), indY).Value.ValueType = ValueTypeEnum.Text)
                                Exit For
                            End If
                        Next
                    ElseIf colX Is Nothing Then ' Only y has a column
                        ' With no x column, x comes from column names, so it is text.
                        dataRowsForXIsString = True ' By default, let it be a string and go with what it says.
                        indY = colY.Index
                        For ir As Integer = 0 To matches.Count - 1 ' Pick the first row with non-blank data
                            If Not lTable(matches(ir), indY).IsBlank Then
                                dataRowsForYIsString = (colY.Descriptor = Table.Column.DescriptorEnum.Text) OrElse (lTable(matches(ir), indY).Value.ValueType = ValueTypeEnum.Text)
                                Exit For
                            End If
                        Next
                    ElseIf colY Is Nothing Then ' Only x has a column
                        ' With no y column, y comes from column names, so it is text.
                        dataRowsForYIsString = True
                        indX = colX.Index
                        For ir As Integer = 0 To matches.Count - 1 ' Pick the first row with non-blank data
                            If Not lTable(matches(ir), indX).IsBlank Then
                                dataRowsForXIsString = (colX.Descriptor = Table.Column.DescriptorEnum.Text) OrElse (lTable(matches(ir), indX).Value.ValueType = ValueTypeEnum.Text)
                                Exit For
                            End If
                        Next

                    End If

                    ' Dispatch: text x with text y, text x with numeric y, both numeric, or
                    ' numeric x with text y.
                    If dataRowsForXIsString AndAlso dataRowsForYIsString Then
                        UpdateDataTT(Me.lTable, iColsX, iColsY, matches)
                    ElseIf dataRowsForXIsString Then
                        ' Text x with numeric y; also the path used when only y columns are named.
                        UpdateDataTN(Me.lTable, iColsX, iColsY, matches)
                    ElseIf Not dataRowsForXIsString AndAlso Not dataRowsForYIsString Then ' both are numeric, so sort by whatever sort, if any, is selected.
                        ' Both numeric: converted, sorted and merged as configured.
                        UpdateDataNN(Me.lTable, iColsX, iColsY, matches)
                    ElseIf Not dataRowsForXIsString Then ' only x is numeric
                        ' Numeric x with text y; also the path used when only x columns are named.
                        If dataRowsForYIsString Then
                            UpdateDataNT(Me.lTable, iColsX, iColsY, matches)
                        End If
                    End If

                    ' The name is refreshed with the current column and filter text.
                    UpdateName()

                    If lHasValidData Then
                        ClearError(Me)
                        lHasValidData = True
                    End If
                Loop While False

                ' Raised on every pass, success or failure.
                OnDataUpdated(New EventArgs())

            End Sub

            ''' <summary>
            ''' Each matched row crossed with every x column and every y column gives one candidate
            ''' point. Blank cells are skipped, non-numeric values are skipped with the last such
            ''' message kept, and a unit mismatch stops the series. The lists are then sorted
            ''' together if a sort is set, and equal sort keys are merged.
            ''' </summary>
            Private Sub UpdateDataNN(ByVal tbl As Table, ByVal jXs() As Integer, ByVal jYs() As Integer, ByVal matches As List(Of Integer))

                '   both x and y are data adapted as double-type data
                '   No need to test whether filter criteria are met, as this has already been done.

                Dim factorX As Double = Me.Chart.ConstantX, factorY As Double = Me.Chart.ConstantY
                ' The two lists and tableRowIndices grow together, one entry per point.
                Dim lstX As New List(Of Double), lstY As New List(Of Double) ' Types to parse to and plot
                Dim vX, vY As GeneralValue, errMessage As String = "", x, y As Double
                ' Chart units are the defaults; each stays Nothing until the first value that
                ' carries units.
                Dim uX As Units = Me.Chart.UnitsX, uY As Units = Me.Chart.UnitsY

                ' A row with n x columns and one y column contributes up to n points, each
                ' recorded with the same row index.
                For Each i As Integer In matches
                    For Each jX As Integer In jXs
                        For Each jY As Integer In jYs
                            ' A blank in either cell drops that pair only.
                            If tbl(i, jX).IsBlank OrElse tbl(i, jY).IsBlank Then Continue For

                            ' Both cells are read before any type check.
                            vX = tbl(i, jX).Value
                            vY = tbl(i, jY).Value
                            ' A date x skips unit conversion and the divisor.
                            If vX.ValueType = ValueTypeEnum.Date Then
                                lstX.Add(vX.Date.ToFileTime)
                                tableRowIndices.Add(i)
                            Else
                                ' A non-numeric x or y skips the pair; its message is reported
                                ' only if no point is plotted at all.
                                If vX.ValueType <> ValueTypeEnum.Number Then
                                    errMessage = "X value is of type '" & vX.ValueType.ToString & "' which is not numeric."
                                    Continue For
                                End If
                                If vY.ValueType <> ValueTypeEnum.Number Then
                                    errMessage = "Y value is of type '" & vY.ValueType.ToString & "' which is not numeric."
                                    Continue For
                                End If
                                ' The first units seen become the target when the chart has none,
                                ' so later values must convert to them.
                                If uX Is Nothing AndAlso Not vX.Units Is Nothing Then
                                    uX = vX.Units
                                End If
                                If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                    uY = vY.Units
                                End If

                                ' Converted into the axis units, then divided by the x divisor.
                                If Units.TryConvert(vX.Number, vX.Units, uX, x) Then
                                    lstX.Add(x / factorX)
                                    tableRowIndices.Add(i)
                                Else
                                    ' Any unit mismatch stops the whole series with an error.
                                    lHasValidData = False
                                    SetError(Me, "X value has units that are inconsistent with the chart X-axis units.")
                                    Return
                                End If
                            End If

                            ' y is converted into the y units and divided by the y divisor.
                            If Units.TryConvert(vY.Number, vY.Units, uY, y) Then
                                lstY.Add(y / factorY)
                            Else
                                lHasValidData = False
                                SetError(Me, "Y value has units that are inconsistent with the chart Y-axis units.")
                                Return
                            End If
                        Next
                    Next
                Next

                ' Nothing plotted: the last skip message, if any, becomes the error.
                If lstX.Count = 0 Then
                    If errMessage <> "" Then
                        SetError(Me, errMessage)
                    End If
                    lHasValidData = False
                    Return
                End If

                ' Sorting is optional; merging happens only after a sort.
                If lSortBy <> SortByEnum.None Then

                    Select Case lSortBy
                        Case SortByEnum.AscendingX
                            ' x is the sort key; y and the row indices are passed along to be
                            ' reordered with it.
                            lstX.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Ascending),
                                             lstY, tableRowIndices)
                        Case SortByEnum.AscendingY
                            lstY.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Ascending),
                                             lstX, tableRowIndices)
                        Case SortByEnum.DescendingX
                            lstX.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Descending),
                                             lstY, tableRowIndices)
                        Case SortByEnum.DescendingY
                            lstY.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Descending),
                                             lstX, tableRowIndices)
                    End Select

                    ' All keeps duplicates; any other disambiguator merges the runs the sort made
                    ' adjacent.
                    If lDisambiguator <> DisambiguatorEnum.All Then
                        Dim lstToContract, lstToCombine As List(Of Double)
                        lstToContract = Nothing
                        lstToCombine = Nothing
                        ' The sorted list is the one scanned for runs, and the other list is the
                        ' one whose values are merged.
                        Select Case lSortBy
                            Case SortByEnum.AscendingX, SortByEnum.DescendingX
                                lstToContract = lstY
                                lstToCombine = lstX
                            Case SortByEnum.AscendingY, SortByEnum.DescendingY
                                lstToContract = lstX
                                lstToCombine = lstY
                        End Select
                        ' By position, the sorted list lands in Disambiguate's lstContract
                        ' parameter and the other list in lstCombine. After AscendingX with x [1,
                        ' 1, 2], y [4, 6, 5] and Avg, the points become (1, 5) and (2, 5).
                        Disambiguate(lDisambiguator, lstToContract,
                                      lstToCombine, tableRowIndices)
                    End If
                End If

                If Not lHasValidData Then
                    ClearError(Me)
                    lHasValidData = True
                End If

                SetPoints(lstX.ToArray, lstY.ToArray)

            End Sub

            ''' <summary>
            ''' Numeric x with text y. Refused when the chart's y axis has units. Without y columns,
            ''' each point's label is the name of the x column it came from, so each x column forms
            ''' its own category.
            ''' </summary>
            Private Sub UpdateDataNT(ByVal tbl As Table, ByVal jXs() As Integer, ByVal jYs() As Integer, ByVal matches As List(Of Integer))
                ' Here, x is numeric, but y strings.
                '
                If Me.Chart.UnitsY IsNot Nothing Then
                    ' A text axis cannot carry units.
                    lHasValidData = False
                    SetError(Me, "The chart Y-axis has units, but the plot data is not numeric.")
                    Return
                End If

                ' Only the x divisor applies; text values are not scaled.
                Dim factorX As Double = Me.Chart.ConstantX
                Dim lstX As New List(Of Double), lstY As New List(Of String) ' Types to parse to and plot
                Dim vX As GeneralValue, vY As GeneralValue, errMessage As String = "", x As Double
                Dim uX As Units = Me.Chart.UnitsX
                Dim jY As Integer
                ' No y columns: labels come from x column names.
                If jYs Is Nothing Then
                    For Each i As Integer In matches
                        For Each jX As Integer In jXs
                            If tbl(i, jX).IsBlank Then Continue For
                            vX = tbl(i, jX).Value
                            ' A date x is stored as its file time.
                            If vX.ValueType = ValueTypeEnum.Date Then
                                lstX.Add(vX.Date.ToFileTime) : tableRowIndices.Add(i)
                            Else
                                If vX.ValueType <> ValueTypeEnum.Number Then
                                    errMessage = "X value is of type '" & vX.ValueType.ToString & "' which is not numeric." : Continue For
                                End If
                                If uX Is Nothing AndAlso Not vX.Units Is Nothing Then
                                    uX = vX.Units
                                End If

                                If Units.TryConvert(vX.Number, vX.Units, uX, x) Then
                                    lstX.Add(x / factorX) : tableRowIndices.Add(i)
                                Else
                                    lHasValidData = False
                                    SetError(Me, "X value has units that are inconsistent with the chart X-axis units.")
                                    Return
                                End If
                            End If

                            ' The y label is the x column's registry name.
                            lstY.Add(tbl.Columns(jX).RegistryName)
                        Next
                    Next

                Else
                    ' a clone of above procedure, but with lstY containing values directly from the table,
                    '   so that numbers may be interpreted as a string with the label showing in the name field.
                    For Each i As Integer In matches
                        ' With y columns, labels come from the y cells.
                        For Each jX As Integer In jXs
                            For Each jY In jYs
                                ' A blank in either cell drops that pair.
                                If tbl(i, jX).IsBlank OrElse tbl(i, jY).IsBlank Then Continue For
                                vX = tbl(i, jX).Value ' x and y are types there
                                vY = tbl(i, jY).Value
                                If vX.ValueType = ValueTypeEnum.Date Then
                                    lstX.Add(vX.Date.ToFileTime) : tableRowIndices.Add(i)
                                Else
                                    If vX.ValueType <> ValueTypeEnum.Number Then
                                        errMessage = "X value is of type '" & vX.ValueType.ToString & "' which is not numeric." : Continue For
                                    End If
                                    If uX Is Nothing AndAlso Not vX.Units Is Nothing Then
                                        uX = vX.Units
                                    End If

                                    If Units.TryConvert(vX.Number, vX.Units, uX, x) Then
                                        lstX.Add(x / factorX) : tableRowIndices.Add(i)
                                    Else
                                        lHasValidData = False
                                        SetError(Me, "X value has units that are inconsistent with the chart X-axis units.")
                                        Return
                                    End If
                                End If

                                ' The y label is the cell's text form, so numbers can serve as
                                ' category labels.
                                lstY.Add(vY.ToString)
                            Next
                        Next
                    Next

                End If

                ' Nothing plotted: the last skip message, if any, becomes the error.
                If lstX.Count = 0 Then
                    If errMessage <> "" Then
                        SetError(Me, errMessage)
                    End If
                    lHasValidData = False
                    Return
                End If

                ' x sorts numerically, y sorts alphanumerically.
                If lSortBy <> SortByEnum.None Then

                    Select Case lSortBy
                        Case SortByEnum.AscendingX
                            lstX.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Ascending),
                                             lstY, tableRowIndices)
                        Case SortByEnum.AscendingY
                            ' The comparer is built with Ascending and its Direction is then set
                            ' explicitly.
                            Dim comp As New AlphaNumericComparer(lstY, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Ascending
                            lstY.SortStacked(comp, lstX, tableRowIndices)
                        Case SortByEnum.DescendingX
                            lstX.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Descending),
                                             lstY, tableRowIndices)
                        Case SortByEnum.DescendingY
                            Dim comp As New AlphaNumericComparer(lstY, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Descending
                            lstY.SortStacked(comp,
                                             lstX, tableRowIndices)
                    End Select

                    ' Only a sort on the text axis merges anything here.
                    If lDisambiguator <> DisambiguatorEnum.All Then
                        Dim lstToContract As List(Of Double), lstToCombine As List(Of String)
                        lstToContract = Nothing
                        lstToCombine = Nothing
                        Select Case lSortBy
                            ' Runs of equal y labels collapse and their x values are merged by the
                            ' disambiguator.
                            Case SortByEnum.AscendingY, SortByEnum.DescendingY
                                lstToContract = lstX
                                lstToCombine = lstY
                                Disambiguate(lDisambiguator, lstToContract,
                                              lstToCombine, tableRowIndices)
                        End Select
                    End If

                End If

                ' Reached only with at least one point.
                If Not lHasValidData Then
                    ClearError(Me)
                    lHasValidData = True
                End If

                ' Text y values are passed to SetPoints as strings.
                SetPoints(lstX.ToArray, lstY.ToArray)

            End Sub

            ''' <summary>
            ''' Text x with numeric y. Refused when the chart's x axis has units. Without x columns,
            ''' each point's x label is the name of the y column it came from.
            ''' </summary>
            Private Sub UpdateDataTN(ByVal tbl As Table, ByVal jXs() As Integer, ByVal jYs() As Integer, ByVal matches As List(Of Integer))
                ' Here, x is strings, but y is numeric.
                '
                If Me.Chart.UnitsX IsNot Nothing Then
                    ' A text axis cannot carry units.
                    lHasValidData = False
                    SetError(Me, "The chart X-axis has units, but the plot data is not numeric.")
                    Return
                End If

                ' Only the y divisor applies.
                Dim factorY As Double = Me.Chart.ConstantY
                Dim lstX As New List(Of String), lstY As New List(Of Double) ' Types to parse to and plot
                Dim vX As GeneralValue, vY As GeneralValue, errMessage As String = "", y As Double
                Dim uY As Units = Me.Chart.UnitsY
                Dim jX As Integer

                ' No x columns: labels come from y column names.
                If jXs Is Nothing Then
                    For Each i As Integer In matches
                        For Each jY As Integer In jYs
                            If tbl(i, jY).IsBlank Then Continue For

                            vY = tbl(i, jY).Value
                            ' A non-numeric y skips the cell; its message is used only if no point
                            ' is plotted.
                            If vY.ValueType <> ValueTypeEnum.Number Then
                                errMessage = "Y value is of type '" & vY.ValueType.ToString & "' which is not numeric."
                            Else
                                ' The x label is the y column's registry name, recorded together
                                ' with the row.
                                lstX.Add(tbl.Columns(jY).RegistryName)
                                tableRowIndices.Add(i)
                                ' Now for the y values
                                ' Convert to units used in chart for y-axis, factor out the constant,
                                '   then add the nominal value to the list to plot
                                If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                    uY = vY.Units
                                End If

                                ' Converted into the y units and divided by the y divisor.
                                If Units.TryConvert(vY.Number, vY.Units, uY, y) Then
                                    lstY.Add(y / factorY)
                                Else
                                    lHasValidData = False
                                    SetError(Me, "Y value has units that are inconsistent with the chart Y-axis units.")
                                    Return
                                End If
                            End If
                        Next
                    Next

                Else ' This is used for x and y
                    ' With x columns, labels come from the x cells' text.
                    For Each i As Integer In matches
                        For Each jX In jXs
                            For Each jY As Integer In jYs
                                If tbl(i, jX).IsBlank OrElse tbl(i, jY).IsBlank Then Continue For

                                ' The x cell is used through its text form whatever its value
                                ' type.
                                vX = tbl(i, jX).Value ' it is assumed to be text
                                vY = tbl(i, jY).Value

                                If vY.ValueType <> ValueTypeEnum.Number Then
                                    errMessage = "Y value is of type '" & vY.ValueType.ToString & "' which is not numeric."
                                Else

                                    ' The label and the row index are added before y is converted;
                                    ' a unit mismatch then ends the series.
                                    lstX.Add(vX.ToString)
                                    tableRowIndices.Add(i)

                                    ' Now for the y values
                                    '  Convert to units used in chart for y-axis, factor out the constant,
                                    '   then add the nominal value to the list to plot
                                    If uY Is Nothing AndAlso Not vY.Units Is Nothing Then
                                        uY = vY.Units
                                    End If

                                    If Units.TryConvert(vY.Number, vY.Units, uY, y) Then
                                        lstY.Add(y / factorY)
                                    Else
                                        lHasValidData = False
                                        SetError(Me, "Y value has units that are inconsistent with the chart Y-axis units.")
                                        Return
                                    End If
                                End If

                            Next
                        Next
                    Next
                End If

                ' Nothing plotted: the last skip message, if any, becomes the error.
                If lstX.Count = 0 Then
                    If errMessage <> "" Then
                        SetError(Me, errMessage)
                    End If
                    lHasValidData = False
                    Return
                End If

                ' x sorts alphanumerically, y sorts numerically.
                If lSortBy <> SortByEnum.None Then

                    Select Case lSortBy
                        Case SortByEnum.AscendingX
                            ' The comparer is built with Ascending and its Direction is then set
                            ' explicitly.
                            Dim comp As New AlphaNumericComparer(lstX, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Ascending
                            lstX.SortStacked(comp, lstY, tableRowIndices)
                        Case SortByEnum.AscendingY
                            lstY.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Ascending),
                                             lstX, tableRowIndices)
                        Case SortByEnum.DescendingX
                            Dim comp As New AlphaNumericComparer(lstX, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Descending
                            lstX.SortStacked(comp, lstY, tableRowIndices)
                        Case SortByEnum.DescendingY
                            lstY.SortStacked(New DoubleComparer(System.ComponentModel.ListSortDirection.Descending),
                                             lstX, tableRowIndices)
                    End Select

                    ' Only a sort on the text axis merges here.
                    If lDisambiguator <> DisambiguatorEnum.All Then
                        Dim lstToContract As List(Of Double), lstToCombine As List(Of String)
                        lstToContract = Nothing
                        lstToCombine = Nothing
                        Select Case lSortBy
                            ' Runs of equal x labels collapse and their y values are merged by the
                            ' disambiguator.
                            Case SortByEnum.AscendingX, SortByEnum.DescendingX
                                lstToContract = lstY
                                lstToCombine = lstX
                                Disambiguate(lDisambiguator, lstToContract,
                                              lstToCombine, tableRowIndices)
                        End Select
                    End If

                End If

                ' Reached only with at least one point.
                If Not lHasValidData Then
                    ClearError(Me)
                    lHasValidData = True
                End If

                ' Text x values are passed to SetPoints as strings.
                SetPoints(lstX.ToArray, lstY.ToArray)

            End Sub

            ' Both are string types and nothing to sort numerical order.  Use alphanumerical order if sorting is specified.

            Private Sub UpdateDataTT(ByVal tbl As Table, ByVal jXs() As Integer, ByVal jYs() As Integer, ByVal matches As List(Of Integer))
                ' Both axes text: refused when either axis has units. Points are string pairs,
                ' sorted alphanumerically if requested, without merging.
                If Me.Chart.UnitsX IsNot Nothing Then
                    SetError(Me, "The chart X-axis has units, but the plot data is not numeric.")
                    Return
                End If

                ' Same rule for the y axis.
                If Me.Chart.UnitsY IsNot Nothing Then
                    SetError(Me, "The chart Y-axis has units, but the plot data is not numeric.")
                    Return
                End If


                ' Every candidate becomes a point; text needs no conversion.
                Dim lstX As New List(Of String), lstY As New List(Of String) ' Types to parse to and plot
                Dim vX As GeneralValue, vY As GeneralValue
                ' Loop variables declared once and reused by the loops below.
                Dim jX, jY As Integer

                ' Set up columns and index ranges
                If jXs Is Nothing Then

                    ' No x columns: the x label is the y column's name and y is the cell text.
                    For Each i As Integer In matches
                        For Each jY In jYs
                            If tbl(i, jY).IsBlank Then Continue For
                            vX = tbl(i, jX).Value ' it is assumed to be text
                            vY = tbl(i, jY).Value
                            ' Column name as x, cell text as y.
                            lstX.Add(tbl.Columns(jY).RegistryName)
                            lstY.Add(vY.ToString)
                            tableRowIndices.Add(i)
                        Next
                    Next
                ElseIf jYs Is Nothing Then
                    ' No y columns: x is the cell text and the y label is the x column's name.
                    For Each i As Integer In matches
                        For Each jX In jXs
                            If tbl(i, jX).IsBlank Then Continue For
                            vX = tbl(i, jX).Value ' it is assumed to be text
                            vY = tbl(i, jY).Value
                            lstX.Add(vX.ToString)
                            ' The x column's name becomes the y label.
                            lstY.Add(tbl.Columns(jX).RegistryName)
                            tableRowIndices.Add(i)
                        Next
                    Next
                Else ' This is used for x and y

                    ' Both axes have columns: every non-blank pair of cells gives a point.
                    For Each i As Integer In matches
                        For Each jX In jXs
                            For Each jY In jYs
                                If tbl(i, jX).IsBlank OrElse tbl(i, jY).IsBlank Then Continue For
                                vX = tbl(i, jX).Value ' it is assumed to be text
                                vY = tbl(i, jY).Value
                                lstX.Add(vX.ToString)
                                lstY.Add(vY.ToString)
                                tableRowIndices.Add(i)
                            Next
                        Next
                    Next
                End If

                ' Alphanumeric sort on the chosen axis; there is no disambiguation for text with
                ' text.
                If lSortBy <> SortByEnum.None Then

                    Select Case lSortBy
                        Case SortByEnum.AscendingX
                            ' The comparer is built with Ascending and its Direction is then set
                            ' explicitly.
                            Dim comp As New AlphaNumericComparer(lstX, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Ascending
                            lstX.SortStacked(comp, lstY, tableRowIndices)
                        Case SortByEnum.AscendingY
                            Dim comp As New AlphaNumericComparer(lstY, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Ascending
                            lstY.SortStacked(comp, lstX, tableRowIndices)
                        Case SortByEnum.DescendingX
                            Dim comp As New AlphaNumericComparer(lstX, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Descending
                            lstX.SortStacked(comp, lstY, tableRowIndices)
                        Case SortByEnum.DescendingY
                            Dim comp As New AlphaNumericComparer(lstY, System.ComponentModel.ListSortDirection.Ascending, True)
                            comp.Direction = System.ComponentModel.ListSortDirection.Descending
                            lstY.SortStacked(comp, lstX, tableRowIndices)
                    End Select

                End If

                ' The flag is set even when no points were produced.
                If Not lHasValidData Then
                    ClearError(Me)
                    lHasValidData = True
                End If

                ' Both axes are passed to SetPoints as strings.
                SetPoints(lstX.ToArray, lstY.ToArray)

            End Sub

            ''' <summary>
            ''' Orders doubles in the chosen direction for the stacked sorts above.
            ''' </summary>
            Private Class DoubleComparer
                Implements IComparer(Of Double)
                Private direction As System.ComponentModel.ListSortDirection

                ''' <summary>
                ''' Descending swaps the operands instead of negating the result.
                ''' </summary>
                Public Function Compare(x As Double, y As Double) As Integer Implements IComparer(Of Double).Compare
                    If direction = System.ComponentModel.ListSortDirection.Ascending Then
                        Return x.CompareTo(y)
                    Else
                        Return y.CompareTo(x)
                    End If
                End Function

                Public Sub New(ByVal direction As System.ComponentModel.ListSortDirection)
                    Me.direction = direction
                End Sub

            End Class

        End Class
#End Region ' SeriesAdapterTableColumns

#Region " Vectors "

        ''' <summary>
        ''' Plots values produced directly by expressions: either one expression yielding an array
        ''' of (x, y) pairs, or separate x and y expressions that are both scalars or both arrays of
        ''' the same shape, paired element by element.
        ''' </summary>
        Public Class SeriesAdapterVectors
            Inherits SeriesAdapter

            ''' <summary>
            ''' Built by Init from the requested strings; it notes pair mode when y is blank.
            ''' </summary>
            Private lDescription As String
            ''' <summary>
            ''' Set while this adapter changes its own expressions, so the change does not mark data
            ''' pending.
            ''' </summary>
            Private ignoreEvaluationChanged As Boolean
            ''' <summary>
            ''' Set by Init after validation; UpdateDataInternal does nothing until it is True.
            ''' </summary>
            Private inputStringsValid As Boolean
            ''' <summary>
            ''' Receives EvaluationChanged through its property setter.
            ''' </summary>
            Private lxExpression As MathExpression
            Private lxExpressionString As String
            Private lyExpression As MathExpression
            Private lyExpressionString As String
            Private lXYPairs As Boolean ' True if the x expression yields xy pairs

            Public Overrides ReadOnly Property AdapterType() As SeriesAdapterTypeEnum
                Get
                    Return SeriesAdapterTypeEnum.Vectors
                End Get
            End Property

            Public Overrides ReadOnly Property Description() As String
                Get
                    Return lDescription
                End Get
            End Property

            ''' <summary>
            ''' The setter attaches and detaches EvaluationChanged as the expression changes.
            ''' </summary>
            Protected Property xExpression() As MathExpression
                Get
                    xExpression = lxExpression
                End Get
                Set(ByVal Value As MathExpression)
                    ' The handler follows the expression: removed from the old one, attached to
                    ' the new one.
                    If Not lxExpression Is Nothing Then
                        RemoveHandler lxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                    lxExpression = Value
                    If Not lxExpression Is Nothing Then
                        AddHandler lxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                End Set
            End Property

            Public ReadOnly Property xExpressionString() As String
                Get
                    xExpressionString = lxExpressionString
                End Get
            End Property

            Public ReadOnly Property XYPairs() As Boolean
                Get
                    Return lXYPairs
                End Get
            End Property

            Protected Property yExpression() As MathExpression
                Get
                    yExpression = lyExpression
                End Get
                Set(ByVal Value As MathExpression)
                    If Not lyExpression Is Nothing Then
                        RemoveHandler lyExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                    lyExpression = Value
                    If Not lyExpression Is Nothing Then
                        AddHandler lyExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                    End If
                End Set
            End Property

            Public ReadOnly Property yExpressionString() As String
                Get
                    yExpressionString = lyExpressionString
                End Get
            End Property

            ''' <summary>
            ''' Detaches both handlers and empties both inputs.
            ''' </summary>
            Protected Overrides Sub DisposeInternal()
                RemoveHandler lxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                RemoveHandler lyExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                ' Emptying happens after the handlers are removed, so it marks nothing pending.
                lxExpression.InputString = ""
                lxExpression.InputString = Nothing
                lyExpression.InputString = ""
                lyExpression.InputString = Nothing
            End Sub

            ''' <summary>
            ''' Marks the series pending when either expression re-evaluates; recomputation waits
            ''' for the next UpdateData.
            ''' </summary>
            Private Sub Expression_EvaluationChanged(ByVal sender As Object, ByVal e As EventArgs)
                If ignoreEvaluationChanged Then Return
                If Not lHasValidData Then Return
                lHasValidData = False
                SetError(Me, "Pending evaluation...")
            End Sub

            ''' <summary>
            ''' Stores and validates the strings, then feeds and evaluates unless suspended. A blank
            ''' y string switches to pair mode, where the x expression alone supplies both
            ''' coordinates.
            ''' </summary>
            Public Function Init(ByVal xString As String, ByVal yString As String) As Boolean

                ' Both flags are cleared first so a failed validation leaves the adapter disabled.
                lHasValidData = False
                inputStringsValid = False

                lxExpressionString = xString
                lyExpressionString = yString

                lDescription = "Series type: " & AdapterType.ToString & vbLf
                lDescription &= "X expression: " & xString & vbLf
                ' Pair mode is decided here from the y string alone.
                lXYPairs = yString = ""
                If lXYPairs Then
                    lDescription &= "Expects X expression to yield x, y pairs" & vbLf
                Else
                    lDescription &= "Y expression: " & yString & vbLf
                End If

                ' x is always validated; an invalid x leaves the adapter disabled.
                If Not SeriesAdapter.ValidateInputString(Me, lxExpressionString) Then
                    lHasValidData = False
                    Return False
                ElseIf yString <> "" AndAlso Not SeriesAdapter.ValidateInputString(Me, lyExpressionString) Then
                    lHasValidData = False
                    Return False
                End If

                inputStringsValid = True
                ' Suspended: only stored and validated; ResumeAutoUpdateInternal feeds the
                ' expressions later.
                If IsSuspended Then Return True

                ' The adapter's own input changes are hidden from its handler.
                ignoreEvaluationChanged = True
                lxExpression.InputString = xString
                lyExpression.InputString = yString
                ignoreEvaluationChanged = False
                ' Init has cleared lHasValidData, so this recomputes unless the system is busy.
                UpdateData()
                Return Me.HasValidData

            End Function

            ''' <summary>
            ''' Copies the definition by re-running Init with the source's strings.
            ''' </summary>
            Protected Overrides Sub MatchInternal(ByVal source As SeriesAdapter)
                Dim sa As SeriesAdapterVectors = CType(source, SeriesAdapterVectors)
                Init(sa.lxExpressionString, sa.lyExpressionString)
            End Sub

            Protected Friend Sub New(ByVal cht As ChartRenderer, ByVal name As String, ByVal addMode As AddModeEnum)
                MyBase.New(cht, name, addMode)
                ' The setters attach EvaluationChanged to both new expressions.
                xExpression = New MathExpression
                yExpression = New MathExpression
            End Sub

            ''' <summary>
            ''' Same tag rule as the other expression kinds: an exact &lt;x&gt; or &lt;y&gt; becomes
            ''' that expression and renders as math in Auto mode; embedded tags render as plain
            ''' text.
            ''' </summary>
            Protected Overrides Function ProcessTagsInName(ByVal nm As String) As String

                Dim ret As Boolean

                ' An empty string leaves its tag in the name.
                If xExpressionString <> "" AndAlso nm.Contains("<x>") Then
                    If nm = "<x>" Then
                        nm = xExpressionString
                        ret = True
                    Else
                        nm = nm.Replace("<x>", xExpressionString)
                    End If

                End If

                ' <y> is checked after <x> has been replaced.
                If yExpressionString <> "" AndAlso nm.Contains("<y>") Then
                    If nm = "<y>" Then
                        nm = yExpressionString
                        ret = True
                    Else
                        nm = nm.Replace("<y>", yExpressionString)
                    End If
                End If

                ' Auto mode picks math only when a whole name was a single tag.
                If RenderTextMode1 = RenderTextModeEnum.Auto Then
                    If ret Then
                        RenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression
                    Else
                        RenderTextMode = TextRenderer.RenderModeEnum.Default
                    End If
                Else
                    RenderTextMode = CType(RenderTextMode1, TextRenderer.RenderModeEnum)
                End If

                Return nm

            End Function

            ''' <summary>
            ''' Refills both expressions, then reattaches their handlers, so the refill raises no
            ''' pending marks.
            ''' </summary>
            Protected Overrides Sub ResumeAutoUpdateInternal()

                lxExpression.InputString = lxExpressionString
                lyExpression.InputString = lyExpressionString
                If Not lxExpression Is Nothing Then
                    AddHandler lxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
                If Not lyExpression Is Nothing Then
                    AddHandler lyExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If

            End Sub

            ''' <summary>
            ''' Joins both expressions to the system with the current member type, or detaches both
            ''' when there is no system or the type is None, with change events ignored.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemInternal(ByVal xs As ExpressionSystem)
                ignoreEvaluationChanged = True
                If xs Is Nothing OrElse Me.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None Then
                    lxExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    lyExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                Else
                    lxExpression.SetExpressionSystem(xs, Me.ExpressionSystemMemberType)
                    lyExpression.SetExpressionSystem(xs, Me.ExpressionSystemMemberType)
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Same rule as SetExpressionSystemInternal, applied with the new type.
            ''' </summary>
            Protected Overrides Sub SetExpressionSystemMemberTypeInternal(ByVal tp As ExpressionSystemMemberTypeEnum)
                ignoreEvaluationChanged = True
                If Me.ExpressionSystem Is Nothing OrElse tp = ExpressionSystemMemberTypeEnum.None Then
                    lxExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                    lyExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                ElseIf Not Me.ExpressionSystem Is Nothing Then
                    lxExpression.SetExpressionSystem(Me.ExpressionSystem, tp)
                    lyExpression.SetExpressionSystem(Me.ExpressionSystem, tp)
                End If
                ignoreEvaluationChanged = False
            End Sub

            ''' <summary>
            ''' Detaches both handlers, then empties both inputs and marks the data invalid.
            ''' </summary>
            Protected Overrides Sub SuspendAutoUpdateInternal()

                If Not lxExpression Is Nothing Then
                    RemoveHandler lxExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
                If Not lyExpression Is Nothing Then
                    RemoveHandler lyExpression.EvaluationChanged, AddressOf Expression_EvaluationChanged
                End If
                ' Emptied after the handlers are gone, so nothing is marked pending.
                lxExpression.InputString = ""
                lyExpression.InputString = ""
                lHasValidData = False

            End Sub

            ''' <summary>
            ''' Builds points from the expressions' last evaluations. For example, x = [1; 2; 3] and
            ''' y = [10; 20; 30] as three-row arrays give (1, 10), (2, 20) and (3, 30), each
            ''' converted into the chart units and divided by the axis divisors.
            ''' </summary>
            Protected Overrides Sub UpdateDataInternal()

                ' One-pass loop; every Exit Do skips to the DataUpdated notification.
                Do
                    If Not inputStringsValid Then Exit Do
                    If IsSuspended Then Exit Do

                    ' The name is refreshed first so tags reflect the stored strings even if
                    ' evaluation fails.
                    If nameInternal.Contains("<x>") OrElse nameInternal.Contains("<y>") Then UpdateName()

                    ' x must have been evaluated by the system; its last value is read, not
                    ' recomputed.
                    If Not lxExpression.IsEvaluated Then
                        lHasValidData = False : SetError(Me, "X expression not evaluated: " & lxExpression.ValidationLog) : Exit Do
                    End If
                    Dim vX As GeneralValue = lxExpression.Value

                    ' The divisors and units are read once per pass; units can be adopted from the
                    ' first value below.
                    Dim factorX As Double = Me.Chart.ConstantX, factorY As Double = Me.Chart.ConstantY
                    Dim uX As Units = Me.Chart.UnitsX, uY As Units = Me.Chart.UnitsY

                    Dim lstX As New List(Of Double), lstY As New List(Of Double) ' Types to parse to and plot
                    Dim x As Double

                    ' Pair mode ignores the y expression.
                    If lXYPairs Then ' the x values yield x, y pairs, so do not use the yExpression
                        ' Pair mode needs an array with two columns or two rows; a 2×2 array is
                        ' read as rows of pairs.
                        If Not vX.ValueType = ValueTypeEnum.Array OrElse (vX.ArrayColumnBound <> 1 AndAlso vX.ArrayRowBound <> 1) Then
                            lHasValidData = False : SetError(Me, "X expression is supposed to yield x, y pairs.") : Exit Do
                        End If

                        ' a is True when the pairs are rows of two columns.
                        Dim a As Boolean = vX.ArrayColumnBound = 1
                        ' Upper bound of the walk along the pair list.
                        Dim index0 As Integer
                        If a Then
                            index0 = vX.ArrayRowBound
                        Else
                            index0 = vX.ArrayColumnBound
                        End If

                        Dim v As GeneralValue
                        ' One point per pair, in array order.
                        For index As Integer = 0 To index0
                            If a Then
                                v = vX(index, 0)
                            Else
                                v = vX(0, index)
                            End If

                            ' A date x skips unit conversion and the divisor.
                            If v.ValueType = ValueTypeEnum.Date Then
                                lstX.Add(v.Date.ToFileTime)
                            Else
                                ' Any non-numeric x ends the pass with an error naming its type
                                ' and value.
                                If v.ValueType <> ValueTypeEnum.Number Then
                                    lHasValidData = False
                                    SetError(Me, "X value not numeric; value type: " & v.ValueType.ToString & "; value: '" & v.ToString & "'.") : Exit Do
                                ElseIf uX Is Nothing AndAlso Not v.Units Is Nothing Then
                                    uX = v.Units
                                End If

                                ' Converted into the x units and divided by the x divisor.
                                If Units.TryConvert(v.Number, v.Units, uX, x) Then
                                    lstX.Add(x / factorX)
                                Else
                                    lHasValidData = False
                                    SetError(Me, "X value has units (" & v.Units.ToString & ") that are inconsistent with the series X units.")
                                    Exit Do
                                End If
                            End If

                            ' Now for the corresponding y values
                            If a Then
                                ' y is the second entry of the same pair.
                                v = vX(index, 1)
                            Else
                                v = vX(1, index)
                            End If

                            ' y must be numeric.
                            If v.ValueType <> ValueTypeEnum.Number Then
                                lHasValidData = False
                                SetError(Me, "Y value not numeric; value type: " & v.ValueType.ToString & "; value: '" & v.ToString & "'.") : Exit Do
                            ElseIf uY Is Nothing AndAlso Not v.Units Is Nothing Then
                                uY = v.Units
                            End If

                            ' Converted into the y units and divided by the y divisor.
                            If Units.TryConvert(v.Number, v.Units, uY, x) Then
                                lstY.Add(x / factorY)
                            Else
                                lHasValidData = False
                                SetError(Me, "Y value has units (" & v.Units.ToString & ") that are inconsistent with the series Y units.")
                                Exit Do
                            End If
                        Next

                    Else

                        ' check that the yExpression is valid, and if so, check if the two expressions are 
                        '   evaluated as arrays or scalars.
                        '
                        If Not lyExpression.IsEvaluated Then
                            ' Separate mode: y must also have been evaluated.
                            lHasValidData = False : SetError(Me, "Y expression not evaluated: " & lyExpression.ValidationLog) : Exit Do
                        End If
                        ' The last evaluated y value is read, not recomputed.
                        Dim vY As GeneralValue = lyExpression.Value

                        ' The types must match: a scalar with a scalar, or an array with an array.
                        If vX.ValueType <> vY.ValueType Then
                            lHasValidData = False
                            SetError(Me, "X and Y expressions are of different value types: " & vX.ValueType.ToString & " and " & vY.ValueType.ToString & ".")
                            Exit Do
                        End If

                        Dim v As GeneralValue

                        ' x is scalar
                        If vX.ValueType = ValueTypeEnum.Number Then
                            ' The scalar case gives a single point.
                            v = vX
                            If v.ValueType = ValueTypeEnum.Date Then
                                lstX.Add(v.Date.ToFileTime)
                            Else
                                If v.ValueType <> ValueTypeEnum.Number Then
                                    lHasValidData = False
                                    SetError(Me, "X value not numeric; value type: " & vX.ValueType.ToString & "; value: '" & v.ToString & "'.")
                                    Exit Do
                                End If
                                ' Converted straight into the chart's x units; this case does not
                                ' adopt units from the value.
                                If Units.TryConvert(v.Number, v.Units, Me.Chart.UnitsX, x) Then
                                    lstX.Add(x / factorX)
                                Else
                                    lHasValidData = False
                                    SetError(Me, "X value has units (" & v.Units.ToString & ") that are inconsistent with the series X units.")
                                    Exit Do
                                End If
                            End If

                            ' Now for the y evaluations
                            '
                            If vY.ValueType <> ValueTypeEnum.Number Then
                                lHasValidData = False
                                SetError(Me, "Y value not numeric; value type: " & vY.ValueType.ToString & "; value: '" & vY.ToString & "'.")
                                Exit Do
                            End If
                            ' y is likewise converted straight into the chart's y units.
                            If Units.TryConvert(vY.Number, vY.Units, Me.Chart.UnitsY, x) Then
                                lstY.Add(x / factorY)
                            Else
                                lHasValidData = False
                                SetError(Me, "Y value has units (" & vY.Units.ToString & ") that are inconsistent with the series Y units.")
                                Exit Do
                            End If

                            ' both x and y are array expressions
                        ElseIf vX.ValueType = ValueTypeEnum.Array Then
                            ' The bounds must be equal so each x element pairs with the y element
                            ' at the same position.
                            If vX.ArrayRowBound <> vY.ArrayRowBound Then
                                lHasValidData = False
                                SetError(Me, "X and Y arrays have different numbers of rows: " & vX.ArrayRowBound.ToString & " and " & vY.ArrayRowBound.ToString & ".")
                                Exit Do
                            ElseIf vX.ArrayColumnBound <> vY.ArrayColumnBound Then
                                lHasValidData = False
                                SetError(Me, "X and Y arrays have different numbers of columns: " & vX.ArrayColumnBound.ToString & " and " & vY.ArrayColumnBound.ToString & ".")
                                Exit Do
                            End If

                            ' evaluate the values
                            For r As Integer = 0 To vX.ArrayRowBound
                                ' Row-major walk: (0, 0), (0, 1) and so on, then the next row.
                                For c As Integer = 0 To vX.ArrayColumnBound
                                    ' Each x element is handled like a pair-mode x: a date or a
                                    ' unit-converted number.
                                    v = vX(r, c)
                                    If v.ValueType = ValueTypeEnum.Date Then
                                        lstX.Add(v.Date.ToFileTime)
                                    Else
                                        If v.ValueType <> ValueTypeEnum.Number Then
                                            lHasValidData = False
                                            SetError(Me, "X value not numeric; value type: " & v.ValueType.ToString & "; value: '" & v.ToString & "'.") : Exit Do
                                        ElseIf uX Is Nothing AndAlso Not v.Units Is Nothing Then
                                            uX = v.Units
                                        End If

                                        If Units.TryConvert(v.Number, v.Units, uX, x) Then
                                            lstX.Add(x / factorX)
                                        Else
                                            lHasValidData = False
                                            SetError(Me, "X value has units (" & v.Units.ToString & ") that are inconsistent with the series X units.")
                                            Exit Do
                                        End If
                                    End If

                                    ' Now for the corresponding y values
                                    v = vY(r, c)
                                    ' The y element at the same position must be numeric.
                                    If v.ValueType <> ValueTypeEnum.Number Then
                                        lHasValidData = False
                                        SetError(Me, "Y value not numeric; value type: " & v.ValueType.ToString & "; value: '" & v.ToString & "'.") : Exit Do
                                    ElseIf uY Is Nothing AndAlso Not v.Units Is Nothing Then
                                        uY = v.Units
                                    End If

                                    ' Converted into the y units and divided by the y divisor.
                                    If Units.TryConvert(v.Number, v.Units, uY, x) Then
                                        lstY.Add(x / factorY)
                                    Else
                                        lHasValidData = False
                                        SetError(Me, "Y value has units (" & v.Units.ToString & ") that are inconsistent with the series Y units.")
                                        Exit Do
                                    End If
                                Next
                            Next
                        Else

                            ' Any other shared type, such as text, cannot be plotted.
                            lHasValidData = False
                            SetError(Me, "X and Y expressions are of non-numeric value type: " & vX.ValueType.ToString & ".")
                            Exit Do

                        End If
                    End If

                    ' Points are published before the name refresh and the validity update.
                    SetPoints(lstX.ToArray, lstY.ToArray)

                    ' The name refresh follows the points, so tags match the data just set.
                    UpdateName()

                    ' The error is cleared only on a change from invalid to valid.
                    If Not lHasValidData Then
                        ClearError(Me)
                        lHasValidData = True
                    End If
                Loop While False

                ' Raised on every pass, success or failure.
                OnDataUpdated(New EventArgs())

            End Sub

        End Class

#End Region     '    SeriesAdapterVectors

#End Region ' Added Functionality : SeriesAdapter Classes

    End Class

End Namespace
