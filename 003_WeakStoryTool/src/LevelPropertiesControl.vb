' Edits the document's active level (story height, unit weight and color scheme) and shows its
' evaluation log as read-only text. When placed in a parent, the control re-runs analysis if the
' document is valid but not yet analyzed, fills its fields from the active level, and subscribes
' to the document's ActiveLevelChanged and Analyzed events. Each committed edit writes to the
' active level, re-analyzes and then refreshes the log.
Imports MainClassLibrary
Imports TormeVex

Public Class LevelPropertiesControl
    Inherits CadPanelSubControl

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Friend levelsControl As LevelsControl

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
        ' Closing does not dispose the panel directly but asks the owning LevelsControl to dispose
        ' it by its type.
        levelsControl.DisposeControl(LevelsControl.ControlTypeEnum.levelPropertiesControl)
    End Sub

    Private Sub Building_ActiveLevelChanged(sender As Object, e As EventArgs)
        Dim mActiveLevel = Document.ActiveLevel
        If mActiveLevel Is Nothing Then Exit Sub

        tbStoryHeight.Enabled = mActiveLevel.LevelType <> LevelTypeEnum.Top
        tbUnitWeight.Enabled = mActiveLevel.LevelType <> LevelTypeEnum.Bottom

        tbStoryHeight.SetNumberWithoutValidation(mActiveLevel.StoryHeight)
        tbUnitWeight.SetNumberWithoutValidation(mActiveLevel.UnitWeight)

        cobColorSchemes.SelectedEnumValue = mActiveLevel.ColorScheme

        UpdateROProperties()
    End Sub

    Private Sub Building_Analyzed(sender As Object, e As EventArgs)
        UpdateROProperties()
    End Sub

    Private Sub cobColorSchemes_SelectionChangeCommitted(sender As Object, e As EventArgs) _
        Handles cobColorSchemes.SelectionChangeCommitted
        If Document Is Nothing Then Exit Sub
        Document.ActiveLevel.ColorScheme = cobColorSchemes.SelectedEnumValue
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        If Document IsNot Nothing Then
            ' Unsubscribes before anything else, so a repeated parent change never leaves
            ' duplicate handlers on the document.
            RemoveHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged
            RemoveHandler Document.Analyzed, AddressOf Building_Analyzed
        End If
        MyBase.OnParentChanged(e)
        If Document Is Nothing OrElse Parent Is Nothing Then Exit Sub
        ' Analysis runs before the fields are filled, so the first log shown matches the current
        ' model.
        If Document.IsValid AndAlso Not Document.IsAnalysisValid Then Document.Analyze()

        Dim mCadPanel = DirectCast(Parent, CadPanel)

        cobColorSchemes.SetUINames([Enum].GetValues(GetType(HueEnum)), [Enum].GetNames(GetType(HueEnum)))

        ' The handler ignores its arguments, so it is called directly to load the fields before
        ' subscribing.
        Building_ActiveLevelChanged(Nothing, Nothing)
        AddHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged

        AddHandler Document.Analyzed, AddressOf Building_Analyzed

    End Sub

    Private Sub tbStoryHeight_Validated(sender As Object, e As EventArgs) Handles tbStoryHeight.Validated
        If Document Is Nothing Then Exit Sub
        Document.ActiveLevel.StoryHeight = tbStoryHeight.Number
        ' Re-analysis follows every height change so that the log shown next reflects the new
        ' value.
        Document.Analyze()

        UpdateROProperties()
    End Sub

    Private Sub tbUnitWeight_Validated(sender As Object, e As EventArgs) Handles tbUnitWeight.Validated
        If Document Is Nothing Then Exit Sub
        Document.ActiveLevel.UnitWeight = tbUnitWeight.Number
        Document.Analyze()

        UpdateROProperties()
    End Sub

    Public Sub UpdateROProperties()
        If Document Is Nothing Then Exit Sub
        ' A hidden panel skips the refresh and only catches up on the next level change, analysis
        ' or edit.
        If Not Visible Then Exit Sub

        Dim mActiveLevel = Document.ActiveLevel
        If mActiveLevel Is Nothing Then
            rtbROProperties.Text = "No level selected."
        Else
            rtbROProperties.Text = LevelBase.GetEvaluationLog(mActiveLevel, True)
        End If
    End Sub
End Class
