''' <summary>
''' JSON shape of an order's attributes (GET orders/{id}/attributes): Root is the type to deserialize into.
''' </summary>
Public Class clsAttributes
    Public Class Attribute
        Public Property key As String
        Public Property value As String
    End Class

    Public Class Root
        Public Property attributes As List(Of Attribute)
    End Class
End Class
