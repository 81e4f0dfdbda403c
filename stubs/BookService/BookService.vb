Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports <xmlns:a="http://webservices.amazon.com/AWSECommerceService/2005-10-05">
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">

''' <summary>
''' Stand-in for the book web service that AmazonServices calls. It listens on 127.0.0.1 at the
''' port given as its argument and answers the SOAP ItemLookup and ItemSearch calls from
''' catalogue.xml beside it, one Items element for each Request.
''' </summary>
Module BookService
    Private catalogue As XElement

    Sub Main(ByVal args() As String)
        catalogue = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.xml"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Book service stand-in on http://127.0.0.1:{0}/", args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Dim body As XElement = XElement.Load(context.Request.InputStream).<soap:Body>.Elements().First()
                Dim answer As XElement = <soap:Envelope><soap:Body>
                                             <%= New XElement(body.Name.Namespace + (body.Name.LocalName & "Response"),
                                                 From request In body.<a:Request>
                                                 Select <a:Items><%= Find(body.Name.LocalName, request) %></a:Items>) %>
                                         </soap:Body></soap:Envelope>
                context.Response.ContentType = "text/xml; charset=utf-8"
                answer.Save(context.Response.OutputStream)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The catalogue's items that one ItemLookup or ItemSearch request asks for.
    ''' </summary>
    Private Function Find(ByVal operation As String, ByVal request As XElement) As IEnumerable(Of XElement)
        Dim books As IEnumerable(Of XElement) = catalogue.<a:Book>
        If operation = "ItemLookup" Then
            Dim ids As List(Of String) = request.<a:ItemId>.Select(Function(e) e.Value).ToList()
            Return books.<a:Item>.Where(Function(item) ids.Contains(item.<a:ASIN>.Value))
        End If

        Dim node As String = request.<a:BrowseNode>.Value
        If node IsNot Nothing Then books = books.Where(Function(b) b.@Nodes.Split(" "c).Contains(node))

        ' Power is "field:text" terms joined by " and "; otherwise each given field is a term.
        Dim terms As New List(Of String())
        If request.<a:Power>.Value IsNot Nothing Then
            For Each term As String In Regex.Split(request.<a:Power>.Value, "\s+and\s+", RegexOptions.IgnoreCase)
                terms.Add(term.Split(New Char() {":"c}, 2))
            Next
        Else
            For Each field As XElement In request.Elements().Where(Function(e) {"Author", "Title", "Keywords"}.Contains(e.Name.LocalName))
                terms.Add(New String() {field.Name.LocalName, field.Value})
            Next
        End If
        For Each term As String() In terms
            books = books.Where(Function(b) Matches(b.<a:Item>.First(), term(0), If(term.Length > 1, term(1), "")))
        Next

        If request.<a:Sort>.Value = "salesrank" Then
            books = books.OrderBy(Function(b) If(b.<a:Item>.<a:SalesRank>.Value Is Nothing, Integer.MaxValue, CInt(b.<a:Item>.<a:SalesRank>.Value)))
        End If
        Return books.<a:Item>
    End Function

    ''' <summary>
    ''' Whether the item's author, title or publisher (keywords: any of them) holds the text, in any case.
    ''' </summary>
    Private Function Matches(ByVal item As XElement, ByVal field As String, ByVal text As String) As Boolean
        field = field.Trim().ToLower()
        Dim names As String() = If(field = "keywords", New String() {"Author", "Title", "Publisher"}, New String() {StrConv(field, VbStrConv.ProperCase)})
        Return item.<a:ItemAttributes>.Elements().Any(Function(e) names.Contains(e.Name.LocalName) AndAlso
                                                          e.Value.IndexOf(text.Trim(), StringComparison.OrdinalIgnoreCase) >= 0)
    End Function
End Module
