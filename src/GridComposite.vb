Imports System.Windows.Forms
''' <summary>
''' A grid of the host's current view with the kind of grid it is.
''' </summary>
Public Class GridComposite
    Public Grid As Control
    Public GridType As enumGridTypes
End Class
