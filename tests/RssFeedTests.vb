Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>
''' The 001 site on http://127.0.0.1:8080/, with the book service stand-in behind it.
''' </summary>
Public Class RssFeedTests
    ''' <summary>
    ''' Returns the raw bytes without decoding, so the byte-order mark check can see them.
    ''' </summary>
    Private Shared Function Fetch(ByVal path As String) As Byte()
        Using client As New WebClient
            Return client.DownloadData("http://127.0.0.1:8080/" & path)
        End Using
    End Function

    ''' <summary>
    ''' Checks that the root is RSS 2.0; Single fails the test unless there is exactly one channel.
    ''' </summary>
    Private Shared Function Channel(ByVal feed As Byte()) As XElement
        Dim rss As XElement = XDocument.Load(New MemoryStream(feed)).Root
        Assert.Equal("rss", rss.Name.LocalName)
        Assert.Equal("2.0", rss.@version)
        Return rss.Elements("channel").Single()
    End Function

    Private Shared Function Titles(ByVal channel As XElement) As String()
        Return channel.Elements("item").Select(Function(item) item.Element("title").Value).ToArray()
    End Function

    <Fact>
    Public Sub WebService_AnswersTheFeedOfTheNode()
        ' The web service answers a GET to GetRSS with the Node value passed as a query parameter.
        Dim feed As XElement = Channel(Fetch("AmazonRssFeed.asmx/GetRSS?Node=466298"))

        Assert.Equal("Amazon Books by Node (466298)", feed.Element("title").Value)
        Assert.Equal("http://www.obmetor.com/", feed.Element("link").Value)
        Assert.Equal("ja-JP", feed.Element("language").Value)
        ' Items follow the order in which the book service returns the node's books.
        Assert.Equal({"はじめてのプログラミング", "Visual Basic 入門", "データベース設計"}, Titles(feed))
        Dim first As XElement = feed.Element("item")
        ' The description joins price, author, publication date, publisher, rating and rank with
        ' "; ".
        Assert.Equal("￥2,100; 山田太郎; 2005-04-01; 技術出版; 評価( 4.5 ); ランク( 120 )", first.Element("description").Value)
        Assert.Equal("http://books.example.jp/dp/4000000011", first.Element("link").Value)
        Assert.Equal("山田太郎", first.Element("author").Value)
        ' pubDate is the time the feed was made, so it must lie within five minutes of now,
        ' compared in UTC.
        Assert.InRange(DateTime.Parse(first.Element("pubDate").Value).ToUniversalTime(), DateTime.UtcNow.AddMinutes(-5), DateTime.UtcNow.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub Page_WritesTheFeedAsUtf8WithByteOrderMark()
        Dim bytes As Byte() = Fetch("AmazonRssFeed.aspx?Node=465392")
        Dim feed As XElement = Channel(bytes)

        ' The page writes UTF-8 preceded by its byte-order mark, the bytes EF BB BF.
        Assert.Equal({&HEF, &HBB, &HBF}, bytes.Take(3).Select(Function(b) CInt(b)).ToArray())
        Assert.Equal("Amazon Books by Node (465392)", feed.Element("title").Value)
        ' The page and the web service give different channel links.
        Assert.Equal("http://www.obmetor.com/rss/amazon/AmazonRssFeed.aspx", feed.Element("link").Value)
        Assert.Equal({"吾輩の猫日記", "京都の歴史"}, Titles(feed))
    End Sub

    <Fact>
    Public Sub NoNodeSearchesNode465610_EmptyNodeGivesNoItems()
        ' Both endpoints fall back to node 465610 when the Node parameter is absent.
        For Each path As String In {"AmazonRssFeed.asmx/GetRSS", "AmazonRssFeed.aspx"}
            Dim feed As XElement = Channel(Fetch(path))
            Assert.Equal("Amazon Books by Node (465610)", feed.Element("title").Value)
            Assert.Equal({"吾輩の猫日記", "はじめてのプログラミング", "データベース設計"}, Titles(feed))

            ' An empty Node is used as it is rather than replaced by the default, so the feed has
            ' an empty title node and no items.
            Dim empty As XElement = Channel(Fetch(path & "?Node="))
            Assert.Equal("Amazon Books by Node ()", empty.Element("title").Value)
            Assert.Empty(empty.Elements("item"))
        Next
    End Sub
End Class
