' Exposes the entity's state through its interface properties and reads and writes one entity as a
' text record. Write emits a "<<80:" header with the class IO index, then a pipe-separated line of
' handle, layer, UI state, display-handle flag and layer-override flag. That line is followed by
' an optional layer override block, the custom property values, the registered property values,
' and the class-specific data between "<<50" and ">>50", closed by ">>80". Three private readers
' parse three record layouts; Read_1_0_0_23 follows the same field order as Write. Each reader
' creates and opens a new entity, fills it, reads class-specific data and closes it. On failure it
' appends to errLog, skips to the closing tag and returns Nothing, so the caller can continue with
' the next entity.
Imports System.IO

Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Reflection

Imports TormeVex.IntersectFunctions.IntersectFunctions2

Imports WForms = System.Windows.Forms
Imports Drawing = System.Drawing
Imports System.Text

Partial Public MustInherit Class eEntity
	Implements IeEntity
#Region "Events"
	Public Event Changed As ObjectChangedEventHandler Implements IeEntity.Changed
	Public Event Closed As ObjectChangedEventHandler Implements IeEntity.Closed
	Public Event GripsCreated As EventHandler Implements IeEntity.GripsCreated
	Public Event HandleChanged As IeEntity.HandleChangedEventHandler Implements IeEntity.HandleChanged
	Public Event Opened As EventHandler Implements IeEntity.Opened
