' Keeps per-page counts of search words in an XML file named after the requested file's physical
' path plus ".count". The file is held in a DataSet with word, count and time columns. AddWord
' holds a writer lock while it loads, updates and saves the file. SearchResult holds a reader lock
' only while loading, then builds the HTML table from its own copy. Locks are ReaderWriterLocks
' kept in a shared table keyed by file name, so separate instances on different threads coordinate
' on the same file.
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.XML

''' <summary>
''' 検索語を検出する
''' </summary>
Public Class WordCounter
	Private Const SaveMaxCount As Integer = 300
	Private Const ResultMaxCount As Integer = 10

	Private counterDataSet As DataSet
	Private counterTable As DataTable

	Public Sub New()
		counterDataSet = New DataSet
		counterTable = counterDataSet.Tables.Add("counter")
		counterTable.Columns.Add("word", GetType(String))
		counterTable.Columns.Add("count", GetType(Integer))
		counterTable.Columns.Add("time", GetType(DateTime))
	End Sub

	''' <summary>
	''' 検索語を追加する
	''' </summary>
	Public Sub AddWord(ByVal app As HttpApplication, ByVal searchWord As String)
		' Taken before Try, so a timed-out acquire never reaches the release in Finally.
		Lock(app, True)
		Try
			Me.Load(app)

			' Lower-casing makes "ABC" and "abc" one entry.
			searchWord = searchWord.ToLower

			Dim view As New DataView(counterTable)
			Dim index As Integer
			view.Sort = "word"
			index = view.Find(searchWord)

			If index >= 0 Then
				view.Item(index).Item("count") = CInt(view(index)("count")) + 1
				view.Item(index).Item("time") = DateTime.Now
			Else
				With view.AddNew
					.Item("word") = searchWord
					.Item("count") = 1
					.Item("time") = DateTime.Now
					.EndEdit()
				End With
			End If

			' At most one row is added per call, so with 301 rows sorting by time ascending and
			' deleting index 0 removes the oldest, leaving 300.
			If view.Count > SaveMaxCount Then
				view.Sort = "time"
				view.Delete(0)
			End If

			Me.Save(app)
		Finally
			Me.Unlock(app, True)
		End Try
	End Sub

	Private Function GetCountFileName(ByVal app As HttpApplication) As String
		Return app.Request.PhysicalPath & ".count"
	End Function

	Private Sub Load(ByVal app As HttpApplication)
		Try
			' A missing file leaves the table empty and Save creates it; other read errors
			' propagate.
			Me.counterDataSet.ReadXml(Me.GetCountFileName(app))
		Catch ex As FileNotFoundException

		End Try
	End Sub

	Private Sub Save(ByVal app As HttpApplication)
		Me.counterDataSet.WriteXml(Me.GetCountFileName(app))
	End Sub

	''' <summary>
	''' Shared across all instances and guarded by SyncLock; entries are never removed.
	''' </summary>
	Private Shared lockHash As New Hashtable

	''' <summary>
	''' Milliseconds; an acquire that times out throws.
	''' </summary>
	Private Const LockTimeOut As Integer = 5000
	Private Function GetLockObject(ByVal app As HttpApplication) As ReaderWriterLock
		Dim FileName As String = Me.GetCountFileName(app)
		SyncLock lockHash
			If Not lockHash.ContainsKey(FileName) Then
				lockHash(FileName) = New ReaderWriterLock
			End If
			Return lockHash(FileName)
		End SyncLock
	End Function

	Private Sub Lock(ByVal app As HttpApplication, ByVal isWrite As Boolean)
		If isWrite Then
			Me.GetLockObject(app).AcquireWriterLock(LockTimeOut)
		Else
			Me.GetLockObject(app).AcquireReaderLock(LockTimeOut)
		End If
	End Sub

	Private Sub Unlock(ByVal app As HttpApplication, ByVal isWrite As Boolean)
		If isWrite Then
			Me.GetLockObject(app).ReleaseWriterLock()
		Else
			Me.GetLockObject(app).ReleaseReaderLock()
		End If
	End Sub

	Public Function SearchResult(ByVal app As HttpApplication) As String
		Me.Lock(app, False)
		Try
			Me.Load(app)
		Finally
			Me.Unlock(app, False)
		End Try

		Dim view As New DataView(counterTable)
		view.Sort = "count desc"

		Dim output As New StringBuilder

		output.Append("<table border='0'><tr><td bgcolor='#889900'><font size='-1'><b>検索ワード</b></font></td></tr>")
		output.Append("<tr><td><font size='-1'>")
		' The upper bound is Min(Count-1, 9): 3 rows give 0 to 2, 25 rows give 0 to 9, and 0 rows
		' give an empty cell.
		For i As Integer = 0 To System.Math.Min(view.Count - 1, ResultMaxCount - 1)
			' Words come from Referer URLs, so they are HTML-encoded.
			output.Append(HttpUtility.HtmlEncode(view(i)("word").ToString))
			output.Append("(" + view(i)("count").ToString + "回)／")
		Next
		output.Append("</font></td></tr>")
		output.Append("</table>")

		Return output.ToString
	End Function
End Class
