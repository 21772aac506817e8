' Keeps at most one LayerOverride per Layer, looked up by the entity's layer. For each entity it
' answers whether to draw normally, draw with the override's pens, or skip drawing. Match copies
' another list's overrides into this one, and Purge drops overrides that equal their layers. Read
' picks a parser by file version, and Write emits the layout that Read_1_0_0_24 parses.
Imports MainClassLibrary
Imports MainClassLibrary.IO1

Public Class LayerOverrideList
Inherits BindingListKeyed(Of Layer,LayerOverride)
	Private cadPanel As CadPanel
	''' <summary>
	''' Layer comes first in this list because assigning it runs MatchTo, which overwrites the other
	''' settings. IsNoPlot is not listed, so it is neither written nor read.
	''' </summary>
	Friend Shared ioProps() As String = {"Layer","IsFrozen","IsOff","Color",
		"ColorAlternate","BackColor","BackColorAlternate",
		"CompoundType","DashScale","DashStyle","LineCount","Width",
		"EndCaps","DashCap","LineJoin"}
#Region "Public Methods"
	''' <summary>
	''' A pristine override counts as absent. Suppression is checked before pens: an override that
	''' is frozen, off, or no-plot while args.Context has the Print flag returns SuppressDraw
	''' without calling SetPens.
	''' </summary>
	Public Function ApplyLayerOverride(e As eEntity,args As DrawArgs) As LayerOverrideResultEnum
		If ContainsKey(e.Layer) Then
			Dim lor As LayerOverride = Me(e.Layer)
			If lor.IsPristine Then Return LayerOverrideResultEnum.NotOverridden
			If lor.IsFrozen OrElse lor.IsOff OrElse 
				   ((args.Context And DrawContextEnum.Print) > 0 AndAlso lor.IsNoPlot) Then
				Return LayerOverrideResultEnum.SuppressDraw
			End If
			eEntity.SetPens(lor,args)
			Return LayerOverrideResultEnum.Overridden
		Else
			Return LayerOverrideResultEnum.NotOverridden
		End If
	End Function
	''' <summary>
	''' Unlike ApplyLayerOverride, this ignores IsNoPlot and the print context.
	''' </summary>
	Public Function IsDrawSupressed(e As eEntity) As Boolean
		If ContainsKey(e.Layer) Then
			Dim lor As LayerOverride = Me(e.Layer)
			If lor.IsPristine Then Return False
			If lor.IsFrozen OrElse lor.IsOff Then Return True
		End If
		Return False
	End Function
	Public Shared Sub Match( source As LayerOverrideList,dest As LayerOverrideList)
		Dim lov As LayerOverride
		Dim lst As New List(Of LayerOverride)({})
		' Entries in dest whose layer is missing from source are collected first and then removed
		' in one call after the loop.
		For Each lor As LayerOverride In dest
			If Not source.ContainsKey(lor.Layer) Then lst.Add(lor,False)
		Next
		dest.RemoveRange(lst)
		For Each lor As LayerOverride In source
			If dest.ContainsKey(lor.Layer) Then
				lov = dest(lor.Layer)
			Else
				' A new entry is built from the layer and then matched to the source, so every
				' dest override ends with the source's values and IsPristine set to False.
				lov = New LayerOverride(lor.Layer)
				dest.Add(lov)
			End If
			lov.MatchTo(lor)
		Next
	End Sub
	Public Sub New( cp As CadPanel)
		MyBase.New("Layer")
		cadPanel = cp
	End Sub
	''' <summary>
	''' IsPristine is not checked here, so an override that is present but unchanged still reports
	''' Overridden.
	''' </summary>
	Public Function OverridesLayer(la As Layer,drawContext As DrawContextEnum) As LayerOverrideResultEnum
		If Count = 0 Then Return LayerOverrideResultEnum.NotOverridden
		If ContainsKey(la) Then
			Dim lo As LayerOverride = Me(la)
			If lo.IsFrozen OrElse lo.IsOff OrElse
				   ((drawContext And DrawContextEnum.Print) > 0 AndAlso lo.IsNoPlot) Then
				Return LayerOverrideResultEnum.SuppressDraw
			End If
			Return LayerOverrideResultEnum.Overridden
		Else
			Return LayerOverrideResultEnum.NotOverridden
		End If
	End Function
	Public Shared Sub Purge(lst As LayerOverrideList)
		Dim rList As New List(Of LayerOverride)({})
		For Each lv As LayerOverride In lst
			' MatchesLayer also marks each removed override as pristine.
			If LayerOverride.MatchesLayer(lv) Then rList.Add(lv,False)
		Next
		lst.RemoveRange(rList)
	End Sub
	Public Sub Read(sr As Rdr,fileVersion As Version,ioContext As IOContextEnum,
					cp As CadPanel,ByRef header As String,ByRef errLog As String)
		If fileVersion < New Version(1,0,1,0) Then
			Dim r As Integer = fileVersion.Revision
			If r < 20 Then
				Read_1_0_0_19(sr,fileVersion,ioContext,cp,header,errLog)
			ElseIf r < 24 Then
				Read_1_0_0_20(sr,fileVersion,ioContext,cp,header,errLog)
			Else
				Read_1_0_0_24(sr,fileVersion,ioContext,cp,header,errLog)
			End If
		Else
			Read_1_0_0_24(sr,fileVersion,ioContext,cp,header,errLog)
		End If
	End Sub
	Public Sub Read_1_0_0_24(sr As Rdr,fileVersion As Version,ioContext As IOContextEnum,
						 cp As CadPanel,ByRef header As String,ByRef errLog As String)
		sr.ReadUntilTag("<<" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
		Dim delimc As Char = "|"c
		' The layout matches Write: an opening tag, a bare count line, that many property blocks,
		' then the closing tag.
		Dim count As Integer = Integer.Parse(sr.ReadBlankLines)
		Dim lov As LayerOverride
		For j As Integer = 0 To count - 1
			lov = New LayerOverride
			CadPanel.ReadPropertyValues(sr,cadPanel,ioContext,lov,ioProps)
			Add(lov)
		Next
		sr.ReadUntilTag(">>" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
	End Sub
	Public Sub Read_1_0_0_20(sr As Rdr,fileVersion As Version,ioContext As IOContextEnum,
						 cp As CadPanel,ByRef header As String,ByRef errLog As String)
		sr.ReadUntilTag("<<" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
		Dim delimc As Char = "|"c
		' A header line of property names separated by "|". Column 0 of each data row is the layer
		' name used to build the override, so property assignment starts at column 1.
		Dim dlst() As String = sr.ReadBlankLines.Split(delimc)
		Dim dlstcount As Integer = dlst.Length
		Dim count As Integer = Integer.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))
		Dim lst() As String
		Dim lov As LayerOverride
		Dim le As LayerDictionary = cp.LayerDictionary
		Dim i As Integer
		For j As Integer = 0 To count - 1
			lst = sr.ReadBlankLines.Split(delimc)
			lov = New LayerOverride(le(lst(0)))
			For i = 1 To dlstcount - 1
				Reflection.SetPropertyValue(lov,dlst(i),lst(i))
			Next
			Add(lov)
		Next
		sr.ReadUntilTag(">>" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
	End Sub
	Public Sub Read_1_0_0_19(sr As Rdr,fileVersion As Version,ioContext As IOContextEnum,
						 cp As CadPanel,ByRef header As String,ByRef errLog As String)
		sr.ReadUntilTag("<<Begin LayerOverrides")
		Dim count As Integer = Integer.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))
		Dim le As LayerDictionary = cp.LayerDictionary
		Dim s As String
		Dim lov As LayerOverride
		For j As Integer = 0 To count - 1
			sr.ReadUntilTag("<<Begin LayerOverride")
			' The first line inside each block names the layer, and every later line is a property
			' assignment up to the end tag.
			s = Reflection.ParseAssignmentString(sr.ReadLine)
			lov = New LayerOverride(le(s))
			s = sr.ReadBlankLines
			Do Until s = ">>End LayerOverride"
				Reflection.SetPropertyValue(lov,s)
				s = sr.ReadBlankLines
			Loop
			Add(lov)
		Next
		sr.ReadUntilTag(">>End LayerOverrides")
	End Sub
	Public Sub Write( sw As IO.TextWriter,ioContext As IOContextEnum)
		sw.WriteLine("<<" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
		sw.WriteLine(Count.ToString)
		Dim delimc As Char = "|"c
		For Each lov As LayerOverride In Me
			 CadPanel.WritePropertyValues(sw,cadPanel,ioContext,lov,ioProps)
		Next
		sw.WriteLine(">>" & CInt(CadPanel.PersistObjectEnum.LayerOverrideList).ToString)
	End Sub
#End Region '  Public Methods
End Class
