' Serves a book list as an RSS-shaped XML feed through a SOAP web method. GetRSS reads the Node
' request parameter, falls back to a fixed default, and hands it to BuildRssFeed. BuildRssFeed
' loads the rssroot.xml template and builds a channel with title, link, description and language.
' It then runs the book search for that node and appends one item per result row through
' CreateBookEntry. The shared mdoc field carries the document between the two builders, so
' BuildRssFeed must create it before any CreateBookEntry call, and each request replaces it.
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://www.obmetor.com/")> _
Public Class AmazonRssFeed2
    Inherits System.Web.Services.WebService

#Region " Web Services Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Document being built for the current call; CreateBookEntry creates its elements from it
    ''' because only nodes owned by the same XmlDocument can be appended into this tree.
    ''' </summary>
    Private mdoc As XmlDocument

    ''' <summary>
    ''' A CacheDuration of 0 turns off output caching, so every request runs the search again
    ''' instead of reusing a stored result for the same parameters.
    ''' </summary>
    <WebMethod(CacheDuration:=0)> _
    Public Function GetRSS() As XmlNode
        ' Request.Params looks in the query string, form, cookies and server variables, so Node
        ' may come from any of them. A missing key gives Nothing and triggers the default, while
        ' an empty value is passed on unchanged.
        Dim amazonNode As String = System.Web.HttpContext.Current.Request.Params("Node")
        If (amazonNode Is Nothing) Then amazonNode = "465610"
        Return BuildRssFeed(amazonNode)
    End Function

    ''' <summary>
    ''' Returns the template's root element rather than the document. The new channel is appended as
    ''' the root's last child, after whatever the template already holds.
    ''' </summary>
    Function BuildRssFeed(ByVal amazonNode As String) As System.Xml.XmlElement

        Dim objBooks As System.Data.DataView
        Dim elemDesc, elemTitle, elemLink, elemLanguage, elemChannel As XmlElement


        mdoc = New XmlDocument
        ' MapPath resolves the template relative to the current request; a missing or malformed
        ' file makes Load throw, and no feed is returned.
        mdoc.Load(Server.MapPath("rssroot.xml"))

        Dim objRoot As XmlElement = mdoc.DocumentElement

        elemChannel = mdoc.CreateElement("channel")

        elemTitle = mdoc.CreateElement("title")
        ' With the default node the title reads Amazon Books by Node (465610).
        elemTitle.InnerText = String.Format("Amazon Books by Node ({0})", amazonNode)
        elemChannel.AppendChild(elemTitle)

        elemLink = mdoc.CreateElement("link")
        elemLink.InnerText = "http://www.obmetor.com/"
        elemChannel.AppendChild(elemLink)

        elemDesc = mdoc.CreateElement("description")
        elemDesc.InnerText = "このRSSでは、アマゾンの書籍をジャンル別に検索した結果を提供しています。"
        elemChannel.AppendChild(elemDesc)

        elemLanguage = mdoc.CreateElement("language")
        elemLanguage.InnerText = "ja-JP"
        elemChannel.AppendChild(elemLanguage)

        objBooks = AmazonServices.AmazonJP.SearchBooksByNode(amazonNode)
        Dim idx As Integer
        ' Count - 1 makes the loop run zero times on an empty result, leaving a channel with only
        ' its four header elements; items follow the view's row order.
        For idx = 0 To objBooks.Count - 1
            elemChannel.AppendChild(CreateBookEntry(objBooks(idx)))
        Next

        objRoot.AppendChild(elemChannel)

        Return objRoot

    End Function

    ''' <summary>
    ''' Maps one result row to an item element, reading the columns title, listprice, author,
    ''' publicationDate, publisher, AverageRating, SalesRank and AmazonURL.
    ''' </summary>
    Function CreateBookEntry(ByVal drv As System.Data.DataRowView) As System.Xml.XmlElement
        Dim elemItem, elemDesc, elemTitle, elemLink, elemPubDate, elemAuthor As XmlElement
        elemItem = mdoc.CreateElement("item")

        elemTitle = mdoc.CreateElement("title")
        elemDesc = mdoc.CreateElement("description")
        elemLink = mdoc.CreateElement("link")
        elemAuthor = mdoc.CreateElement("author")
        elemPubDate = mdoc.CreateElement("pubDate")

        ' CStr throws on a DBNull field, so title, AmazonURL and author must hold values in every
        ' row.
        elemTitle.InnerText = CStr(drv("title"))
        elemItem.AppendChild(elemTitle)

        ' Joins price, author, date, publisher, rating and rank with semicolons, and wraps the
        ' last two in labels; for example, a rating of 4.5 becomes 評価( 4.5 ).
        elemDesc.InnerText = drv("listprice").ToString & "; " & drv("author") & "; " & drv("publicationDate") & "; " & drv("publisher") & "; " & String.Format("評価( {0} )", drv("AverageRating")) & "; " & String.Format("ランク( {0} )", drv("SalesRank"))
        elemItem.AppendChild(elemDesc)

        elemLink.InnerText = CStr(drv("AmazonURL"))
        elemItem.AppendChild(elemLink)

        elemAuthor.InnerText = CStr(drv("author"))
        elemItem.AppendChild(elemAuthor)

        ' The "r" specifier gives RFC 1123 form. The value is the build time, not the book's
        ' publication date, so all items in one feed carry nearly the same stamp.
        elemPubDate.InnerText = DateTime.UtcNow.ToString("r")
        elemItem.AppendChild(elemPubDate)

        Return elemItem

    End Function

End Class
