Option Strict Off
Option Explicit On

''' <summary>
''' Unit tests for NonDiffClass, run with xUnit, which builds a fresh instance of this class for
''' each test, so the nd field is never shared between tests. The diff tests flatten the table that
''' NonDiff returns into strings, so each whole table can be checked in one assertion. The converter
''' tests encode Japanese text in each code and decode it back. The GetCodeName tests feed it those
''' encodings, plus NUL-bearing and BOM-less data.
''' </summary>
Public Class NonDiffTests
    Private ReadOnly nd As New NonDiffClass

    ' Each row of the table as "TYPE|NO.|text|NO.|text".
    Private Shared Function Rows(ByVal tbl(,) As String) As String()
        ' The table is indexed (column, row): five columns of TYPE, left number, left text, right
        ' number and right text. Row 0 is the header, and it is kept so the file names get checked
        ' too.
        Dim rtn(UBound(tbl, 2)) As String
        For idx = 0 To UBound(tbl, 2)
            rtn(idx) = tbl(0, idx) & "|" & tbl(1, idx) & "|" & tbl(2, idx) & "|" & tbl(3, idx) & "|" & tbl(4, idx)
        Next
        Return rtn
    End Function

    <Fact>
    Public Sub NonDiff_MarksChangedAddedAndDeletedLines()
        ' CRLF, lone CR and lone LF each end a line, and a trailing ending adds no empty row, so
        ' both sides have four lines and d against new pairs as UPD.
        Dim strData0 = "a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf & "d" & vbCrLf
        Dim strData1 = "a" & vbCr & "B" & vbLf & "c" & vbLf & "new" & vbCr
        Dim tbl = nd.NonDiff(strData0, strData1, file0:="old.txt", file1:="new.txt")
        Assert.Equal({"TYPE|NO.|old.txt|NO.|new.txt",
                      "|1|a|1|a",
                      "UPD|2|b|2|B",
                      "|3|c|3|c",
                      "UPD|4|d|4|new"}, Rows(tbl))
        ' Without file names the header falls back to file0PATH and file1PATH. A line only on the
        ' left gets DEL with blank right cells, and a line only on the right gets ADD.
        tbl = nd.NonDiff("a" & vbLf & "b" & vbLf & "c", "a" & vbLf & "c" & vbLf & "d")
        Assert.Equal({"TYPE|NO.|file0PATH|NO.|file1PATH",
                      "|1|a|1|a",
                      "DEL|2|b||",
                      "|3|c|2|c",
                      "ADD|||3|d"}, Rows(tbl))
        ' With two candidates a pass, the equal first lines stay the nearest anchor.
        tbl = nd.NonDiff("a" & vbLf & "b" & vbLf & "a", "a" & vbLf & "c" & vbLf & "a", p3:=2)
        Assert.Equal({"TYPE|NO.|file0PATH|NO.|file1PATH",
                      "|1|a|1|a",
                      "UPD|2|b|2|c",
                      "|3|a|3|a"}, Rows(tbl))
    End Sub

    <Fact>
    Public Sub NonDiff_NoSpIgnoresSpaceAndTabChanges()
        ' The second lines differ by a leading tab and a trailing full-width space, which the flag
        ' also treats as blank.
        Dim strData0 = "a b" & vbLf & vbTab & "c" & vbLf & "d"
        Dim strData1 = "ab" & vbLf & "c　" & vbLf & "e"
        Assert.Equal({"TYPE|NO.|file0PATH|NO.|file1PATH",
                      "|1|a b|1|ab",
                      "|2|" & vbTab & "c|2|c　",
                      "UPD|3|d|3|e"}, Rows(nd.NonDiff(strData0, strData1, True)))
        ' Cell (0, 1) is the TYPE of the first data row, and without the flag a b against ab is
        ' UPD.
        Assert.Equal("UPD", nd.NonDiff(strData0, strData1)(0, 1))
    End Sub

    ' A gap with lines on both sides is aligned left-first, right-first, or side by side when
    ' neither alignment stays within 1.5 times the longer gap.
    <Theory>
    <InlineData("h,L1,K,L2,t1,t2,t3,t4,t5", "h,R1,R2,K,R3,t1,t2,t3,t4,t5",
                "|1|1,UPD|2|2,ADD||3,|3|4,UPD|4|5,|5|6")>
    <InlineData("h,C,A,B,t1,t2,t3,t4,t5", "h,A,B,C,t1,t2,t3,t4,t5",
                "|1|1,DEL|2|,|3|2,|4|3,ADD||4,|5|5")>
    <InlineData("h,A,x,x,x,t1,t2,t3,t4,t5", "h,y,y,y,A,t1,t2,t3,t4,t5",
                "|1|1,UPD|2|2,UPD|3|3,UPD|4|4,UPD|5|5,|6|6")>
    Public Sub NonDiff_AlignsBothSidesOfAGap(ByVal strData0 As String, ByVal strData1 As String, ByVal expected As String)
        ' Commas in the data stand for line breaks. In the second case keeping A and B equal gives
        ' four rows, within 4.5 for a three-line gap. In the third case keeping A would give seven
        ' rows, over the limit of six, so the lines pair up as UPD.
        Dim tbl = nd.NonDiff(Replace(strData0, ",", vbLf), Replace(strData1, ",", vbLf))
        Dim rtn As New List(Of String)
        ' Only rows 1 to 6 are checked, which skips the header and the tails of the longer tables.
        For idx = 1 To 6
            rtn.Add(tbl(0, idx) & "|" & tbl(1, idx) & "|" & tbl(3, idx))
        Next
        Assert.Equal(expected, Join(rtn.ToArray(), ","))
    End Sub

    <Fact>
    Public Sub Converters_RoundTripJapaneseText()
        Dim strText = "日本語のテキスト、カナとabc 123"
        Assert.Equal(strText, nd.UNICODE_To_VbUnicode(nd.VbUnicode_To_UNICODE(strText)))
        Assert.Equal(strText, nd.SJIS_To_VbUnicode(nd.VbUnicode_To_SJIS(strText)))
        Assert.Equal(strText, nd.JIS_To_VbUnicode(nd.VbUnicode_To_JIS(strText)))
        Assert.Equal(strText, nd.EUC_To_VbUnicode(nd.VbUnicode_To_EUC(strText)))
        Assert.Equal(strText, nd.UTF7_To_VbUnicode(nd.VbUnicode_To_UTF7(strText)))
        Assert.Equal(strText, nd.UTF8_To_VbUnicode(nd.VbUnicode_To_UTF8(strText)))

        ' With True, the UTF-16 bytes start with FF FE, followed by the first character U+65E5 in
        ' little-endian order.
        Dim byt = nd.VbUnicode_To_UNICODE(strText, True)
        Assert.Equal({CByte(&HFF), CByte(&HFE), CByte(&HE5), CByte(&H65)}, byt.Take(4))
        Assert.Equal(strText, nd.UNICODE_To_VbUnicode(byt))
        ' The UTF-8 BOM EF BB BF comes first, then E6, the lead byte of that character, and
        ' decoding takes the BOM back off.
        byt = nd.VbUnicode_To_UTF8(strText, True)
        Assert.Equal({CByte(&HEF), CByte(&HBB), CByte(&HBF), CByte(&HE6)}, byt.Take(4))
        Assert.Equal(strText, nd.UTF8_To_VbUnicode(byt))
    End Sub

    <Fact>
    Public Sub CutBOMAndAddBOM_OnlyAtTheStart()
        Dim bom() As Byte = {&HFF, &HFE}
        ' Only a BOM at the very start is removed. Data shorter than the BOM, or empty data, comes
        ' back unchanged, and data equal to the BOM comes back empty.
        Assert.Equal(New Byte() {&H41, &HFF, &HFE}, nd.CutBOM(New Byte() {&HFF, &HFE, &H41, &HFF, &HFE}, bom))
        Assert.Equal(New Byte() {&H41, &HFF, &HFE}, nd.CutBOM(New Byte() {&H41, &HFF, &HFE}, bom))
        Assert.Equal(New Byte() {&HFF}, nd.CutBOM(New Byte() {&HFF}, bom))
        Assert.Empty(nd.CutBOM(New Byte() {}, bom))
        Assert.Empty(nd.CutBOM(New Byte() {&HFF, &HFE}, bom))
        Assert.Equal(New Byte() {&HFF, &HFE, &H41}, nd.AddBOM(New Byte() {&H41}, bom))
    End Sub

    <Fact>
    Public Sub GetCodeName_NamesEachCode()
        Dim strText = "日本語のテキスト、カナとabc"
        Assert.Equal("UNICODE", nd.GetCodeName(nd.VbUnicode_To_UNICODE(strText, True)))
        Assert.Equal("SJIS", nd.GetCodeName(nd.VbUnicode_To_SJIS(strText)))
        Assert.Equal("JIS", nd.GetCodeName(nd.VbUnicode_To_JIS(strText)))
        Assert.Equal("EUC", nd.GetCodeName(nd.VbUnicode_To_EUC(strText)))
        Assert.Equal("UTF7", nd.GetCodeName(nd.VbUnicode_To_UTF7(strText)))
        Assert.Equal("UTF8", nd.GetCodeName(nd.VbUnicode_To_UTF8(strText)))
        ' A plus sign followed by one base64 character and no closing hyphen is still judged
        ' ASCII.
        Assert.Equal("ASCII", nd.GetCodeName(nd.VbUnicode_To_UTF8("plain text 1+2")))
        ' A NUL at an even index in five bytes rules out UTF-16, so the data counts as binary.
        Assert.Equal("BINARY", nd.GetCodeName(New Byte() {&H4D, &H5A, 0, 0, &H90}))
    End Sub

    <Fact>
    Public Sub GetCodeName_BinFlagPassesOverNul()
        ' The leading NUL makes the default judgement binary, while the True flag passes over it
        ' and judges the text around it.
        Dim byt = {CByte(0)}.Concat(nd.VbUnicode_To_SJIS("日本語のテキスト")).ToArray()
        Assert.Equal("BINARY", nd.GetCodeName(byt))
        Assert.Equal("SJIS", nd.GetCodeName(byt, True))
    End Sub

    <Fact>
    Public Sub GetCodeName_UTF16WithoutBOM()
        ' With no BOM, UTF-16 is still found because every NUL falls at an odd index and the
        ' length is even.
        Assert.Equal("UNICODE", nd.GetCodeName(nd.VbUnicode_To_UNICODE("abc 日本語")))
    End Sub
End Class
