''' <summary>
''' Renders the same book feed as an ASP.NET page instead of a web method. Page_Load reads Node with
''' the same fixed default, loads the rssroot.xml template, and builds the channel header. It adds
''' one item per search result through CreateBookEntry, then saves the whole document straight to
''' the response stream as UTF-8. The mdoc field is set in Page_Load before the loop, which
''' CreateBookEntry relies on to create its elements in the same document. The channel link names
''' this page itself rather than the site root used by the web method.
''' </summary>
Public Class AmazonRssFeed
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Set on each page load; CreateBookEntry reads it, so it must not be called before Page_Load
    ''' has assigned it.
    ''' </summary>
    Private mdoc As System.Xml.XmlDocument

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objBooks As System.Data.DataView
        Dim elemDesc, elemTitle, elemLink, elemLanguage, elemChannel As System.Xml.XmlElement
        Dim writer As System.Xml.XmlTextWriter

        Dim amazonNode As String = Request.Params("Node")
        If (amazonNode Is Nothing) Then amazonNode = "465610"

        ' The writer targets the raw output stream, so the XML bytes go out directly, encoded as
        ' UTF-8 regardless of the response's own encoding setting.
        writer = New System.Xml.XmlTextWriter(Response.OutputStream, System.Text.Encoding.UTF8)

        mdoc = New System.Xml.XmlDocument
        mdoc.Load(Server.MapPath("rssroot.xml"))

        Dim objRoot As System.Xml.XmlElement = mdoc.DocumentElement

        elemChannel = mdoc.CreateElement("channel")

        elemTitle = mdoc.CreateElement("title")
        elemTitle.InnerText = String.Format("Amazon Books by Node ({0})", amazonNode)
        elemChannel.AppendChild(elemTitle)

        elemLink = mdoc.CreateElement("link")
        elemLink.InnerText = "http://www.obmetor.com/rss/amazon/AmazonRssFeed.aspx"
        elemChannel.AppendChild(elemLink)

        elemDesc = mdoc.CreateElement("description")
        elemDesc.InnerText = "このRSSでは、アマゾンの書籍をジャンル別に検索した結果を提供しています。"
        elemChannel.AppendChild(elemDesc)

        elemLanguage = mdoc.CreateElement("language")
        elemLanguage.InnerText = "ja-JP"
        elemChannel.AppendChild(elemLanguage)

        ' If the search throws, nothing has been written yet, because the document is only saved
        ' at the end.
        objBooks = AmazonServices.AmazonJP.SearchBooksByNode(amazonNode)
        Dim idx As Integer
        For idx = 0 To objBooks.Count - 1
            elemChannel.AppendChild(CreateBookEntry(objBooks(idx)))
        Next

        objRoot.AppendChild(elemChannel)
        ' Save writes the full loaded document, template content included, only after the tree is
        ' complete; an exception in the search or in any row leaves the feed unwritten.
        mdoc.Save(writer)
    End Sub

    ''' <summary>
    ''' Holds the same row-to-item mapping as the web service's CreateBookEntry; a change to one
    ''' must be copied to the other to keep both feeds alike.
    ''' </summary>
    Function CreateBookEntry(ByVal drv As System.Data.DataRowView) As System.Xml.XmlElement
        Dim elemItem, elemDesc, elemTitle, elemLink, elemPubDate, elemAuthor As System.Xml.XmlElement
        elemItem = mdoc.CreateElement("item")

        elemTitle = mdoc.CreateElement("title")
        elemDesc = mdoc.CreateElement("description")
        elemLink = mdoc.CreateElement("link")
        elemAuthor = mdoc.CreateElement("author")
        elemPubDate = mdoc.CreateElement("pubDate")

        elemTitle.InnerText = CStr(drv("title"))
        elemItem.AppendChild(elemTitle)

        elemDesc.InnerText = drv("listprice").ToString & "; " & drv("author") & "; " & drv("publicationDate") & "; " & drv("publisher") & "; " & String.Format("評価( {0} )", drv("AverageRating")) & "; " & String.Format("ランク( {0} )", drv("SalesRank"))
        elemItem.AppendChild(elemDesc)

        elemLink.InnerText = CStr(drv("AmazonURL"))
        elemItem.AppendChild(elemLink)

        elemAuthor.InnerText = CStr(drv("author"))
        elemItem.AppendChild(elemAuthor)

        ' Stamped with the rendering time in RFC 1123 form, not the book's own date.
        elemPubDate.InnerText = DateTime.UtcNow.ToString("r")
        elemItem.AppendChild(elemPubDate)

        Return elemItem

    End Function

End Class
