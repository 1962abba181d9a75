''' <summary>
''' Stand-in for the add-on's licence check. No key exists here, so every copy is unlicensed.
''' </summary>
Public Class Licenser

    Public ReadOnly Property Licensed As Boolean
        Get
            Return False
        End Get
    End Property

End Class
