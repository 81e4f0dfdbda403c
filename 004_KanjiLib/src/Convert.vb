' Holds a byte buffer and an encoding, loads the buffer from a file or stream, writes it back, and
' exposes it as text decoded with that encoding. When the encoding is Nothing, reading Text first
' runs DetectCode, which scans the bytes once and chooses UTF-16, ISO-2022-JP, Shift_JIS, EUC-JP
' or UTF-8. Bytes and Encoding are set separately, so changing Encoding reinterprets the same
' bytes instead of transcoding them.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Convert
  Sub New()
    enc = System.Text.Encoding.UTF8
  End Sub

  Sub New(ByVal enc As Encoding)
    Me.enc = enc
  End Sub

  Private enc As Encoding                               '文字コード

  Public Property Encoding() As Encoding
    Get
      Return enc
    End Get
    Set(ByVal value As Encoding)
      enc = value
    End Set
  End Property

  Private innerBytes As Byte()                          '本体データ
  Public Property Bytes() As Byte()
    Get
      Return innerBytes
    End Get
    Set(ByVal value As Byte())
      innerBytes = value
    End Set
  End Property

  Sub OpenFile(ByVal filename As String)
    Using fs As New FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
      OpenStream(fs)
    End Using
  End Sub

  Sub OpenStream(ByVal stm As Stream)
    ' The buffer is sized from the stream's Length, so the stream must report its length; an empty
    ' stream gives an empty array, and a length above Integer range makes CInt throw.
    ReDim innerBytes(CInt(stm.Length) - 1)
    stm.Read(innerBytes, 0, CInt(stm.Length))
  End Sub

  Sub SaveFile(ByVal filename As String)
    ' FileMode.Create replaces any existing file.
    SaveFile(filename, IO.FileMode.Create)
  End Sub

  Sub SaveFile(ByVal filename As String, ByVal mode As IO.FileMode)
    Using fs As New FileStream(filename, mode)
      SaveStream(fs)
    End Using
  End Sub

  Sub SaveStream(ByVal stm As Stream)
    ' The buffer must already hold data, either opened or assigned through Bytes or Text.
    stm.Write(innerBytes, 0, innerBytes.Length)
  End Sub

  Public Property Text() As String
    Get
      ' Detection runs only while enc is Nothing; its guess is stored in enc and reused by later
      ' reads and by the setter.
      If IsNothing(enc) Then DetectCode()
      Return enc.GetString(innerBytes)
    End Get
    Set(ByVal value As String)
      innerBytes = enc.GetBytes(value)
    End Set
  End Property

  Public ReadOnly Property CrLfConvText() As String
    Get
      ' The pattern matches a CR not followed by LF, or an LF not preceded by CR, so existing CRLF
      ' pairs stay; "a\nb\rc\r\nd" becomes "a\r\nb\r\nc\r\nd".
      Return Regex.Replace(Text, "(\r(?!\n))|((?<!\r)\n)", vbCrLf)
    End Get
  End Property

  '文字コードを推定する
  Private Sub DetectCode()
    Dim notEucFlg As Boolean = False
    Dim notUtf8Flg As Boolean = False
    Dim notSjisFlg As Boolean = False
    Dim iso2022jpStk As New Stack        'ISO-2022-JP
    Dim sjis2ByteStk As New Stack        'ShiftJIS
    Dim euc2ByteStk As New Stack         'EUC
    Dim utf8Stk As New Stack             'UTF-8
    Dim utf8_2ByteCnt As Integer = 0
    Dim sjisByteCnt As Integer = 0
    Dim eucByteCnt As Integer = 0
    Dim b As Byte

    '当てはまらないものを淘汰していく

    For i As Integer = 0 To innerBytes.Length - 2
      b = innerBytes(i)

      ' Any zero byte ends the scan at once with UTF-16 little-endian, before the other schemes
      ' are weighed.
      If b = 0 Then             'NULL文字がある場合はUnicodeの可能性あり
        enc = System.Text.Encoding.Unicode
        Exit Sub
      End If

      'JISのエスケープを調べる
      Select Case b
        ' ESC is stacked, '$' or '(' is stacked only directly after ESC, and a following '@', 'B'
        ' or 'J' with exactly two entries confirms ISO-2022-JP.
        Case 27
          iso2022jpStk.Push(b)
        Case 36, 40
          If iso2022jpStk.Count <> 0 Then
            If iso2022jpStk.Peek = 27 Then iso2022jpStk.Push(b)
          End If
        Case 64, 66, 74
          If iso2022jpStk.Count = 2 Then
            Dim a As Byte = iso2022jpStk.Pop()
            Dim c As Byte = iso2022jpStk.Pop()
            If (a = 36 Or a = 40) And c = 27 Then
              enc = System.Text.Encoding.GetEncoding("ISO-2022-JP")
              Exit Sub
            End If
          End If
      End Select

      'Shift_JISを調べる
      If sjis2ByteStk.Count = 0 Then
        ' A lead byte in 0x81–0x9F or 0xE0–0xFC waits for the next byte, which counts as one
        ' Shift_JIS character when it lies in the trail range.
        If (b >= 129 And b <= 159) Or (b >= 224 And b <= 252) Then
          sjis2ByteStk.Push(b)
        End If
      Else
        If sjis2ByteStk.Count = 1 Then
          ' A byte outside the trail range after a lead byte removes Shift_JIS as a candidate
          ' through notSjisFlg.
          If (b >= 64 And b <= 126) Or (b >= 128 And b <= 252) Then
            sjis2ByteStk.Pop()
            sjisByteCnt += 1
          Else
            notSjisFlg = True    'EUC2Byte混在は考えない
          End If
        End If
      End If

      If b = 142 Then euc2ByteStk.Push(b)

      ' Two bytes in 0xA1–0xFE pair into one EUC character, e.g. A4 A2 counts one; a pair begun by
      ' 0x8E is not counted.
      If (b >= 161 And b <= 254) Then
        If euc2ByteStk.Count <> 0 Then
          Dim a As Byte = euc2ByteStk.Pop()
          If a <> 142 Then eucByteCnt += 1
        Else
          euc2ByteStk.Push(b)

        End If
      End If

      'UTF-8を調べる
      Select Case b
        ' For E3 81 82, E3 is stacked, 81 is stacked above it, and 82 pops both and adds one to
        ' the count, the same as one two-byte sequence.
        Case 192 To 223
          utf8Stk.Push(b)
        Case 224 To 239
          utf8Stk.Push(b)
        Case 128 To 191
          Select Case utf8Stk.Count
            Case 1
              Dim a As Byte = utf8Stk.Pop()
              If a >= 192 And a <= 223 Then
                utf8_2ByteCnt += 1
              ElseIf a >= 224 And a <= 239 Then
                utf8Stk.Push(a)
                utf8Stk.Push(b)
              Else
                notUtf8Flg = True
              End If
            Case 2
              Dim a As Byte = utf8Stk.Pop()
              Dim c As Byte = utf8Stk.Pop()
              If (a >= 128 And a <= 191) And (c >= 224 And c <= 239) Then
                utf8_2ByteCnt += 1
              Else
                notUtf8Flg = True
              End If
          End Select
      End Select

    Next

    ' A disqualified scheme competes with zero.
    If notUtf8Flg Then utf8_2ByteCnt = 0
    If notSjisFlg Then sjisByteCnt = 0
    If notEucFlg Then eucByteCnt = 0

    ' A scheme wins only with a count strictly above both others; ties, including all zero, fall
    ' to UTF-8.
    If utf8_2ByteCnt > Math.Max(sjisByteCnt, eucByteCnt) Then
      enc = System.Text.Encoding.UTF8
    ElseIf sjisByteCnt > Math.Max(utf8_2ByteCnt, eucByteCnt) Then
      enc = System.Text.Encoding.GetEncoding("Shift_JIS")
    ElseIf eucByteCnt > Math.Max(utf8_2ByteCnt, sjisByteCnt) Then
      enc = System.Text.Encoding.GetEncoding("EUC-JP")
    Else
      enc = System.Text.Encoding.UTF8       'つかない場合はユニコード
    End If

  End Sub

End Class
