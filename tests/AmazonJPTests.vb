Imports System.IO
Imports AmazonServices
Imports Xunit

''' <summary>
''' AmazonJP against the book service stand-in of stubs/BookService on 127.0.0.1:8731.
''' </summary>
Public Class AmazonJPTests
    ''' <summary>
    ''' Reads one column of every row, in the view's order, as strings, so the assertions check both
    ''' the values and their order.
    ''' </summary>
    Private Shared Function Column(ByVal books As DataView, ByVal name As String) As String()
        Return books.Cast(Of DataRowView)().Select(Function(row) row(name).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub SearchBookByISBN_GivesThatBook()
        Dim books As DataView = AmazonJP.SearchBookByISBN("4000000011")

        Assert.Equal(1, books.Count)
        ' Rows are numbered from 1 in the AutoID column.
        Assert.Equal(1, books(0)("AutoID"))
        Assert.Equal("はじめてのプログラミング", books(0)("Title"))
        Assert.Equal("山田太郎", books(0)("Author"))
        ' Prices, rating and rank are compared as the strings the view holds, so their formatting
        ' counts.
        Assert.Equal("￥2,100", books(0)("ListPrice"))
        Assert.Equal("￥1,995", books(0)("AmazonPrice"))
        Assert.Equal("120", books(0)("SalesRank"))
        Assert.Equal("4.5", books(0)("AverageRating"))
        Assert.Equal("12", books(0)("TotalReviews"))
        Assert.Equal("http://books.example.jp/images/4000000011.l.jpg", books(0)("LargeImage"))
    End Sub

    <Fact>
    Public Sub SearchBookByISBN_UnknownIsbnGivesNoRows_NothingGivesNothing()
        ' An unknown ISBN still gets an answer from the service, so the result is an empty view;
        ' only Nothing as the ISBN gives Nothing.
        Assert.Equal(0, AmazonJP.SearchBookByISBN("9999999999").Count)
        Assert.Null(AmazonJP.SearchBookByISBN(Nothing))
    End Sub

    <Fact>
    Public Sub SearchBooksByNode_GivesTheNodesBooks_BestSalesRankFirst()
        ' The expected order is ascending SalesRank, which the book service produces only when the
        ' request's Sort is "salesrank".
        Assert.Equal({"4000000028", "4000000011", "4000000052"}, Column(AmazonJP.SearchBooksByNode("465610"), "ASIN"))
    End Sub

    <Fact>
    Public Sub SearchBooks_KeepsBooksMatchingAllThatIsGiven()
        ' The book service matches case-insensitively on substrings, so a lower-case fragment
        ' finds the author.
        Assert.Equal({"4000000036"}, Column(AmazonJP.SearchBooks("tanaka", Nothing, Nothing, Nothing), "ASIN"))
        ' Author and title are both given here, and a book must match both.
        Assert.Equal({"4000000052"}, Column(AmazonJP.SearchBooks("山田", "データ", Nothing, Nothing), "ASIN"))
        Assert.Equal({"4000000011", "4000000036"}, Column(AmazonJP.SearchBooks(Nothing, Nothing, "技術出版", Nothing), "ASIN"))
        ' With no criteria at all the result is Nothing, not every book.
        Assert.Null(AmazonJP.SearchBooks(Nothing, Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub SearchBooks_PowerDecidesAlone()
        ' When Power is given, the book service ignores the Author, Title and Keywords fields, so
        ' the author argument here excludes nothing.
        Dim books As DataView = AmazonJP.SearchBooks("夏目", Nothing, Nothing, "author:山田 and title:プログラミング")

        Assert.Equal({"4000000011"}, Column(books, "ASIN"))
    End Sub

    <Fact>
    Public Sub GetDataView_PutsPlaceholdersForWhatABookLacks()
        ' This book lacks images and prices: the image columns and ListPrice get placeholder text,
        ' while AmazonPrice and AverageRating stay DBNull.
        Dim noImageNoPrice As DataRowView = AmazonJP.SearchBookByISBN("4000000044")(0)
        Assert.Equal("images/NoBookCover.jpg", noImageNoPrice("SmallImage"))
        Assert.Equal("images/NoBookCover.jpg", noImageNoPrice("MediumImage"))
        Assert.Equal("images/NoBookCover.jpg", noImageNoPrice("LargeImage"))
        Assert.Equal("Not Listed", noImageNoPrice("ListPrice"))
        Assert.Equal(DBNull.Value, noImageNoPrice("AmazonPrice"))
        Assert.Equal(DBNull.Value, noImageNoPrice("AverageRating"))

        ' This book lacks a date and a publisher; its AmazonPrice gets the placeholder text and
        ' its SalesRank stays DBNull.
        Dim noDateNoPublisher As DataRowView = AmazonJP.SearchBookByISBN("4000000052")(0)
        Assert.Equal("No PublicationDate", noDateNoPublisher("PublicationDate"))
        Assert.Equal("No Publisher", noDateNoPublisher("Publisher"))
        Assert.Equal("Not Listed", noDateNoPublisher("AmazonPrice"))
        Assert.Equal(DBNull.Value, noDateNoPublisher("SalesRank"))
    End Sub

    <Fact>
    Public Sub UnreachableService_GivesNothing()
        ' The searches run in an application domain whose config points the client at a closed port.
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                                              .ConfigurationFile = Path.GetTempFileName()}
        ' Port 1 is expected to refuse the connection, so each search fails to reach the service.
        File.WriteAllText(setup.ConfigurationFile, "<configuration><appSettings><add key='AWSECommerceService' value='http://127.0.0.1:1/onca/soap' /></appSettings></configuration>")
        Dim domain As AppDomain = AppDomain.CreateDomain("unreachable", Nothing, setup)
        Try
            ' DoCallBack runs SearchAll inside the new domain, where the client reads this config
            ' file; the results come back through the domain's data slot.
            domain.DoCallBack(AddressOf SearchAll)
            Assert.Equal({True, True, True}, CType(domain.GetData("Nothing"), Boolean()))
        Finally
            ' Unloading the domain frees its loaded assemblies before the temporary config file is
            ' removed.
            AppDomain.Unload(domain)
            File.Delete(setup.ConfigurationFile)
        End Try
    End Sub

    ''' <summary>
    ''' A Shared method lets DoCallBack cross domains without carrying a test instance along.
    ''' </summary>
    Private Shared Sub SearchAll()
        AppDomain.CurrentDomain.SetData("Nothing", New Boolean() {
            AmazonJP.SearchBookByISBN("4000000011") Is Nothing,
            AmazonJP.SearchBooksByNode("465610") Is Nothing,
            AmazonJP.SearchBooks("山田", Nothing, Nothing, Nothing) Is Nothing})
    End Sub
End Class
