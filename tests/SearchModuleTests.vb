Imports System.IO
Imports System.Net
Imports System.Text
Imports Xunit

''' <summary>
''' The 002 example site on http://127.0.0.1:8081/, whose index.html is written in Shift_JIS.
''' </summary>
Public Class SearchModuleTests
    ''' <summary>
    ''' XML file of word counts that the module keeps beside index.html; each test that counts
    ''' deletes or rewrites it first so that it starts from known counts.
    ''' </summary>
    Private Shared ReadOnly CountFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../002_SearchModule/example/index.html.count")

    ''' <summary>
    ''' Decoded as Shift_JIS because index.html is written in that encoding; the Referer header is
    ''' sent only when one is given.
    ''' </summary>
    Private Shared Function Visit(ByVal referer As String) As String
        Using client As New WebClient
            If referer IsNot Nothing Then client.Headers.Add(HttpRequestHeader.Referer, referer)
            Return Encoding.GetEncoding("shift_jis").GetString(client.DownloadData("http://127.0.0.1:8081/index.html"))
        End Using
    End Function

    Private Shared Function WordTable(ByVal page As String) As String
        Assert.Contains("<title>検索ワードの例</title>", page)
        ' The page must have had its #SearchResult marker replaced by the word table.
        Assert.DoesNotContain("#SearchResult", page)
        Return page.Substring(page.IndexOf("<b>検索ワード</b>"))
    End Function

    <Fact>
    Public Sub SearchReferrers_CountTheirWords_AndThePageShowsThemInCountOrder()
        File.Delete(CountFile)
        ' Search words arrive as percent-encoded UTF-8 in the q or p parameter, depending on the
        ' engine.
        Visit("http://www.google.co.jp/search?hl=ja&q=%E6%97%A5%E6%9C%AC%E8%AA%9E&ie=UTF-8")
        Visit("http://search.yahoo.co.jp/search?p=VB")
        Visit("http://search.msn.co.jp/results.aspx?q=%E6%97%A5%E6%9C%AC%E8%AA%9E")
        Visit("http://search.yahoo.co.jp/search?p=%E6%97%A5%E6%9C%AC%E8%AA%9E&ei=UTF-8")
        Visit("http://search.msn.co.jp/results.aspx?q=vb")
        Dim page As String = Visit("http://www.google.co.jp/search?q=vb+net")

        ' Counts fold case (VB and vb count together) and turn + into a space; words are listed by
        ' descending count, and the list includes the word of the visit that fetched the page.
        Assert.Contains("<font size='-1'>日本語(3回)／vb(2回)／vb net(1回)／</font>", WordTable(page))
    End Sub

    <Fact>
    Public Sub OtherReferrers_CountNothing()
        File.Delete(CountFile)
        ' The referrers below go uncounted: another domain, an image-search host, the wrong
        ' parameter name for the engine, and no query at all.
        Visit("http://www.google.com/search?q=vb")
        Visit("http://images.google.co.jp/images?q=vb")
        Visit("http://search.yahoo.co.jp/search?q=vb")
        Visit("http://www.google.co.jp/search?hl=ja")

        Assert.Contains("<font size='-1'></font>", WordTable(Visit(Nothing)))
    End Sub

    <Fact>
    Public Sub CorruptCountFile_FailsOnlyTheRequestsThatReadIt()
        ' An unreadable count file gives a server error, which WebClient raises as WebException,
        ' both for a search referral and for a plain visit, since both read the file.
        File.WriteAllText(CountFile, "<NewDataSet><counter>")
        Assert.Throws(Of WebException)(Function() Visit("http://www.google.co.jp/search?q=vb"))
        Assert.Throws(Of WebException)(Function() Visit(Nothing))
        File.Delete(CountFile)

        ' Three simultaneous visits with the same word must all be counted, so the updates to the
        ' count file must not lose one another.
        Dim visits As Task(Of String)() = Enumerable.Range(0, 3).Select(Function(i) Task.Run(Function() Visit("http://www.google.co.jp/search?q=vb"))).ToArray()
        Task.WaitAll(visits)
        Assert.Contains("<font size='-1'>vb(3回)／</font>", WordTable(Visit(Nothing)))
    End Sub

    <Fact>
    Public Sub BinaryFiles_PassThroughUnchanged()
        Dim image As String = Path.Combine(Path.GetDirectoryName(CountFile), "bytes.png")
        Dim bytes As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        ' All 256 byte values must pass through the module unchanged, so non-HTML files are not
        ' decoded as text.
        File.WriteAllBytes(image, bytes)
        Try
            Using client As New WebClient
                Assert.Equal(bytes, client.DownloadData("http://127.0.0.1:8081/bytes.png"))
            End Using
        Finally
            File.Delete(image)
        End Try
    End Sub

    <Fact>
    Public Sub CountFile_KeepsAtMost300Words_DroppingTheOldest()
        Dim counts As New DataSet
        Dim table As DataTable = counts.Tables.Add("counter")
        table.Columns.Add("word", GetType(String))
        table.Columns.Add("count", GetType(Integer))
        table.Columns.Add("time", GetType(DateTime))
        For i As Integer = 0 To 299
            ' Each row is one minute newer than the last, so word0 is the oldest.
            table.Rows.Add("word" & i, 1, DateTime.Now.AddMinutes(i - 300))
        Next
        counts.WriteXml(CountFile)

        ' A 301st word pushes the oldest row out by time, leaving 300 rows.
        Visit("http://www.google.co.jp/search?q=latest")

        Dim words As String() = XElement.Load(CountFile).Elements("counter").Select(Function(row) row.Element("word").Value).ToArray()
        Assert.Equal(300, words.Length)
        Assert.DoesNotContain("word0", words)
        Assert.Contains("word1", words)
        Assert.Contains("latest", words)
    End Sub
End Class
