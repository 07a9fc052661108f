''' <summary>
''' Holds an order record as a tree of property-only classes with no behaviour. Root is the top node
''' and references one Details, ValuationObject, CostControlling, Finalization, NonBindingOffer and
''' BindingOffer, plus a list of Link entries; ValuationObject in turn holds an Address. No class
''' initialises its members, so every nested object, the links list and each String property stays
''' Nothing until a caller assigns it, and code walking down from Root must check each level.
''' Members typed Object carry no compile-time type, so readers must test or convert them before
''' use.
''' </summary>
Public Class clsOrder
    Public Class Address
        Public Property addressLine1 As String
        ''' <summary>
        ''' Unlike the String lines beside it, addressLine2 and province are Object, so they can
        ''' hold any value and need a conversion before string handling.
        ''' </summary>
        Public Property addressLine2 As Object
        Public Property zipCode As String
        Public Property place As String
        Public Property province As Object
        Public Property countryIsoCode As String
    End Class

    ''' <summary>
    ''' Has the same four members as NonBindingOffer but is a separate type, so moving values
    ''' between the two means copying each member.
    ''' </summary>
    Public Class BindingOffer
        Public Property datetime As Object
        Public Property marketValue As Object
        Public Property shallIncome As Object
        Public Property grossYield As Object
    End Class

    Public Class CostControlling
        Public Property orderCostCategoryKey As Object
        Public Property effectiveWorkHours As Object
        Public Property effectiveTravelHours As Object
        Public Property calculatedCost As Object
        Public Property timeBudget As Object
        Public Property cost As Object
        Public Property hourlyRate As Object
    End Class

    Public Class Details
        ''' <summary>
        ''' Boolean properties default to False, so an order where this was never set cannot be told
        ''' apart from one explicitly marked False.
        ''' </summary>
        Public Property isFastTrack As Boolean
        Public Property isExternal As Boolean
        Public Property orderRegionKey As Object
        Public Property orderValuationTypeKey As Object
        Public Property orderCaseKey As Object
        Public Property valuationDateOrder As Object
        ''' <summary>
        ''' Kept as String rather than Date, so nothing here parses or checks its format; any
        ''' comparison by date needs a parse first.
        ''' </summary>
        Public Property dueDate As String
        Public Property lastValuation As Object
        Public Property lastVisited As Object
        Public Property lastVisitor As Object
        Public Property customerName As String
        Public Property customerExternalId As Object
        Public Property customerEmail As String
        Public Property endCustomerName As Object
        Public Property endCustomerExternalId As Object
        Public Property contactName As Object
        Public Property contactComments As Object
        Public Property currency As String
        Public Property costCeiling As Object
        Public Property comments As Object
        Public Property orderBusinessUnitKey As Object
        Public Property orderContainerKey As Object
        Public Property orderDate As Object
        Public Property orderPropertyUnitUsage As Object
        Public Property orderDealStructure As Object
        Public Property offerPrice As Object
        Public Property shallIncome As Object
        Public Property grossYield As Object
    End Class

    Public Class Finalization
        Public Property signingNotes As Object
        Public Property closingNotes As Object
        Public Property cancellationReason As Object
        Public Property cancellationComment As Object
    End Class

    Public Class Link
        Public Property rel As String
        Public Property href As String
    End Class

    Public Class NonBindingOffer
        Public Property datetime As Object
        Public Property marketValue As Object
        Public Property shallIncome As Object
        Public Property grossYield As Object
    End Class

    Public Class Root
        Public Property id As String
        Public Property externalId As Object
        ''' <summary>
        ''' Integer defaults to 0 when never assigned.
        ''' </summary>
        Public Property version As Integer
        Public Property status As String
        Public Property action As Object
        Public Property details As Details
        Public Property valuationObject As ValuationObject
        Public Property costControlling As CostControlling
        Public Property finalization As Finalization
        Public Property nonBindingOffer As NonBindingOffer
        Public Property bindingOffer As BindingOffer
        ''' <summary>
        ''' Date is a value type, so an unset creation or modification date reads as Date.MinValue,
        ''' never Nothing.
        ''' </summary>
        Public Property creationDate As Date
        Public Property modificationDate As Date
        Public Property orderStatusContext As String
        Public Property publicLink As String
        ''' <summary>
        ''' A String at this level, while the offer classes hold marketValue as Object; nothing ties
        ''' this value to marketValueCurrency or to the offers.
        ''' </summary>
        Public Property marketValue As String
        Public Property marketValueCurrency As String
        Public Property assignedTo As String
        ''' <summary>
        ''' Starts as Nothing, so a For Each over it throws NullReferenceException unless a list was
        ''' assigned; nothing stops two Link entries sharing the same rel.
        ''' </summary>
        Public Property links As List(Of Link)
    End Class

    Public Class ValuationObject
        Public Property externalId As Object
        Public Property ownershipType As String
        Public Property propertyUnitType As String
        Public Property address As Address
        Public Property parcelNumber As Object
        Public Property condominiumOwnershipNumber As Object
        Public Property landPlotArea As Object
        Public Property landPlotPricePerArea As Object
        Public Property usableArea As Object
        Public Property buildingPricePerUsableArea As Object
        Public Property transactionValue As Object
        Public Property transactionDate As Object
        ''' <summary>
        ''' Like the Details flags, reads False both when set False and when never set.
        ''' </summary>
        Public Property isLeaseholdAvailable As Boolean
        Public Property constructionYear As Object
        Public Property tenantMix As Object
    End Class


End Class
