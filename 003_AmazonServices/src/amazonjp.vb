' Looks up books through the AWSECommerceService web service by ISBN, by browse node sorted by
' sales rank, or by author, title, keywords or a power query, and returns the results as a
' DataView for binding. Each search builds a request with the same list of response groups and
' wraps it in an ItemLookup or ItemSearch that carries the subscription id. It then calls the
' service with a five-second timeout and discards any exception, so a failed call returns Nothing.
' A response goes to GetDataView, which fills a table built by CreateDataTable with one row per
' non-null item and uses fallback text or a local image path for some missing fields.
Imports System
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Public Class AmazonJP
    ''' <summary>
    ''' All three search methods put this value in the SubscriptionId of the wrapper they send.
    ''' </summary>
    Private Const SubscriptionId As String = "YOUR_SUBSCRIPTION_ID"
    Public Shared Function SearchBookByISBN(ByVal isbn As String) As DataView
        ' A null ISBN returns Nothing without calling the service, but an empty string is still
        ' sent.
        If (isbn Is Nothing) Then
            Return Nothing
        End If

        Dim service As AWSECommerceService = New AWSECommerceService
        Dim request As ItemLookupRequest = New ItemLookupRequest
        With request
            ' ItemId takes an array, and only this single ISBN goes into it.
            .ItemId = New String() {isbn}
            ' All three searches request the same groups, so GetDataView can find images, offers,
            ' sales rank and reviews in the items whichever search produced them.
            .ResponseGroup = New String() {"Small", "Medium", "Large", "Images", "ItemAttributes", _
                                    "OfferFull", "SalesRank", "Reviews"}
        End With

        Dim itemLookup As ItemLookup = New ItemLookup
        With itemLookup
            .SubscriptionId = SubscriptionId
            ' The wrapper takes an array of requests, and only this one is sent.
            .Request = New ItemLookupRequest() {request}
        End With

        ' It starts as Nothing so that a call that throws leaves it Nothing for the check below.
        Dim response As ItemLookupResponse = Nothing
        Try
            ' The timeout is in milliseconds, so 5000 is five seconds. The empty Catch swallows
            ' any exception from the call, and the caller sees only a Nothing result.
            service.Timeout = 5000
            response = service.ItemLookup(itemLookup)
        Catch
        End Try
        If (response Is Nothing) Then
            Return Nothing
        End If
        ' Only the first entry of Items is converted. If its Item array is Nothing, GetDataView
        ' returns an empty view that still has all its columns.
        Return GetDataView(response.Items(0).Item)
    End Function
    ''' <summary>
    ''' Unlike the other two searches, this method passes the browse node id on without a null
    ''' check.
    ''' </summary>
    Public Shared Function SearchBooksByNode(ByVal CategoryId As String) As DataView
        Dim service As AWSECommerceService = New AWSECommerceService
        Dim request As ItemSearchRequest = New ItemSearchRequest
        With request
            .SearchIndex = "Books"
            ' The results come back ordered by sales rank.
            .Sort = "salesrank"
            .ResponseGroup = New String() {"Small", "Medium", "Large", "Images", "ItemAttributes", _
                                           "OfferFull", "SalesRank", "Reviews"}
            .BrowseNode = CategoryId
        End With

        Dim itemSearch As ItemSearch = New ItemSearch
        With itemSearch
            .SubscriptionId = SubscriptionId
            .Request = New ItemSearchRequest() {request}
        End With

        Dim response As ItemSearchResponse = Nothing
        Try
            service.Timeout = 5000
            response = service.ItemSearch(itemSearch)
        Catch
        End Try
        If (response Is Nothing) Then
            Return Nothing
        End If
        Return GetDataView(response.Items(0).Item)
    End Function
    Public Shared Function SearchBooks( _
        ByVal Author As String, ByVal Title As String, _
        ByVal Keywords As String, ByVal PowerSearch As String) As DataView

        ' The method returns Nothing only when all four criteria are null, and any one non-null
        ' value is enough to run a search.
        If (PowerSearch Is Nothing AndAlso _
            Author Is Nothing AndAlso _
            Title Is Nothing AndAlso _
            Keywords Is Nothing) Then

            Return Nothing
        End If

        Dim service As AWSECommerceService = New AWSECommerceService
        Dim request As ItemSearchRequest = New ItemSearchRequest
        With request
            .SearchIndex = "Books"
            .ResponseGroup = New String() {"Small", "Medium", "Large", "Images", "ItemAttributes", _
                                           "OfferFull", "SalesRank", "Reviews"}

            ' When PowerSearch is set, Author, Title and Keywords are ignored. Otherwise every
            ' non-null one of them goes into the same request.
            If (PowerSearch IsNot Nothing) Then
                .Power = PowerSearch
            Else
                If (Author IsNot Nothing) Then
                    .Author = Author
                End If
                If (Title IsNot Nothing) Then
                    .Title = Title
                End If
                If (Keywords IsNot Nothing) Then
                    .Keywords = Keywords
                End If
            End If
        End With

        Dim itemSearch As ItemSearch = New ItemSearch
        With itemSearch
            .SubscriptionId = SubscriptionId
            .Request = New ItemSearchRequest() {request}
        End With

        Dim response As ItemSearchResponse = Nothing
        Try
            service.Timeout = 5000
            response = service.ItemSearch(itemSearch)
        Catch
        End Try

        ' The result follows the same rule as the other searches: a failed or timed-out call
        ' returns Nothing, and a success returns the view of the first item set.
        If (response Is Nothing) Then
            Return Nothing
        End If
        Return GetDataView(response.Items(0).Item)
    End Function
    '-----------------------------------------------------------------------
    '   Builds a dataview from result items
    '-----------------------------------------------------------------------
    Public Shared Function GetDataView(ByVal results() As Item) As DataView
        ' A seed of 1 numbers the rows 1, 2, 3 and so on in the order the service returned the
        ' items.
        Dim dt As DataTable = CreateDataTable(1)
        If (Not (results Is Nothing)) Then
            For Each item As Item In results
                ' Null entries are skipped, so they add no row and use up no AutoID number.
                If (Not (item Is Nothing)) Then
                    Dim dr As DataRow = dt.NewRow()
                    ' ASIN, SalesRank, AmazonURL and Binding stay DBNull when missing. The image
                    ' and text fields below get fallback values instead.
                    If Not item.ASIN Is Nothing Then
                        dr("ASIN") = item.ASIN
                    End If
                    If Not item.SalesRank Is Nothing Then
                        dr("SalesRank") = item.SalesRank
                    End If
                    If Not item.DetailPageURL Is Nothing Then
                        dr("AmazonURL") = item.DetailPageURL
                    End If
                    If Not item.SmallImage Is Nothing Then
                        dr("SmallImage") = item.SmallImage.URL
                    Else
                        ' Missing cover images point to a relative path inside the site.
                        dr("SmallImage") = "images/NoBookCover.jpg"
                    End If
                    If Not item.MediumImage Is Nothing Then
                        dr("MediumImage") = item.MediumImage.URL
                    Else
                        dr("MediumImage") = "images/NoBookCover.jpg"
                    End If
                    If Not item.LargeImage Is Nothing Then
                        dr("LargeImage") = item.LargeImage.URL
                    Else
                        dr("LargeImage") = "images/NoBookCover.jpg"
                    End If
                    ' ItemAttributes is read directly here, and only its individual fields are
                    ' checked for Nothing.
                    If Not item.ItemAttributes.Binding Is Nothing Then
                        dr("Binding") = item.ItemAttributes.Binding
                    End If
                    If Not item.ItemAttributes.PublicationDate Is Nothing Then
                        dr("PublicationDate") = item.ItemAttributes.PublicationDate
                    Else
                        dr("PublicationDate") = "No PublicationDate"
                    End If
                    If Not item.ItemAttributes.Publisher Is Nothing Then
                        dr("Publisher") = item.ItemAttributes.Publisher
                    Else
                        dr("Publisher") = "No Publisher"
                    End If
                    If Not item.ItemAttributes.ListPrice Is Nothing Then
                        dr("ListPrice") = item.ItemAttributes.ListPrice.FormattedPrice
                    Else
                        dr("ListPrice") = "Not Listed"
                    End If
                    If Not item.ItemAttributes.Title Is Nothing Then
                        dr("Title") = item.ItemAttributes.Title
                    Else
                        dr("Title") = "No Title"
                    End If
                    If Not item.ItemAttributes.Author Is Nothing Then
                        ' Only the first author is kept, so a book with two authors shows just the
                        ' first.
                        dr("Author") = item.ItemAttributes.Author(0)
                    Else
                        dr("Author") = "No Author"
                    End If
                    ' AmazonPrice comes from the first listing of the first offer. "Not Listed" is
                    ' written only when that listing exists but has no Price. If the offers, the
                    ' offer array or the listing array is Nothing, the column stays DBNull.
                    If Not item.Offers Is Nothing Then
                        Dim offers() As Offer = item.Offers.Offer
                        If Not offers Is Nothing Then
                            If Not offers(0).OfferListing Is Nothing Then
                                If Not offers(0).OfferListing(0).Price Is Nothing Then
                                    dr("AmazonPrice") = offers(0).OfferListing(0).Price.FormattedPrice
                                Else
                                    dr("AmazonPrice") = "Not Listed"
                                End If
                            End If
                        End If
                    End If
                    If Not item.CustomerReviews Is Nothing Then
                        ' Both review figures are stored as text through ToString, matching the
                        ' string columns of the table.
                        dr("AverageRating") = item.CustomerReviews.AverageRating.ToString()
                        dr("TotalReviews") = item.CustomerReviews.TotalReviews.ToString()
                    End If
                    dt.Rows.Add(dr)
                End If
            Next
        End If
        ' The view wraps the filled table with no sort or filter, so rows appear in the order they
        ' were added.
        Return New DataView(dt)
    End Function

    '-----------------------------------------------------------------------
    '   Creates a datatable with autonumber and necessary columns.
    '-----------------------------------------------------------------------
    Public Shared Function CreateDataTable(ByVal seed As Integer) As DataTable
        ' Every column except AutoID is a string, so prices and ranks are kept as the formatted
        ' text the service supplied.
        Dim datatable As DataTable = New DataTable
        With datatable.Columns
            Dim col1 As DataColumn = New DataColumn("AutoID", GetType(Integer))
            col1.AutoIncrement = True
            ' The caller picks the first AutoID value, and each added row increases it by 1.
            col1.AutoIncrementSeed = seed
            col1.AutoIncrementStep = 1
            .Add(col1)
            .Add(New DataColumn("ASIN", GetType(String)))
            .Add(New DataColumn("SmallImage", GetType(String)))
            .Add(New DataColumn("MediumImage", GetType(String)))
            .Add(New DataColumn("LargeImage", GetType(String)))
            .Add(New DataColumn("AmazonURL", GetType(String)))
            .Add(New DataColumn("Title", GetType(String)))
            .Add(New DataColumn("Author", GetType(String)))
            .Add(New DataColumn("ListPrice", GetType(String)))
            .Add(New DataColumn("SalesRank", GetType(String)))
            .Add(New DataColumn("PublicationDate", GetType(String)))
            .Add(New DataColumn("Publisher", GetType(String)))
            .Add(New DataColumn("Binding", GetType(String)))
            .Add(New DataColumn("AverageRating", GetType(String)))
            .Add(New DataColumn("TotalReviews", GetType(String)))
            .Add(New DataColumn("ProductGroup", GetType(String)))
            .Add(New DataColumn("AmazonPrice", GetType(String)))
        End With
        Return datatable
    End Function

End Class
