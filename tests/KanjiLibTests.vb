Imports System.IO
Imports System.Text
Imports Xunit

Public Class KanjiLibTests
    ''' <summary>
    ''' Kanji and kana give byte patterns that differ among the Japanese encodings tested.
    ''' </summary>
    Private Const Sample As String = "日本語のテキストです。漢字とかなを含みます。"

    <Theory>
    <InlineData("utf-16", "ABC 日本語")>
    <InlineData("iso-2022-jp", Sample)>
    <InlineData("shift_jis", Sample)>
    <InlineData("euc-jp", Sample)>
    <InlineData("utf-8", "Grüße aus München")>
    Public Sub Text_GuessesTheEncodingAndDecodes(ByVal name As String, ByVal text As String)
        Dim encoding As Encoding = Encoding.GetEncoding(name)
        Dim convert As New KanjiLib.Convert
        convert.Bytes = encoding.GetBytes(text)
        ' Setting Encoding to Nothing makes Convert guess the encoding when Text is read; the test
        ' then checks both the decoded text and the guessed code page.
        convert.Encoding = Nothing

        Assert.Equal(text, convert.Text)
        Assert.Equal(encoding.CodePage, convert.Encoding.CodePage)
    End Sub

    <Fact>
    Public Sub Text_SetUnderAnEncoding_GivesThatEncodingsBytes()
        ' An encoding given to the constructor is used when Text is set, so Bytes holds the EUC-JP
        ' form.
        Dim convert As New KanjiLib.Convert(Encoding.GetEncoding("euc-jp"))
        convert.Text = Sample

        Assert.Equal(Encoding.GetEncoding("euc-jp").GetBytes(Sample), convert.Bytes)
    End Sub

    <Fact>
    Public Sub OpenFileAndSaveFile_KeepTheBytes()
        Dim source As String = Path.GetTempFileName()
        Dim copy As String = Path.GetTempFileName()
        Dim bytes As Byte() = Encoding.GetEncoding("shift_jis").GetBytes(Sample)
        File.WriteAllBytes(source, bytes)
        Try
            ' Constructed with no encoding, Convert guesses it while reading the file.
            Dim convert As New KanjiLib.Convert(Nothing)
            ' Another reader that lets others only read, as with a read-only file.
            Using reader As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' OpenFile must succeed while another handle allows only reading, which rules out
                ' asking for write access.
                convert.OpenFile(source)
            End Using
            Assert.Equal(Sample, convert.Text)
            convert.SaveFile(copy)

            ' Saving under the guessed Shift_JIS encoding writes back exactly the bytes that were
            ' read.
            Assert.Equal(bytes, File.ReadAllBytes(copy))
        Finally
            File.Delete(source)
            File.Delete(copy)
        End Try
    End Sub

    <Fact>
    Public Sub CrLfConvText_MakesLoneCrAndLfIntoCrLf()
        Dim convert As New KanjiLib.Convert
        convert.Text = "a" & vbCr & "b" & vbLf & "c" & vbCrLf & "d"

        ' Lone CR and lone LF each become CRLF, while an existing CRLF stays one pair rather than
        ' becoming two.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf & "d", convert.CrLfConvText)
    End Sub
End Class
