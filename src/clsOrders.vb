' Plain data classes that Newtonsoft.Json can fill from a paged list of orders. Orders is the root
' object: it holds links, one Content per order and a Page block. No conversion or checking
' happens here, so each property name has to match its JSON key, ignoring case. Each property's
' type decides which JSON values it can accept.
Imports Newtonsoft.Json

Public Class clsOrders

    ''' <summary>
    ''' Holds one order. A JSON null for a Date, Integer or Boolean property makes deserialization
    ''' fail, because these are non-nullable value types. A missing key leaves the type default,
    ''' such as 0 for licenseHolderId.
    ''' </summary>
    Public Class Content
        Public Property id As String
        Public Property version As Integer
        ''' <summary>
        ''' An Object property accepts any JSON value. Newtonsoft stores null as Nothing, a scalar
        ''' as a primitive such as String, Long or Double, and a nested object or array as a JToken,
        ''' so callers must test the runtime type before casting.
        ''' </summary>
        Public Property externalId As Object
        Public Property customerName As String
        Public Property customerEmail As String
        Public Property endCustomerName As Object
        Public Property creationDate As Date
        Public Property modificationDate As Date
        Public Property dueDate As Date
        Public Property status As String
        Public Property assignedTo As String
        Public Property isFastTrack As Boolean
        Public Property isExternal As Boolean
        Public Property valuationObjectPropertyUnitType As String
        Public Property addressLine1 As String
        Public Property zipCode As String
        Public Property place As String
        Public Property province As Object
        Public Property licenseHolderId As Integer
        Public Property marketValue As Object
        Public Property valuationDateOrder As Object
        Public Property valuationDate As Object
        Public Property projectGeneratedId As Object
        Public Property projectStatus As Object
        Public Property orderRegionKey As Object
        Public Property orderValuationTypeKey As Object
        Public Property orderCaseKey As Object
        Public Property costCategoryKey As Object
        Public Property hourlyRate As Object
        Public Property timeBudget As Object
        Public Property costBudget As Object
        Public Property effectiveWorkHours As Object
        Public Property effectiveTravelHours As Object
        Public Property calculatedCost As Object
        Public Property costCeiling As Object
        Public Property orderBusinessUnitKey As Object
        Public Property orderDate As Object
        Public Property orderPropertyUnitUsage As Object
        Public Property orderDealStructure As Object
        Public Property orderContainerKey As Object
        Public Property offerPrice As Object
        Public Property shallIncome As Object
        Public Property grossYield As Object
        Public Property action As Object
        Public Property tenantMix As Object
        Public Property signingNotes As Object
        Public Property closingNotes As Object
        Public Property cancellationReason As Object
        Public Property cancellationComment As Object
        Public Property nonBindingOfferDate As Object
        Public Property nonBindingOfferMarketValue As Object
        Public Property nonBindingOfferShallIncome As Object
        Public Property nonBindingOfferGrossYield As Object
        Public Property bindingOfferDate As Object
        Public Property bindingOfferMarketValue As Object
        Public Property bindingOfferShallIncome As Object
        Public Property bindingOfferGrossYield As Object
        ''' <summary>
        ''' These are the order's own links, kept apart from the list-level links on Orders.
        ''' </summary>
        Public Property links As List(Of Link)
    End Class

    ''' <summary>
    ''' Holds one link as a rel name and its href.
    ''' </summary>
    Public Class Link
        Public Property rel As String
        Public Property href As String
    End Class

    ''' <summary>
    ''' Holds paging counts for the response. No check ties totalPages to totalElements and size.
    ''' </summary>
    Public Class Page
        Public Property size As Integer
        Public Property totalElements As Integer
        Public Property totalPages As Integer
        Public Property number As Integer
    End Class

    ''' <summary>
    ''' The root type to deserialize the whole response into. content holds one entry per order on
    ''' the current page.
    ''' </summary>
    Public Class Orders
        Public Property links As List(Of Link)
        Public Property content As List(Of Content)
        Public Property page As Page
    End Class
End Class
