''' <summary>
''' Example: runs the three book searches of AmazonJP for an ISBN, a browse node and an author
''' given on the command line, and prints each row's Title, Author, ListPrice and SalesRank.
''' </summary>
Module AmazonExample
    Sub Main(ByVal args() As String)
        Print("SearchBookByISBN(" & args(0) & ")", AmazonServices.AmazonJP.SearchBookByISBN(args(0)))
        Print("SearchBooksByNode(" & args(1) & ")", AmazonServices.AmazonJP.SearchBooksByNode(args(1)))
        Print("SearchBooks(Author:=" & args(2) & ")", AmazonServices.AmazonJP.SearchBooks(args(2), Nothing, Nothing, Nothing))
    End Sub

    Private Sub Print(ByVal search As String, ByVal books As DataView)
        Console.WriteLine(search)
        If books Is Nothing Then
            Console.WriteLine("  (no answer from the service)")
            Return
        End If
        For Each row As DataRowView In books
            Console.WriteLine("  {0} / {1} / {2} / {3}", row("Title"), row("Author"), row("ListPrice"), row("SalesRank"))
        Next
    End Sub
End Module
