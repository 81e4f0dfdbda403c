Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Text.RegularExpressions
Imports KanjiLib

''' <summary>
''' Responseストリームに対して置換を行う
''' </summary>
Public Class ReplaceStream
	Inherits MemoryStream
	Private originalStream As Stream
	Private app As HttpApplication

	''' <summary>
	''' Called before the assignment to Response.Filter completes, so originalStream is the
	''' previous filter and output keeps flowing through it.
	''' </summary>
	Public Sub New(ByVal app As HttpApplication)
		Me.originalStream = app.Response.Filter
		Me.app = app
	End Sub

	''' <summary>
	''' The whole response is buffered here, so the marker is replaced only once, after every
	''' byte has been written.
	''' </summary>
	Public Overrides Sub Close()
		Dim convert As New KanjiLib.Convert
		convert.Bytes = MyBase.ToArray
		convert.Encoding = Nothing
		' Only text is searched for the marker; other content, such as images, passes through as it is.
		If app.Response.ContentType.StartsWith("text/") Then
			Dim intext As String = convert.Text
			Dim result As String
			' Each marker is replaced by a freshly loaded word table, taken literally ("$" is no substitution).
			result = Regex.Replace(intext, "<!--\s*#SearchResult\s*-->", (New WordCounter).SearchResult(app).Replace("$", "$$"), RegexOptions.IgnoreCase)
			convert.Text = result
		End If
		Dim output As Byte() = convert.Bytes

		Me.originalStream.Write(output, 0, output.Length)
		MyBase.Close()
	End Sub
End Class
