Imports MainClassLibrary
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' An entity editor or its subordinate editor must implement this interface in order to get keyboard events.
''' </summary>
Public Interface ItEditor
    Inherits ItTransactor
    ''' <summary>
    ''' Any editor with keyboard commands must implement this.
    ''' </summary>
    ''' <param name="m">A Message struct reference containing the current keyboard message.</param>
    ''' <returns>True if command was processed else false.</returns>
    Function EditorProcessKeyDown(m As Message) As Boolean
End Interface

''' <summary>
''' Any editor that supports an edit by double click should implement this.
''' </summary>
Public Interface ItEditorByDoubleClick
    Inherits ItCommand
    ''' <summary>
    ''' Write-only: the caller sets the double-click arguments before invoking the editor, and they
    ''' cannot be read back through this interface.
    ''' </summary>
    WriteOnly Property MouseDoubleClickArgs As MouseEventArgs

End Interface
