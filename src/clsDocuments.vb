''' <summary>
''' JSON shape of an order's documents list (GET orders/{id}/documents): Root is the type to deserialize into.
''' </summary>
Public Class clsDocuments
    Public Class Content
        Public Property fileId As Long
        Public Property name As String
        Public Property documentType As String
        ''' <summary>
        ''' Nothing when the key is absent or null.
        ''' </summary>
        Public Property comments As String
    End Class

    Public Class Root
        Public Property content As List(Of Content)
    End Class
End Class
