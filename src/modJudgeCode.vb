Option Strict Off
Option Explicit On

Module modJudgeCode
    ''' <summary>
    ''' Judges the character code of raw data. Returns the prefix of the NonDiffClass converter
    ''' for it ("UNICODE", "SJIS", "JIS", "EUC", "UTF7", "UTF8"), or "ASCII" or "BINARY".
    ''' With blnBin False, NUL bytes outside UTF-16 mean binary data; with blnBin True they are
    ''' passed over and the text around them is judged.
    ''' </summary>
    Function JudgeCode(ByRef bytCode() As Byte, Optional ByVal blnBin As Boolean = False) As String
        Dim byt() As Byte
        Dim idx As Long
        Dim lngCnt As Long
        Dim blnEvenNul As Boolean
        Dim blnHigh As Boolean

        ' BOM
        If UBound(bytCode) >= 1 AndAlso bytCode(0) = &HFF AndAlso bytCode(1) = &HFE Then Return "UNICODE"
        If UBound(bytCode) >= 2 AndAlso bytCode(0) = &HEF AndAlso bytCode(1) = &HBB AndAlso bytCode(2) = &HBF Then Return "UTF8"

        ' NUL bytes. byt keeps the data without them, so it is shorter when there are any.
        ReDim byt(UBound(bytCode))
        lngCnt = -1
        For idx = LBound(bytCode) To UBound(bytCode)
            If bytCode(idx) = 0 Then
                If idx Mod 2 = 0 Then blnEvenNul = True
            Else
                lngCnt = lngCnt + 1
                byt(lngCnt) = bytCode(idx)
            End If
        Next
        If lngCnt < UBound(bytCode) Then
            ' UTF-16 little-endian: the high byte of ASCII characters is 00, at odd indexes only.
            If (UBound(bytCode) + 1) Mod 2 = 0 And Not blnEvenNul Then Return "UNICODE"
            If Not blnBin Then Return "BINARY"
        End If
        ReDim Preserve byt(lngCnt)

        For idx = 0 To UBound(byt)
            If byt(idx) >= &H80 Then
                blnHigh = True
                Exit For
            End If
        Next

        If Not blnHigh Then
            ' ISO-2022-JP escapes: ESC $ and ESC (
            For idx = 0 To UBound(byt) - 1
                If byt(idx) = &H1B And (byt(idx + 1) = &H24 Or byt(idx + 1) = &H28) Then Return "JIS"
            Next
            ' UTF-7: "+", at least three base64 characters, then "-"
            For idx = 0 To UBound(byt)
                If byt(idx) = &H2B Then
                    lngCnt = 0
                    Do While idx + lngCnt + 1 <= UBound(byt) AndAlso IsBase64(byt(idx + lngCnt + 1))
                        lngCnt = lngCnt + 1
                    Loop
                    If lngCnt >= 3 AndAlso idx + lngCnt + 1 <= UBound(byt) AndAlso byt(idx + lngCnt + 1) = &H2D Then Return "UTF7"
                End If
            Next
            Return "ASCII"
        End If

        If IsUTF8(byt) Then Return "UTF8"
        lngCnt = CountEUC(byt)
        If lngCnt >= 0 And lngCnt < CountSJIS(byt) Then Return "EUC"
        Return "SJIS"
    End Function

    Private Function IsBase64(ByVal b As Byte) As Boolean
        IsBase64 = (b >= &H41 And b <= &H5A) Or (b >= &H61 And b <= &H7A) Or (b >= &H30 And b <= &H39) Or b = &H2B Or b = &H2F
    End Function

    ''' <summary>
    ''' True when every byte of 80 and above lies in a well-formed UTF-8 sequence.
    ''' </summary>
    Private Function IsUTF8(ByRef byt() As Byte) As Boolean
        Dim idx As Long, i As Long
        Dim lngFollow As Long
        idx = 0
        Do While idx <= UBound(byt)
            If byt(idx) < &H80 Then
                lngFollow = 0
            ElseIf byt(idx) >= &HC2 And byt(idx) <= &HDF Then
                lngFollow = 1
            ElseIf byt(idx) >= &HE0 And byt(idx) <= &HEF Then
                lngFollow = 2
            ElseIf byt(idx) >= &HF0 And byt(idx) <= &HF4 Then
                lngFollow = 3
            Else
                Return False
            End If
            For i = 1 To lngFollow
                If idx + i > UBound(byt) Then Return False
                If byt(idx + i) < &H80 Or byt(idx + i) > &HBF Then Return False
            Next
            idx = idx + 1 + lngFollow
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Number of characters when read as EUC-JP, or -1 when the data is not valid EUC-JP.
    ''' </summary>
    Private Function CountEUC(ByRef byt() As Byte) As Long
        Dim idx As Long
        Dim lngCnt As Long
        idx = 0
        Do While idx <= UBound(byt)
            If byt(idx) < &H80 Then
                idx = idx + 1
            ElseIf byt(idx) >= &HA1 And byt(idx) <= &HFE And idx + 1 <= UBound(byt) AndAlso (byt(idx + 1) >= &HA1 And byt(idx + 1) <= &HFE) Then
                idx = idx + 2
            ElseIf byt(idx) = &H8E And idx + 1 <= UBound(byt) AndAlso (byt(idx + 1) >= &HA1 And byt(idx + 1) <= &HDF) Then
                idx = idx + 2
            ElseIf byt(idx) = &H8F And idx + 2 <= UBound(byt) AndAlso (byt(idx + 1) >= &HA1 And byt(idx + 1) <= &HFE And byt(idx + 2) >= &HA1 And byt(idx + 2) <= &HFE) Then
                idx = idx + 3
            Else
                Return -1
            End If
            lngCnt = lngCnt + 1
        Loop
        Return lngCnt
    End Function

    ''' <summary>
    ''' Number of characters when read as Shift_JIS. A byte that fits no rule counts as one.
    ''' </summary>
    Private Function CountSJIS(ByRef byt() As Byte) As Long
        Dim idx As Long
        Dim lngCnt As Long
        idx = 0
        Do While idx <= UBound(byt)
            If ((byt(idx) >= &H81 And byt(idx) <= &H9F) Or (byt(idx) >= &HE0 And byt(idx) <= &HFC)) And idx + 1 <= UBound(byt) AndAlso _
                    ((byt(idx + 1) >= &H40 And byt(idx + 1) <= &H7E) Or (byt(idx + 1) >= &H80 And byt(idx + 1) <= &HFC)) Then
                idx = idx + 2
            Else
                idx = idx + 1
            End If
            lngCnt = lngCnt + 1
        Loop
        Return lngCnt
    End Function
End Module
