Namespace classes

    ''' <summary>
    ''' Values by string key, in the order they were first added, also readable by that index.
    ''' Add replaces the value of a key that is already there.
    ''' </summary>
    Public Class hsCollection
        Inherits Dictionary(Of String, Object)

        Public Shadows Sub Add(ByVal value As Object, ByVal key As String)
            Me(key) = value
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return Values.ElementAt(index)
            End Get
        End Property
    End Class

    Public Class Trigger
        Inherits hsCollection
    End Class

    Public Class Action
        Inherits hsCollection
    End Class

End Namespace
