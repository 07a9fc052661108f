''' <summary>
''' JSON shape of a user (the href of an order's valuator or reviewer link): Root is the type to deserialize into.
''' </summary>
Public Class clsUser
    Public Class Root
        Public Property firstName As String
        Public Property lastName As String
    End Class
End Class
