''' <summary>
''' Example: prints the encoding that KanjiLib guesses for a file, then its text; given an encoding
''' name and an output file as well, writes the text there in that encoding.
''' Usage: KanjiExample FILE [ENCODING OUTPUT_FILE]
''' </summary>
Module KanjiExample
    Sub Main(ByVal args() As String)
        Dim convert As New KanjiLib.Convert
        convert.OpenFile(args(0))
        convert.Encoding = Nothing
        Dim text As String = convert.Text
        Console.WriteLine(convert.Encoding.EncodingName)
        Console.WriteLine(text)
        If args.Length >= 3 Then
            convert.Encoding = System.Text.Encoding.GetEncoding(args(1))
            convert.Text = text
            convert.SaveFile(args(2))
        End If
    End Sub
End Module
