' Converts Japanese and Unicode text between raw byte arrays and .NET strings, and passes text
' comparison and character-code detection on to routines outside the class. Each X_To_VbUnicode
' method decodes bytes with a named encoding, and each VbUnicode_To_X method encodes a string
' back. The UTF-16 and UTF-8 pairs handle a byte order mark through CutBOM and AddBOM, which work
' with whatever mark they are given. The class has no fields, so its methods can be called in any
' order.
Option Strict Off
Option Explicit On
Public Class NonDiffClass
    Public Function NonDiff(ByVal strData0 As String, ByVal strData1 As String, Optional ByVal blnNoSp As Boolean = False, Optional ByVal p1 As Long = 5, Optional ByVal p2 As Long = 0, Optional ByVal p3 As Long = 1, Optional ByVal file0 As String = "file0PATH", Optional ByVal file1 As String = "file1PATH") As String(,)
        ' Any error raised by TextDiff is swallowed here, so the caller gets Nothing instead of an
        ' exception.
        On Error Resume Next
        Return NonDiffNet.modTextDiff.TextDiff(strData0, strData1, blnNoSp, p1, p2, p3, file0, file1)
    End Function
    Public Function GetCodeName(ByRef bytCode() As Byte, Optional ByVal blnBin As Boolean = False) As String
        ' 文字コードを判定する関数
        ' #INPUT...bytCode<byte()>   解析する生データ
        ' #INPUT...blnBin<Boolean>   ファイルがバイナリかどうか True=バイナリ
        ' #RETURN...文字コード名
        Return JudgeCode(bytCode, blnBin)
    End Function
    ''' <summary>
    ''' The "UNICODE" encoding is UTF-16 little-endian, whose byte order mark is FF FE. The mark is
    ''' removed first because GetString would otherwise keep it as a leading U+FEFF character.
    ''' </summary>
    Public Function UNICODE_To_VbUnicode(ByRef bytCode() As Byte) As String
        Dim bomArray(1) As Byte
        bomArray(0) = 255
        bomArray(1) = 254
        Dim bytCut() As Byte = CutBOM(bytCode, bomArray)
        Return System.Text.Encoding.GetEncoding("UNICODE").GetString(bytCut)
    End Function
    Public Function VbUnicode_To_UNICODE(ByVal strUni As String, Optional ByVal BOMflag As Boolean = False) As Byte()
        ' GetBytes writes no byte order mark, so the mark is added only when BOMflag is True.
        If BOMflag = True Then
            Dim bomArray(1) As Byte
            bomArray(0) = 255
            bomArray(1) = 254
            Dim byt() As Byte = System.Text.Encoding.GetEncoding("UNICODE").GetBytes(strUni)
            Return AddBOM(byt, bomArray)
        Else
            Return System.Text.Encoding.GetEncoding("UNICODE").GetBytes(strUni)
        End If
    End Function
    Public Function SJIS_To_VbUnicode(ByRef bytCode() As Byte) As String
        Return System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(bytCode)
    End Function
    Public Function VbUnicode_To_SJIS(ByVal strUni As String) As Byte()
        Return System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes(strUni)
    End Function
    Public Function JIS_To_VbUnicode(ByRef bytCode() As Byte) As String
        Return System.Text.Encoding.GetEncoding("ISO-2022-JP").GetString(bytCode)
    End Function
    Public Function VbUnicode_To_JIS(ByVal strUni As String) As Byte()
        Return System.Text.Encoding.GetEncoding("ISO-2022-JP").GetBytes(strUni)
    End Function
    Public Function EUC_To_VbUnicode(ByRef bytCode() As Byte) As String
        Return System.Text.Encoding.GetEncoding("EUC-JP").GetString(bytCode)
    End Function
    Public Function VbUnicode_To_EUC(ByVal strUni As String) As Byte()
        Return System.Text.Encoding.GetEncoding("EUC-JP").GetBytes(strUni)
    End Function
    Public Function UTF7_To_VbUnicode(ByRef bytCode() As Byte) As String
        Return System.Text.Encoding.GetEncoding("UTF-7").GetString(bytCode)
    End Function
    Public Function VbUnicode_To_UTF7(ByVal strUni As String) As Byte()
        Return System.Text.Encoding.GetEncoding("UTF-7").GetBytes(strUni)
    End Function
    Public Function UTF8_To_VbUnicode(ByRef bytCode() As Byte) As String
        ' EF BB BF is the UTF-8 byte order mark; it is removed so the decoded string does not
        ' start with U+FEFF.
        Dim bomArray(2) As Byte
        bomArray(0) = &HEF
        bomArray(1) = &HBB
        bomArray(2) = &HBF
        Dim bytCut() As Byte = CutBOM(bytCode, bomArray)
        Return System.Text.Encoding.GetEncoding("UTF-8").GetString(bytCut)
    End Function
    Public Function VbUnicode_To_UTF8(ByVal strUni As String, Optional ByVal BOMflag As Boolean = False) As Byte()
        Dim byt() As Byte = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(strUni)
        If BOMflag = True Then
            Dim bomArray(2) As Byte
            bomArray(0) = &HEF
            bomArray(1) = &HBB
            bomArray(2) = &HBF
            Return AddBOM(byt, bomArray)
        Else
            Return byt
        End If
    End Function
    ''' <summary>
    ''' Returns a copy of bytCode with BOM removed only where BOM sits at the very start; the same
    ''' bytes later in the data are kept. With BOM EF BB BF, the input EF BB BF 41 gives 41, while
    ''' 41 EF BB BF stays four bytes.
    ''' </summary>
    Public Function CutBOM(ByRef bytCode() As Byte, ByRef BOM() As Byte) As Byte()
        Dim blnBOM As Boolean
        Dim bytRtn(UBound(bytCode)) As Byte
        Dim i As Long, j As Long
        Dim lngCnt As Long = -1
        For i = LBound(bytCode) To UBound(bytCode)
            blnBOM = False
            ' The second test requires bytCode to hold at least as many bytes as BOM, which keeps
            ' bytCode(i + j) in range.
            If i = LBound(bytCode) And i <= UBound(bytCode) - UBound(BOM) Then
                For j = LBound(BOM) To UBound(BOM)
                    If Not bytCode(i + j) = BOM(j) Then Exit For
                Next j
                ' j passes UBound(BOM) only if no byte mismatched. Adding UBound(BOM) to i, then
                ' the Next step, lands on the first byte after the mark.
                If j > UBound(BOM) Then
                    blnBOM = True
                    i = i + UBound(BOM)
                End If
            End If
            If Not blnBOM = True Then
                lngCnt = lngCnt + 1
                bytRtn(lngCnt) = bytCode(i)
            End If
        Next i
        ' lngCnt stays -1 when the input was empty or held only the mark. ReDim to -1 then returns
        ' an empty array.
        If lngCnt >= 0 Then
            ReDim Preserve bytRtn(lngCnt)
        Else
            ReDim bytRtn(-1)
        End If
        Return bytRtn
    End Function
    ''' <summary>
    ''' Returns a new array holding the BOM bytes followed by every byte of bytCode, growing it one
    ''' element per data byte. For BOM FF FE and data 41 00, the result is FF FE 41 00.
    ''' </summary>
    Public Function AddBOM(ByRef bytCode() As Byte, ByRef BOM() As Byte) As Byte()
        Dim bytRtn(UBound(BOM)) As Byte
        Dim i As Long
        For i = LBound(BOM) To UBound(BOM)
            bytRtn(i) = BOM(i)
        Next i
        For i = LBound(bytCode) To UBound(bytCode)
            ReDim Preserve bytRtn(UBound(bytRtn) + 1)
            bytRtn(UBound(bytRtn)) = bytCode(i)
        Next i
        Return bytRtn
    End Function
End Class
