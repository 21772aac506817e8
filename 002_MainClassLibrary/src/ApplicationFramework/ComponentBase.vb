Imports System.IO
Imports System.Reflection

Namespace ApplicationFramework

    ''' <summary>
    ''' Base of the non-graphical components of a document (members of a ComponentDictionary): a
    ''' validated name, a description, a status with its validation log, and Open/Close around a
    ''' batch of edits, during which Changed is held back and raised once at Close. The shared
    ''' WriteTable and ReadTable put a whole dictionary of components into a document file.
    ''' </summary>
    Public MustInherit Class ComponentBase
        Implements IComponent

#Region "Declarations"

        Public Event Changed As ObjectChangedEventHandler Implements IComponent.Changed
        Public Event Deleted As EventHandler Implements IComponent.Deleted
        Public Event NameValidated As ValidatingEventHandler Implements IComponent.NameValidated
        Public Event NameValidating As ValidatingEventHandler Implements IComponent.NameValidating

        Protected lDescription As String = ""
        Protected lIsValid As Boolean
        Protected lName As String = ""
        Protected lStatus As String = ""
        Protected lUpdateStatusOnChange As Boolean
        Protected lValidationLog As String = ""
        Private lIsOpen As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Up to 200 characters, without the pipe character, which separates the columns of a
        ''' table in the file. Changed is raised even when the value is the same.
        ''' </summary>
        Public Overridable Property Description As String Implements IComponent.Description
            Get
                Return lDescription
            End Get
            Set(value As String)
                If value IsNot Nothing AndAlso value.Contains("|") Then Throw New Exception("Description cannot contain the pipe '|' character.")
                If value IsNot Nothing AndAlso value.Length > 200 Then Throw New Exception("Description must be less than (" & (200).ToString & ") characters.")
                lDescription = value
                OnChanged(New ObjectChangedEventArgs(Me, "Description"))
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return lIsOpen
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean Implements IComponent.IsValid
            Get
                Return lIsValid
            End Get
        End Property

        ''' <summary>
        ''' The new name is stored before NameValidating is raised, so handlers (the dictionary
        ''' holding the component) see it; a handler that cancels puts the old name back.
        ''' </summary>
        Public Property Name As String Implements IComponent.Name
            Get
                Return lName
            End Get
            Set(value As String)
                Dim args As New ValidatingEventArgs(lName, value)
                lName = value
                RaiseEvent NameValidating(Me, args)
                If args.Cancel Then
                    lName = CStr(args.OldValue)
                Else
                    RaiseEvent NameValidated(Me, args)
                    OnChanged(New ObjectChangedEventArgs(Me, "Name"))
                End If
            End Set
        End Property

        Public Property Status As String Implements IComponent.Status
            Get
                Return lStatus
            End Get
            Protected Set(value As String)
                lStatus = value
            End Set
        End Property

        ''' <summary>
        ''' When True, every change runs UpdateStatus before Changed is raised.
        ''' </summary>
        Public Property UpdateStatusOnChange As Boolean Implements IComponent.UpdateStatusOnChange
            Get
                Return lUpdateStatusOnChange
            End Get
            Protected Set(value As Boolean)
                lUpdateStatusOnChange = value
            End Set
        End Property

        Public Property ValidationLog As String Implements IComponent.ValidationLog
            Get
                Return lValidationLog
            End Get
            Set(value As String)
                lValidationLog = value
            End Set
        End Property

#End Region

#Region "Methods"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns False without raising anything when not open. Otherwise the held-back change is
        ''' raised once and the status and validity after it are returned.
        ''' </summary>
        Public Function Close(Optional ByRef status As String = "") As Boolean Implements IComponent.Close
            If Not lIsOpen Then Return False
            lIsOpen = False
            OnChanged(New ObjectChangedEventArgs(Me))
            status = lStatus
            Return lIsValid
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComponent.CompareTo
            Return String.Compare(lName, CType(obj, IComponent).Name)
        End Function

        Protected Sub Dictionary_Changed(ByVal sender As Object, ByVal e As ListChangedEventArgs) Implements IComponent.Dictionary_Changed
            Dim list As IBindingList = sender
            Select Case e.ListChangedType
                Case ListChangedType.AddItems, ListChangedType.RemoveItems, ListChangedType.Reset, ListChangedType.ReplaceItem
                    OnChanged(New ObjectChangedEventArgs(Me, list.Name))
                Case ListChangedType.ItemChanged
                    OnChanged(New ObjectChangedEventArgs(Me, list.Name, e.ItemChangedArgs))
            End Select
        End Sub

        Public Sub NotifyDeleted() Implements IComponent.NotifyDeleted
            RaiseEvent Deleted(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Validity is cleared on every change. While open nothing more happens; otherwise the
        ''' status is updated (if asked) before Changed is raised.
        ''' </summary>
        Protected Overridable Sub OnChanged(ByVal e As ObjectChangedEventArgs)
            lIsValid = False
            If lIsOpen Then Exit Sub
            If lUpdateStatusOnChange Then UpdateStatus()
            RaiseEvent Changed(Me, e)
        End Sub

        Public Sub Open() Implements IComponent.Open
            lIsOpen = True
        End Sub

        ''' <summary>
        ''' Clears the validation log, then lets the derived class set Status, lIsValid and the log.
        ''' </summary>
        Public Sub UpdateStatus() Implements IComponent.UpdateStatus
            lValidationLog = ""
            UpdateStatusLocal()
        End Sub

        Protected Overridable Sub UpdateStatusLocal()
        End Sub

#End Region

#Region "I/O"

        ''' <summary>
        ''' The properties written as columns of a table, after Name and Description. Nothing
        ''' means none.
        ''' </summary>
        Protected Overridable ReadOnly Property IOPropertyNames As String() Implements IComponent.IOPropertyNames
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reads what WriteSpecialData wrote, after all rows of the table are read.
        ''' </summary>
        Public Overridable Sub ReadSpecialData(ByVal sr As IO1.Rdr) Implements IComponent.ReadSpecialData
        End Sub

        ''' <summary>
        ''' Sets a table column whose property cannot be set from its text (e.g. a reference to
        ''' another component by name).
        ''' </summary>
        Public Overridable Sub SetCustomTableProperty(ByVal propertyName As String, ByVal propertyValue As String) Implements IComponent.SetCustomTableProperty
        End Sub

        Public Overridable Sub WriteSpecialData(ByVal sw As StreamWriter) Implements IComponent.WriteSpecialData
        End Sub

        ''' <summary>
        ''' Adds one line to the validation log of component (a document, a component or an entity
        ''' component).
        ''' </summary>
        Public Shared Sub AddLogLine(ByVal component As IComponent, ByVal line As String)
            component.ValidationLog &= line & vbLf
        End Sub

        ''' <summary>
        ''' Gives the format in which a column of the given type is written, so that numbers and
        ''' vectors read back exactly ("R"; a vector is written comma separated, as Vector2d.Parse
        ''' reads it), and returns the column's header text, with the delimiter before every column
        ''' but the first.
        ''' </summary>
        Public Shared Function GetColumnData(ByVal propertyName As String, ByVal type As Type, ByVal index As Integer, ByRef format As String) As String
            If type Is GetType(Double) OrElse type Is GetType(Single) OrElse type.IsSubclassOf(GetType(VectorBase)) Then
                format = "R"
            Else
                format = ""
            End If
            If index = 0 Then Return propertyName
            Return "|" & propertyName
        End Function

        ''' <summary>
        ''' Writes the dictionary found at propertyPath on parent: "Table = path", "Count = n" and,
        ''' when n &gt; 0, a header line of column names (Name, Description and the IOPropertyNames of
        ''' the items), one row per item with the values separated by "|", then the special data of
        ''' each item in the same order.
        ''' </summary>
        Public Shared Sub WriteTable(ByVal sw As StreamWriter, ByVal parent As Object, ByVal propertyPath As String)
            Dim dict As IComponentDictionary = Reflection.GetPropertyValue(parent, propertyPath)
            sw.WriteLine("Table = " & propertyPath)
            sw.WriteLine("Count = " & dict.Count.ToString)
            If dict.Count > 0 Then
                Dim first As IComponent = CType(dict, IList)(0)
                Dim cols As New List(Of String)({"Name", "Description"})
                If first.IOPropertyNames IsNot Nothing Then cols.AddRange(first.IOPropertyNames)
                Dim formats(cols.Count - 1) As String
                Dim header As String = ""
                For i As Integer = 0 To cols.Count - 1
                    Dim pi As PropertyInfo = Reflection.GetPropertyInfo(first, cols(i))
                    header &= GetColumnData(cols(i), pi.PropertyType, i, formats(i))
                Next i
                sw.WriteLine(header)
                For Each item As IComponent In dict
                    For i As Integer = 0 To cols.Count - 1
                        If i > 0 Then sw.Write("|")
                        sw.Write(Reflection.GetFormattedValue(item, cols(i), formats(i), False, Nothing, True, "|"c))
                    Next i
                    sw.WriteLine()
                Next item
                For Each item As IComponent In dict
                    item.WriteSpecialData(sw)
                Next item
            End If
            sw.WriteLine()
        End Sub

        ''' <summary>
        ''' Reads a table written by WriteTable, after its "Table = path" line, into the dictionary
        ''' at propertyPath on parent. Columns are matched by the header, so a file may hold them in
        ''' another order. With updateExisting, a row whose name is already in the dictionary sets
        ''' that item; other rows add a new item from the dictionary's GetNew. A column whose
        ''' property cannot be set from text goes to SetCustomTableProperty; a value the property
        ''' does not accept is left out and reported in the validation log of parent.
        ''' </summary>
        Public Shared Sub ReadTable(ByVal sr As IO1.Rdr, ByVal parent As Object, ByVal propertyPath As String, ByVal updateExisting As Boolean)
            Dim dict As IComponentDictionary = Reflection.GetPropertyValue(parent, propertyPath)
            Dim n As Integer = Integer.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))
            If n = 0 Then Return
            Dim cols() As String = sr.ReadBlankLines.Split("|"c)
            Dim items As New List(Of IComponent)
            For k As Integer = 1 To n
                Dim vals() As String = Reflection.SplitPropertyValues(sr, "|"c)
                Dim item As IComponent
                If updateExisting AndAlso dict.ContainsKey(vals(0)) Then
                    item = dict(vals(0))
                Else
                    item = dict.GetNew()
                    dict.Add(item)
                End If
                ' The columns are set as one edit; an item the caller holds open stays open.
                Dim wasOpen As Boolean = CObj(item).IsOpen
                If Not wasOpen Then item.Open()
                For i As Integer = 0 To cols.Length - 1
                    If cols(i) = "Name" AndAlso item.Name = vals(i) Then Continue For
                    Dim pi As PropertyInfo = Reflection.GetPropertyInfo(item, cols(i))
                    If pi IsNot Nothing AndAlso Reflection.IsAssignableFromString(pi.PropertyType) Then
                        If Not Reflection.SetPropertyValue(item, cols(i), CObj(vals(i))) Then
                            AddLogLine(parent, propertyPath & ": '" & item.Name & "', " & cols(i) & " could not be set to '" & vals(i) & "'.")
                        End If
                    Else
                        item.SetCustomTableProperty(cols(i), vals(i))
                    End If
                Next i
                If Not wasOpen Then item.Close()
                items.Add(item)
            Next k
            For Each item As IComponent In items
                item.ReadSpecialData(sr)
            Next item
        End Sub

#End Region

    End Class

End Namespace