#End Region
#Region "Private Fields"
#End Region
#Region "Public Instance Properties"
	Public ReadOnly Property BigHandle As Int64 Implements IeEntity.BigHandle
		Get
			Return lBigHandle
		End Get
	End Property
	Public ReadOnly Property BoundingBox As BoundingBox Implements IeEntity.BoundingBox
		Get
			Return lBoundingBox
		End Get
	End Property
	Public ReadOnly Property CadPanel As CadPanel Implements IeEntity.CadPanel
		Get
			Return lCadPanel
		End Get
	End Property
	Public ReadOnly Property ClassName As String Implements IeEntity.ClassName
		Get
			Return EntityClass.Name
		End Get
	End Property
	''' <summary>
	''' Indexer over the custom property store. The getter returns Nothing when the class disallows
	''' custom properties, when no store exists, or when the name is absent, so a missing property
	''' looks the same as one holding Nothing.
	''' </summary>
	Default Public Property CustomProperty(ByVal propertyName As String) As Object Implements IeEntity.CustomProperty
		Get
			If Not EntityClass.AllowCustomProperties Then Return Nothing
			If customProperties Is Nothing Then Return Nothing
			If customProperties.ContainsPropName(propertyName) Then
				Return customProperties(propertyName)
			End If
			Return Nothing
		End Get
		Set(ByVal value As Object)
			' The entity must be open; the readers call Open on a new entity before assigning
			' custom properties through SetPropertyValue.
			If Not IsOpen Then Throw New Exception("Not open for editing.")
			' When the class disallows custom properties, the assignment is silently dropped
			' rather than rejected.
			If Not EntityClass.AllowCustomProperties Then Return
			Dim usesReference As Boolean
			' IsObjectReference reports whether the name is a known reference-capable property
			' and, through usesReference, whether its value is tracked as an object reference.
			If EntityClass.CustomPropertySets.IsObjectReference(propertyName, usesReference) Then
				Dim rwre As IReferenceWithRemoveEvents
				Dim roce As IRaisesObjectChangedEvent
				Dim objValue As Object
				' Handlers are detached from the old value first, so the entity stops reacting to
				' Removed or Changed events from an object it no longer holds.
				If usesReference AndAlso customProperties.ContainsPropName(propertyName) Then
					objValue = customProperties(propertyName)
					If objValue IsNot Nothing Then
						If GetType(IReferenceWithRemoveEvents).IsAssignableFrom(objValue.GetType) Then
							rwre = objValue
							RemoveHandler rwre.Removed, AddressOf CustomPropertyObject_Removed
						End If
						If GetType(IRaisesObjectChangedEvent).IsAssignableFrom(objValue.GetType) Then
							roce = objValue
							RemoveHandler roce.Changed, AddressOf CustomPropertyObject_Changed
						End If
					End If
				End If
				' A string is resolved to an object through the property set, which lets readers,
				' which only have text, store real references.
				If value IsNot Nothing AndAlso value.GetType Is GetType(String) Then
					objValue = EntityClass.CustomPropertySets.GetObjectReference(propertyName, value)
				Else
					objValue = value
				End If
				customProperties(propertyName) = objValue
				' Handlers are attached only for tracked references, mirroring the detach step
				' above, so each stored reference has exactly one pair of subscriptions from this
				' entity.
				If usesReference AndAlso objValue IsNot Nothing Then
					If GetType(IReferenceWithRemoveEvents).IsAssignableFrom(objValue.GetType) Then
						rwre = objValue
						AddHandler rwre.Removed, AddressOf CustomPropertyObject_Removed
					End If
					If GetType(IRaisesObjectChangedEvent).IsAssignableFrom(objValue.GetType) Then
						roce = objValue
						AddHandler roce.Changed, AddressOf CustomPropertyObject_Changed
					End If
				End If
			ElseIf customProperties IsNot Nothing AndAlso customProperties.ContainsPropName(propertyName) Then
				customProperties(propertyName) = value
			End If
		End Set
	End Property
	Public Property CustomTag As String Implements IeEntity.CustomTag
		Get
			Return lCustomTag
		End Get
		Set(ByVal value As String)
			lCustomTag = value
		End Set
	End Property
	''' <summary>
	''' Like CustomProperty, the setter throws unless the entity is open.
	''' </summary>
	Public Property DisplayHandle() As Boolean Implements IeEntity.DisplayHandle
		Get
			Return lDisplayHandle
		End Get
		Set(ByVal value As Boolean)
			If Not IsOpen Then Throw New Exception("Not open for editing.")
			lDisplayHandle = value
		End Set
	End Property
	Public ReadOnly Property DrawOrderIndex() As Int32
		Get
			Return lDrawOrderIndex
		End Get
	End Property
	Public ReadOnly Property EntityClass() As cEntity Implements IeEntity.EntityClass
		Get
			Return lEntityClass
		End Get
	End Property
	Public ReadOnly Property EntityList() As EntityList Implements IeEntity.EntityList
		Get
			Return lEntityList
		End Get
	End Property
	Public Overridable Property EntityUIState() As EntityUIState Implements IeEntity.EntityUIState
		Get
			Return lEntityUIState
		End Get
		Set(ByVal value As EntityUIState)
			' The state is validated by name against the panel's dictionary, so only registered UI
			' states can be assigned; the readers bypass this by setting the field directly.
			If Not CadPanel.EntityUIStateDictionary.ContainsKey(value.Name) Then Throw New Exception("EntityUIState not in dictionary.")
			lEntityUIState = value
		End Set
	End Property
	Public ReadOnly Property Grips() As ReadOnlyList(Of Grip) Implements IeEntity.Grips
		Get
			Return lGrips.ReadOnlyList
		End Get
	End Property
	Public ReadOnly Property GripsSelectable() As Boolean Implements IeEntity.GripsSelectable
		Get
			' Grips can be picked only while the entity is unlocked.
			Return Not IsLocked
		End Get
	End Property
	Public Property GripsVisible() As Boolean Implements IeEntity.GripsVisible
		Get
			Return lGripsVisible
		End Get
		Set(ByVal value As Boolean)
			lGripsVisible = value
		End Set
	End Property
