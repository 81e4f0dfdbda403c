' An ASP.NET HTTP module that counts search words brought by visitors from search pages and
' rewrites outgoing pages to show those counts. At the start of each request, ExtractReferer looks
' up the Referer host in a table of search hosts. If the host is listed, it decodes that host's
' query parameter as UTF-8 and passes the word to WordCounter.AddWord. ReplaceSearchWord then
' wraps the response in ReplaceStream and turns off server caching.
Imports System.Collections
Imports System.Web

''' <summary>
''' HttpModule のメイン
''' </summary>
Public Class SearchMain
	Implements IHttpModule

	Private searchParams As Hashtable

	''' <summary>
	''' Initメソッド(互換性のため)
	''' </summary>
	Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
		AddHandler context.BeginRequest, AddressOf ExtractReferer
		AddHandler context.BeginRequest, AddressOf ReplaceSearchWord
	End Sub

	''' <summary>
	''' Disposeメソッド(互換性のため)
	''' </summary>
	Public Sub Dispose() Implements System.Web.IHttpModule.Dispose

	End Sub

	''' <summary>
	''' コンストラクタ
	''' </summary>
	Public Sub New()
		' Keys are lower-case host names compared exactly with the lowered Referer host, so other
		' subdomains do not match; values name the query parameter holding the words.
		searchParams = New Hashtable
		searchParams.Add("search.yahoo.co.jp", "p")
		searchParams.Add("www.google.co.jp", "q")
		searchParams.Add("search.msn.co.jp", "q")
	End Sub

	''' <summary>
	''' refereからの検索語を検出する
	''' </summary>
	Private Sub ExtractReferer(ByVal sender As Object, ByVal e As EventArgs)
		Dim app As HttpApplication = CType(sender, HttpApplication)

		Dim refe As Uri = app.Request.UrlReferrer
		If Not IsNothing(refe) Then
			Dim host As String = refe.Host.ToLower
			If searchParams.ContainsKey(host) Then
				Dim query As String = refe.Query
				' Values stay as raw bytes so the character encoding is chosen only here, as
				' UTF-8.
				Dim queries As Hashtable = getQueriesAsByte(query)
				If queries.ContainsKey(searchParams(host)) Then
					Dim convert As New KanjiLib.Convert
					convert.Bytes = CType(queries(searchParams(host)), Byte())
					convert.Encoding = System.Text.Encoding.UTF8
					Dim word As String = convert.Text

					Dim counter As New WordCounter
					counter.AddWord(app, word)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' クエリを取得する
	''' </summary>
	Private Function getQueriesAsByte(ByVal query As String) As Hashtable
		Dim result As New Hashtable
		' A Referer without a query gives an empty Query string, so this returns an empty table.
		If Not query.StartsWith("?") Then
			Return result
		End If

		Dim q() As String = query.Substring(1).Split(New Char() {"&"c})
		For Each pair As String In q
			Dim nameValue() As String = pair.Split(New Char() {"="c})
			' Pairs without exactly one "=", such as "flag" or "a=b=c", are skipped; a repeated
			' name keeps its last value.
			If nameValue.Length = 2 Then
				result(nameValue(0)) = HttpUtility.UrlDecodeToBytes(nameValue(1))
			End If
		Next
		Return result
	End Function

	Private Sub ReplaceSearchWord(ByVal sender As Object, ByVal e As EventArgs)
		Dim app As HttpApplication = CType(sender, HttpApplication)
		' ReplaceStream reads the current Filter in its constructor, so it writes through to the
		' filter it replaces.
		app.Response.Filter = New ReplaceStream(app)
		' A server-cached page would keep showing an old word table.
		app.Response.Cache.SetNoServerCaching()
	End Sub
End Class
