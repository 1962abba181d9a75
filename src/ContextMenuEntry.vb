Imports System.Drawing
''' <summary>
''' A context menu entry registered for one kind of grid.
''' </summary>
Public Class ContextMenuEntry
    Public EntryKey As String
    Public Icon As Image
    Public Caption As String
    Public GridType As enumGridTypes
End Class
