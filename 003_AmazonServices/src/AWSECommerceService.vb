Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' SOAP client of the book web service (document/literal); the classes below travel in its
''' namespace. Its address is the appSettings value "AWSECommerceService" of the host program's
''' config file.
''' </summary>
<WebServiceBinding(Name:="AWSECommerceServiceBinding", [Namespace]:=AWSECommerceService.NS)> _
Public Class AWSECommerceService
    Inherits SoapHttpClientProtocol

    ''' <summary>
    ''' Namespace of the binding and of the ItemLookup and ItemSearch body elements and their
    ''' responses; the local book service in stubs/BookService imports the same namespace to read
    ''' requests and write answers, so both sides must keep it identical.
    ''' </summary>
    Public Const NS As String = "http://webservices.amazon.com/AWSECommerceService/2005-10-05"

    ' Read once before any instance is made: under Mono the base constructor turns the
    ' configuration over to ASP.NET's, which has no appSettings outside a web site.
    Private Shared ReadOnly Address As String = System.Configuration.ConfigurationManager.AppSettings("AWSECommerceService")

    ''' <summary>
    ''' Every instance takes its address from the shared field, which is read once for the
    ''' application domain; the unreachable-service test gets a different address only by running in
    ''' a new domain with its own config file.
    ''' </summary>
    Public Sub New()
        Me.Url = Address
    End Sub

    ''' <summary>
    ''' Literal use with Bare parameters makes the body parameter itself the whole SOAP body
    ''' element, named by its XmlElement attribute; the returned ItemLookupResponse element is
    ''' deserialized the same way.
    ''' </summary>
    <SoapDocumentMethod("http://soap.amazon.com", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function ItemLookup(<XmlElement("ItemLookup", [Namespace]:=NS)> ByVal body As ItemLookup) _
        As <XmlElement("ItemLookupResponse", [Namespace]:=NS)> ItemLookupResponse
        ' Invoke returns the return value followed by any ByRef values; there are no ByRef
        ' parameters here, so element 0 is the response.
        Return CType(Me.Invoke("ItemLookup", New Object() {body})(0), ItemLookupResponse)
    End Function

    ''' <summary>
    ''' Same SOAP shape as ItemLookup, but the body and response elements are named ItemSearch and
    ''' ItemSearchResponse.
    ''' </summary>
    <SoapDocumentMethod("http://soap.amazon.com", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)> _
    Public Function ItemSearch(<XmlElement("ItemSearch", [Namespace]:=NS)> ByVal body As ItemSearch) _
        As <XmlElement("ItemSearchResponse", [Namespace]:=NS)> ItemSearchResponse
        Return CType(Me.Invoke("ItemSearch", New Object() {body})(0), ItemSearchResponse)
    End Function
End Class

''' <summary>
''' XmlElement on an array writes one Request element per entry, with no wrapping element; the book
''' service answers one Items element per Request, in the same order.
''' </summary>
Public Class ItemLookup
    Public SubscriptionId As String
    <XmlElement("Request")> Public Request() As ItemLookupRequest
End Class

''' <summary>
''' Each ItemId is matched against an item's ASIN by the book service; several ids can be sent in
''' one request.
''' </summary>
Public Class ItemLookupRequest
    <XmlElement("ItemId")> Public ItemId() As String
    <XmlElement("ResponseGroup")> Public ResponseGroup() As String
End Class

Public Class ItemLookupResponse
    <XmlElement("Items")> Public Items() As Items
End Class

Public Class ItemSearch
    Public SubscriptionId As String
    <XmlElement("Request")> Public Request() As ItemSearchRequest
End Class

''' <summary>
''' Fields left Nothing are not written to the request. The book service filters by BrowseNode, then
''' by the Power terms when Power is given; otherwise it filters by each of Author, Title and
''' Keywords that is present. A Sort of "salesrank" orders the results.
''' </summary>
Public Class ItemSearchRequest
    Public Author As String
    Public BrowseNode As String
    Public Keywords As String
    Public Power As String
    <XmlElement("ResponseGroup")> Public ResponseGroup() As String
    Public SearchIndex As String
    Public Sort As String
    Public Title As String
End Class

Public Class ItemSearchResponse
    <XmlElement("Items")> Public Items() As Items
End Class

Public Class Items
    <XmlElement("Item")> Public Item() As Item
End Class

''' <summary>
''' SalesRank stays text here; the book service parses it as an integer for sorting, and items that
''' lack it go last.
''' </summary>
Public Class Item
    Public ASIN As String
    Public DetailPageURL As String
    Public SalesRank As String
    Public SmallImage As Image
    Public MediumImage As Image
    Public LargeImage As Image
    Public ItemAttributes As ItemAttributes
    Public Offers As Offers
    Public CustomerReviews As CustomerReviews
End Class

Public Class Image
    Public URL As String
End Class

''' <summary>
''' Repeated Author elements become the array entries, one per author.
''' </summary>
Public Class ItemAttributes
    <XmlElement("Author")> Public Author() As String
    Public Binding As String
    Public ListPrice As Price
    Public PublicationDate As String
    Public Publisher As String
    Public Title As String
End Class

Public Class Price
    Public FormattedPrice As String
End Class

Public Class Offers
    <XmlElement("Offer")> Public Offer() As Offer
End Class

Public Class Offer
    <XmlElement("OfferListing")> Public OfferListing() As OfferListing
End Class

Public Class OfferListing
    Public Price As Price
End Class

Public Class CustomerReviews
    Public AverageRating As Decimal
    Public TotalReviews As Integer
End Class