#End Region
#Region "Public Shared Functions"
	''' <summary>
	''' Reads the current layout: a pipe line of core fields, a separate layer override block when
	''' flagged, then custom and registered properties, then class-specific data inside
	''' "&lt;&lt;50".
	''' </summary>
	Private Shared Function Read_1_0_0_23(ByVal rdr As Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByVal eLst As EntityList, _
	   ByRef errLog As String) As eEntity
		Dim entClass As cEntity = Nothing, panel As CadPanel = eLst.CadPanel
		Dim eKeyVal() As String, e As eEntity, iVal As Integer
		Dim errMsg As String
		Dim entHandle As Long, vSplits() As String, i As Integer
		Dim lyrOverride As LayerOverride

		Try
			' The caller may already have read the start tag into header; otherwise the reader
			' scans forward to the next "<<80:" line and leaves it in header.
			If Not header Like "<<80:*" Then rdr.ReadUntilWildCardTag("<<80:*", header)
			eKeyVal = header.Split(":".ToCharArray)
			' The second colon field is either a numeric IO index, as Write produces, or a class
			' name; only the name lookup is checked for an unknown class.
			If Int32.TryParse(eKeyVal(1), iVal) Then
				entClass = panel.entityClassRegistryByIOIndex(iVal)
			Else
				entClass = panel.GetEntityClass(eKeyVal(1))
				If entClass Is Nothing Then
					errLog &= "Class name '" & eKeyVal(1) & "' not defined. This should be avoided at the beginning of the dependency process." & vbLf
					header = ">>80" : rdr.ReadUntilTag(header)
					Return Nothing
				End If
			End If

			' Opening is required before any field is set, since setters such as CustomProperty
			' and DisplayHandle throw on a closed entity.
			e = entClass.GetNew(eLst)
			e.Open()
			'Set properties, exclude collection properties: Custom Properties and other problem properties like Handle.
			'Any problems reading these properties should throw an exception to abort the Entity.
			vSplits = rdr.ReadBlankLines.Split(CChar("|"))
			i = 0
			' ioContext is tested as bit flags; outside file context the handle is discarded and
			' stays 0, so SetEntityList is skipped later.
			If (ioContext And IOContextEnum.File) Then entHandle = Long.Parse(vSplits(i)) Else entHandle = 0&
			i += 1
			' Layers are keyed by IO index in files and by name otherwise, matching the two
			' branches in Write.
			If (ioContext And IOContextEnum.File) Then e.lLayer = panel.LayerDictionary(Integer.Parse(vSplits(i))) Else e.lLayer = panel.LayerDictionary(vSplits(i))
			i += 1
			' Clipboard data takes the panel's current UI state and ignores the stored index.
			If (ioContext And IOContextEnum.Clipboard) Then e.lEntityUIState = panel.CurrentEntityUIState Else e.lEntityUIState = panel.EntityUIStateDictionary(Integer.Parse(vSplits(i)))
			i += 1
			e.lDisplayHandle = Boolean.Parse(vSplits(i))
			i += 1
			e.lOverrideLayer = Boolean.Parse(vSplits(i))
			If e.lOverrideLayer Then
				lyrOverride = e.LayerOverride
				LayerOverride.Read(lyrOverride, rdr, fileVersion, ioContext, header, errLog)
			End If
			' Custom values are present only when the panel holds a header for this class; values
			' are matched to header names by position.
			If panel.entityClassHeader_CustomProps.ContainsKey(entClass) Then
				vSplits = SplitPropertyValues(rdr, "|"c)
				Dim customPropertyNames() As String = panel.entityClassHeader_CustomProps(entClass)
				For i = 0 To customPropertyNames.Length - 1
					SetPropertyValue(e, "CustomProperty(""" & customPropertyNames(i) & """)", vSplits(i))
				Next
			End If
			' Remaining registered properties are read using the property name list the panel
			' holds for this class.
			If panel.entityClassHeader_Props.ContainsKey(entClass) Then CadPanel.ReadPropertyValues(rdr, panel, ioContext, e, panel.entityClassHeader_Props(entClass))

			' Anything left before the class-specific section is skipped.
			rdr.ReadUntilTag("<<50")
			errMsg = ""
			' A class-specific read failure is logged and the stream is advanced to ">>80", so the
			' next record starts cleanly.
			If Not entClass.ReadClassSpecificData(e, rdr, fileVersion, ioContext, errMsg) Then
				errLog &= errMsg & vbLf
				header = ">>80" : rdr.ReadUntilTag(header)
				Return Nothing
			End If
			' The end tag is consumed before Close, so the stream is positioned after this record
			' even if Close rejects the entity.
			header = ">>80" : rdr.ReadUntilTag(header)
			If Not e.Close(errMsg) Then
				errLog &= "Entity handle, " & entHandle.ToString & ": " & errMsg & vbLf
				Return Nothing
			End If
			' Only file reads register the entity under its stored handle; a zero handle leaves
			' registration to other code.
			If entHandle <> 0& Then SetEntityList(e, e.EntityList, entHandle)
			Return e
		Catch ex As Exception
			' The message names the class only when it was resolved before the exception.
			If entClass Is Nothing Then
				errLog &= "An exception occurred while reading entity with handle " & entHandle.ToString & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			Else
				errLog &= "An exception occurred while reading entity of type '" & entClass.Name & "' with handle " & entHandle.ToString & "." & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			End If
			errLog &= vbLf
			header = ">>80"
			' If the end tag cannot be found either, this is logged too and Nothing is still
			' returned.
			Try
				rdr.ReadUntilTag(header)
			Catch ex2 As Exception
				errLog &= "Tried to skip bad entity but could not find tag: '" & header & "'."
			End Try
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads the oldest layout: a "&lt;&lt;Begin Entity:" header with a class name, then one "Name
	''' = value" line per property until "&lt;&lt;Begin Class-Specific Data:", ending at
	''' "&gt;&gt;End Entity".
	''' </summary>
	Private Shared Function Read_1_0_0_19(ByVal sr As Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByVal eLst As EntityList, _
	   ByRef errLog As String) As eEntity
		Dim entClass As cEntity = Nothing, panel As CadPanel = eLst.CadPanel
		Dim eKeyVal() As String, entityClassName As String, e As eEntity
		Dim errMsg As String
		Dim entHandle As Long

		Try
			If Not header Like "<<Begin Entity:*" Then ReadUntilWildCardTag(sr, "<<Begin Entity:*", header)
			eKeyVal = header.Split(":".ToCharArray)
			entityClassName = eKeyVal(1).Trim
			entClass = panel.GetEntityClass(entityClassName)
			If entClass Is Nothing Then
				errLog &= "Class name '" & entityClassName & "' not defined. This should be avoided at the beginning of the dependency process." & vbLf
				' An unknown class is skipped line by line up to its end tag.
				Do While header <> ">>End Entity" : header = sr.ReadLine() : Loop
				Return Nothing
			End If

			header = sr.ReadLine
			e = entClass.GetNew(eLst)
			e.Open()
			'Set properties, exclude collection properties and other problem properties like Handle.
			'Note that any problems reading these properties should throw an exception to abort the Entity.
			Do Until header = "<<Begin Class-Specific Data:"
				If header Like "Layer =*" Then
					' Layer goes through the public property here, while the newer readers set the
					' field directly.
					e.Layer = panel.LayerDictionary(ParseAssignmentString(header))
				ElseIf header Like "Handle =*" Then
					'Note that handle (and bighandle) are read first and then the Open method is called.
					If ioContext = IOContextEnum.File Then entHandle = Long.Parse(ParseAssignmentString(header)) 'The handle is used only for dependency analysis when reading a file. When copy/pasting or opening a file from within a File, the handles are reassigned sequentially when the entity is opened, while reading into an entity list.
				ElseIf header Like "EntityUIState =*" Then
					' Here the context is compared for equality, whereas the newer readers test
					' individual flags.
					If ioContext = IOContextEnum.Clipboard Then
						e.EntityUIState = panel.CurrentEntityUIState
					Else
						header = ParseAssignmentString(header)
						Dim eUIState As EntityUIState = panel.EntityUIStateDictionary(header)
						' A missing state is turned into an exception so the catch block logs it
						' and skips the record.
						If eUIState Is Nothing Then Throw New Exception("Entity UI State not found: " & header)
						e.EntityUIState = eUIState
					End If
				ElseIf header Like "TextStyle =*" Then
					SetPropertyValue(e, "TextStyle", panel.TextStyleDictionary(ParseAssignmentString(header)))
				ElseIf header Like "BlockDefinition =*" Then
					' The cast assumes the entity is a block reference; any other type throws and
					' the record is skipped through the catch block.
					Dim bRef As eBlockReference = CType(e, eBlockReference)
					bRef.BlockDefinition = panel.BlockDictionary(ParseAssignmentString(header))
				Else
					' Any other line is passed whole to SetPropertyValue.
					SetPropertyValue(e, header)
				End If
				header = sr.ReadLine()
			Loop

			errMsg = ""
			If Not entClass.ReadClassSpecificData(e, sr, fileVersion, ioContext, errMsg) Then
				errLog &= errMsg & vbLf
				header = ">>End Entity" : ReadUntilTag(sr, header)
				Return Nothing
			End If
			header = ">>End Entity"
			ReadUntilTag(sr, header)
			If Not e.Close(errMsg) Then
				errLog &= "Entity handle, " & entHandle.ToString & ": " & errMsg & vbLf
				Return Nothing
			End If
			If entHandle <> 0& Then SetEntityList(e, e.EntityList, entHandle)
			Return e
		Catch ex As Exception
			If entClass Is Nothing Then
				errLog &= "An exception occurred while reading entity with handle " & entHandle.ToString & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			Else
				errLog &= "An exception occurred while reading entity of type '" & entClass.Name & "' with handle " & entHandle.ToString & "." & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			End If
			errLog &= vbLf
			header = ">>End Entity"
			Try
				ReadUntilTag(sr, header)
			Catch ex2 As Exception
				errLog &= "Tried to skip bad entity but could not find tag: '>>End Entity'"
			End Try
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads the intermediate layout, which matches Read_1_0_0_23 except that layer override
	''' colours sit inline in the pipe line.
	''' </summary>
	Private Shared Function Read_1_0_0_20(ByVal rdr As Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByVal eLst As EntityList, _
	   ByRef errLog As String) As eEntity
		Dim entClass As cEntity = Nothing, panel As CadPanel = eLst.CadPanel
		Dim eKeyVal() As String, e As eEntity, iVal As Integer
		Dim errMsg As String
		Dim entHandle As Long, vSplits() As String, i As Integer

		Try
			If Not header Like "<<80:*" Then rdr.ReadUntilWildCardTag("<<80:*", header)
			eKeyVal = header.Split(":".ToCharArray)
			If Int32.TryParse(eKeyVal(1), iVal) Then
				entClass = panel.entityClassRegistryByIOIndex(iVal)
			Else
				entClass = panel.GetEntityClass(eKeyVal(1))
				If entClass Is Nothing Then
					errLog &= "Class name '" & eKeyVal(1) & "' not defined. This should be avoided at the beginning of the dependency process." & vbLf
					header = ">>80" : rdr.ReadUntilTag(header)
					Return Nothing
				End If
			End If

			e = entClass.GetNew(eLst)
			e.Open()
			'Set properties, exclude collection properties: Custom Properties, Layer Override, and other problem properties like Handle.
			'Any problems reading these properties should throw an exception to abort the Entity.
			vSplits = rdr.ReadBlankLines.Split(CChar("|"))
			i = 0
			If (ioContext And IOContextEnum.File) Then entHandle = Long.Parse(vSplits(i)) Else entHandle = 0&
			i += 1
			If (ioContext And IOContextEnum.File) Then e.lLayer = panel.LayerDictionary(Integer.Parse(vSplits(i))) Else e.lLayer = panel.LayerDictionary(vSplits(i))
			i += 1
			If (ioContext And IOContextEnum.Clipboard) Then e.lEntityUIState = panel.CurrentEntityUIState Else e.lEntityUIState = panel.EntityUIStateDictionary(Integer.Parse(vSplits(i)))
			i += 1
			e.lDisplayHandle = Boolean.Parse(vSplits(i))
			i += 1
			e.lOverrideLayer = Boolean.Parse(vSplits(i))
			If e.lOverrideLayer Then
				' With the override flag set, four extra fields follow at positions 5 to 8, e.g.
				' "12|3|0|False|True|a|b|c|d" gives BackColor a, BackColorAlternate b, Color c and
				' ColorAlternate d.
				i += 1 : SetPropertyValue(e, "LayerOverride.BackColor", vSplits(i))
				i += 1 : SetPropertyValue(e, "LayerOverride.BackColorAlternate", vSplits(i))
				i += 1 : SetPropertyValue(e, "LayerOverride.Color", vSplits(i))
				i += 1 : SetPropertyValue(e, "LayerOverride.ColorAlternate", vSplits(i))
			End If
			If panel.entityClassHeader_CustomProps.ContainsKey(entClass) Then
				vSplits = SplitPropertyValues(rdr, "|"c)
				Dim customPropertyNames() As String = panel.entityClassHeader_CustomProps(entClass)
				For i = 0 To customPropertyNames.Length - 1
					SetPropertyValue(e, "CustomProperty(""" & customPropertyNames(i) & """)", vSplits(i))
				Next
			End If
			If panel.entityClassHeader_Props.ContainsKey(entClass) Then CadPanel.ReadPropertyValues(rdr, panel, ioContext, e, panel.entityClassHeader_Props(entClass))

			rdr.ReadUntilTag("<<50")
			errMsg = ""
			If Not entClass.ReadClassSpecificData(e, rdr, fileVersion, ioContext, errMsg) Then
				errLog &= errMsg & vbLf
				header = ">>80" : rdr.ReadUntilTag(header)
				Return Nothing
			End If
			header = ">>80" : rdr.ReadUntilTag(header)
			If Not e.Close(errMsg) Then
				errLog &= "Entity handle, " & entHandle.ToString & ": " & errMsg & vbLf
				Return Nothing
			End If
			If entHandle <> 0& Then SetEntityList(e, e.EntityList, entHandle)
			Return e
		Catch ex As Exception
			If entClass Is Nothing Then
				errLog &= "An exception occurred while reading entity with handle " & entHandle.ToString & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			Else
				errLog &= "An exception occurred while reading entity of type '" & entClass.Name & "' with handle " & entHandle.ToString & "." & vbLf & "Exception message: " & ex.Message & vbLf & "Stack trace: " & vbLf & ex.StackTrace & vbLf
			End If
			errLog &= vbLf
			header = ">>80"
			Try
				rdr.ReadUntilTag(header)
			Catch ex2 As Exception
				errLog &= "Tried to skip bad entity but could not find tag: '" & header & "'."
			End Try
			Return Nothing
		End Try
	End Function

	Public Shared Sub Write(ByVal e As IeEntity, ByVal tw As TextWriter, ByVal ioContext As IOContextEnum)
		Dim entClass As cEntity = e.EntityClass
		Const os As Char = "|"c
		' The header always carries the IO index, so the readers take the numeric lookup branch
		' for records written here.
		tw.WriteLine("<<80:" & entClass.IOIndex.ToString)
		'Write only supported properties here
		Dim sb As New StringBuilder

		' The handle is written in every context, even though readers keep it only for file
		' context.
		tw.Write(e.Handle.ToString & os)
		If (ioContext And IOContextEnum.File) Then
			tw.Write(e.Layer.IOIndex.ToString & os)
		Else
			tw.Write(e.Layer.Name & os)
		End If
		' The UI state index is always written; clipboard reads ignore it and use the current
		' state.
		tw.Write(e.EntityUIState.IOIndex.ToString & os)
		tw.Write(e.DisplayHandle.ToString & os)
		' The last core field ends the line, and any layer override block follows on its own
		' lines.
		tw.Write(e.OverrideLayer.ToString & vbLf)
		If e.OverrideLayer Then LayerOverride.Write(e.LayerOverride, tw, ioContext)

		WriteCustomPropertyValues(tw, e)
		CadPanel.WritePropertyValues(tw, e.CadPanel, ioContext, e, entClass.IOPropertyNames)

		' Class-specific data is framed by "<<50" and ">>50" inside the ">>80" record, and a blank
		' line separates records.
		tw.WriteLine("<<50")
		entClass.WriteClassSpecificData(e, tw, ioContext)
		tw.WriteLine(">>50")
		tw.WriteLine(">>80")
		tw.WriteLine()
	End Sub
	''' <summary>
	''' Writes all custom property values of the entity's class as one pipe-separated line, in set
	''' order and then name order within each set.
	''' </summary>
	Public Shared Sub WriteCustomPropertyValues(ByVal sw As TextWriter, ByVal e As eEntity)
		Dim ec As eEntity.cEntity = e.EntityClass
		Dim propertyCount As Integer
		propertyCount = ec.CustomPropertySetCountTotal
		' With no custom properties nothing is written, not even an empty line.
		If propertyCount = 0 Then Return
		Dim sb As New System.Text.StringBuilder
		Dim count As Integer, pi As System.Reflection.PropertyInfo = Nothing, s As String
		For Each cps In ec.CustomPropertySets
			For Each pn In cps.PropertyNames
				' Each value is formatted through the CustomProperty indexer, so a name missing
				' from the store yields the indexer's Nothing result.
				s = GetFormattedValue(e, "CustomProperty(""" & pn & """)", "", False, pi, True, "|"c)
				' A failed property lookup aborts the write with an exception rather than writing
				' a misaligned line.
				If pi Is Nothing Then Throw New Exception("Property '" & pn & "' not found for object of type '" & e.GetType.Name & "'.")
				' A separator follows each value except the last, e.g. three values give "a|b|c".
				sb.Append(s) : count += 1 : If count < propertyCount Then sb.Append("|"c)
			Next
		Next
		sw.WriteLine(sb.ToString)
	End Sub
#End Region
End Class
