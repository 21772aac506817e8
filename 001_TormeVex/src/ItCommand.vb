Imports System.Drawing
''' <summary>
''' An entity command or editor must implement this for a consistant user interface.
''' </summary>
Public Interface ItCommand
    Inherits ItTransactor
    ''' <summary>
    ''' Raised so that a user interface can refresh the command's state when Enabled changes.
    ''' </summary>
    Event EnabledChanged As EventHandler

    ''' <summary>
    ''' The value of Category suggests how or the category into which the command should be placed.
    ''' </summary>
    ''' <value>0 - Editors, 1 - Tools, 2 - Macros, Other - Future support.</value>
    ReadOnly Property Category As Integer
    ReadOnly Property Commands As String()
    Property Enabled As Boolean
    ReadOnly Property Icon As Bitmap
    ReadOnly Property TipText As String

End Interface
