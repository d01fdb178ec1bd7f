' Compares two texts line by line and returns a 5-column string table whose row 0 is a header and
' whose other rows pair line numbers and display text from each side. TextDiff walks both line
' arrays from a shared last-aligned position (fend0, fend1) and asks FitAnalysis for anchor pairs
' where a run of equal lines starts. The lines skipped before each anchor are laid out by
' FitAnalysis2, tried once in each direction, or else placed side by side. Each anchor becomes one
' row. MyTrim supplies the whitespace-free comparison copies when blnNoSp is set.
Option Strict Off
Option Explicit On

Module modTextDiff
    Function TextDiff(ByVal strData0 As String, ByVal strData1 As String, Optional ByVal blnNoSp As Boolean = False, Optional ByVal p1 As Long = 5, Optional ByVal p2 As Long = 1, Optional ByVal p3 As Long = 1, Optional ByVal file0 As String = "file0PATH", Optional ByVal file1 As String = "file1PATH") As String(,)
        On Error Resume Next

        Dim data0() As String
        Dim disp0() As String
        Dim data1() As String
        Dim disp1() As String
        Dim fit As Collection
        Dim fit0 As Long
        Dim fit1 As Long
        Dim fend0 As Long
        Dim fend1 As Long
        Dim rtn(,) As String, rtn2(,) As String, rtn3(,) As String
        Dim minoffset As Long
        Dim matchoffset As Long
        Dim p4 As Long
        Dim matchoffset1 As Long
        Dim matchoffset2 As Long
        Dim mode As Long
        Dim rtnoffset As Long
        Dim idx As Long
        Dim idx_fitstart0 As Long

        ' CR LF and lone CR are folded to LF. The leading LF makes element 0 an empty placeholder,
        ' so real lines are numbered from 1 and the fit0 - 1 look-back never goes below 0.
        strData0 = Replace(strData0, vbCrLf, vbLf)
        strData0 = Replace(strData0, vbCr, vbLf)
        strData0 = vbLf & strData0
        data0 = Split(strData0, vbLf)
        ' A text ending in a newline leaves an empty last element, which is dropped. An empty
        ' input becomes the single placeholder element, so UBound is 0.
        If data0(UBound(data0)) = "" Then
            ReDim Preserve data0(UBound(data0) - 1)
        End If
        ' data0 holds the strings that are compared and disp0 the strings that are shown. With
        ' blnNoSp, only the compared copies lose their whitespace.
        If blnNoSp Then
            ReDim disp0(UBound(data0))
            For idx = 0 To UBound(disp0)
                disp0(idx) = data0(idx)
                data0(idx) = MyTrim(data0(idx))
            Next
        Else
            disp0 = data0
        End If

        strData1 = Replace(strData1, vbCrLf, vbLf)
        strData1 = Replace(strData1, vbCr, vbLf)
        strData1 = vbLf & strData1
        data1 = Split(strData1, vbLf)
        If data1(UBound(data1)) = "" Then
            ReDim Preserve data1(UBound(data1) - 1)
        End If
        If blnNoSp Then
            ReDim disp1(UBound(data1))
            For idx = 0 To UBound(disp1)
                disp1(idx) = data1(idx)
                data1(idx) = MyTrim(data1(idx))
            Next
        Else
            disp1 = data1
        End If

        ' Column 0 is TYPE, columns 1/2 are line number and text from file0, and columns 3/4 the
        ' same for file1. There are enough rows for every line of both texts on its own row plus
        ' the header.
        ReDim rtn(4, UBound(data0) + 1 + UBound(data1) + 1)

        rtnoffset = 0
        fend0 = 0
        fend1 = 0
        Do
            ' Pending window messages are processed on each pass so the UI keeps responding during
            ' long comparisons.
            System.Windows.Forms.Application.DoEvents()

            ' fend0 and fend1 are the last aligned line on each side. Once both reach their last
            ' index, nothing is left to place.
            If fend0 >= UBound(data0) And fend1 >= UBound(data1) Then
                '終了条件
                Exit Do
            End If

            fit = FitAnalysis(data0, data1, fend0, fend1, p1, p2, p3)

            ' The default anchor lies past both ends. If no candidate is chosen, the whole
            ' remainder is emitted as a gap, and fend then jumps past the end, which ends the
            ' loop.
            fit0 = UBound(data0) + 1 : fit1 = UBound(data1) + 1
            If fit.Count = 1 Then

                fit0 = fit.Item(1)(0)
                fit1 = fit.Item(1)(1)
            ElseIf fit.Count > 1 Then

                ' minoffset 0 marks "none yet". The nearest candidate by combined distance wins,
                ' and ties keep the earlier one. For example, with fend0 = fend1 = 10, (12,20)
                ' scores 12 and (15,13) scores 8, so (15,13) is taken.
                minoffset = 0
                For idx = 1 To fit.Count
                    matchoffset = fit.Item(idx)(0) - fend0 + (fit.Item(idx)(1) - fend1)

                    If minoffset = 0 Or minoffset > matchoffset Then
                        minoffset = matchoffset
                        fit0 = fit.Item(idx)(0)
                        fit1 = fit.Item(idx)(1)
                    End If
                Next
            End If

            ' The anchor slides back over equal lines so a matched block starts at its first equal
            ' line. It stops before either gap would become empty.
            Do While data0(fit0 - 1) = data1(fit1 - 1) And _
                     fit0 - 1 - fend0 > 0 And fit1 - 1 - fend1 > 0
                fit0 = fit0 - 1
                fit1 = fit1 - 1
            Loop

            If fit0 - 1 - fend0 > 0 And fit1 - 1 - fend1 > 0 Then
                ' p4 is the larger of the two gap sizes. It is the reference for accepting a
                ' FitAnalysis2 layout.
                p4 = fit0 - 1 - fend0
                If p4 < fit1 - 1 - fend1 Then
                    p4 = fit1 - 1 - fend1
                End If

                idx_fitstart0 = rtnoffset

                ReDim rtn2(4, -1)

                matchoffset1 = FitAnalysis2(rtn2, disp0, disp1, data0, data1, fend0, fend1, fit0, fit1, p1, p2, p3)

                ReDim rtn3(4, -1)
                matchoffset2 = FitAnalysis2(rtn3, disp1, disp0, data1, data0, fend1, fend0, fit1, fit0, p1, p2, p3)

                mode = 0

                ' The layout with fewer rows wins, and ties go to the one with more matched pairs.
                ' It is used only if its rows do not exceed 1.5 × p4; for gaps of 4 and 2 the
                ' limit is 6 rows.
                If UBound(rtn2, 2) < UBound(rtn3, 2) Or _
                        (UBound(rtn2, 2) = UBound(rtn3, 2) And matchoffset1 >= matchoffset2) Then
                    Debug.Print("mode1:" & p4 & ":" & UBound(rtn2, 2) & ":" & UBound(rtn2, 2) * 1.0 / p4)

                    If p4 * 1.5 >= UBound(rtn2, 2) Then
                        'OK
                        mode = 1
                    End If
                Else
                    Debug.Print("mode2:" & p4 & ":" & UBound(rtn3, 2) & ":" & UBound(rtn3, 2) * 1.0 / p4)

                    If p4 * 1.5 >= UBound(rtn3, 2) Then
                        'OK
                        mode = 2
                    End If
                End If

                If mode = 1 Then
                    For idx = 1 To UBound(rtn2, 2)
                        rtnoffset = rtnoffset + 1
                        rtn(1, rtnoffset) = rtn2(1, idx)
                        rtn(2, rtnoffset) = rtn2(2, idx)
                        rtn(3, rtnoffset) = rtn2(3, idx)
                        rtn(4, rtnoffset) = rtn2(4, idx)
                    Next
                ElseIf mode = 2 Then
                    For idx = 1 To UBound(rtn3, 2)
                        rtnoffset = rtnoffset + 1
                        ' The reversed call put file1 in columns 1/2, so the columns are swapped
                        ' back here.
                        rtn(1, rtnoffset) = rtn3(3, idx)
                        rtn(2, rtnoffset) = rtn3(4, idx)
                        rtn(3, rtnoffset) = rtn3(1, idx)
                        rtn(4, rtnoffset) = rtn3(2, idx)
                    Next
                Else
                    ' This is the fallback side-by-side layout. Both gaps start at row
                    ' idx_fitstart0 + 1 and pair up by position, and rtnoffset ends at
                    ' idx_fitstart0 plus the larger gap.
                    For idx = fend0 + 1 To fit0 - 1
                        rtnoffset = rtnoffset + 1
                        rtn(1, idx_fitstart0 + idx - fend0) = idx
                        rtn(2, idx_fitstart0 + idx - fend0) = disp0(idx)
                    Next
                    For idx = fend1 + 1 To fit1 - 1
                        ' rtnoffset only advances for file1 lines beyond the end of the file0 gap.
                        If rtnoffset < idx_fitstart0 + idx - fend1 Then
                            rtnoffset = rtnoffset + 1
                        End If
                        rtn(3, idx_fitstart0 + idx - fend1) = idx
                        rtn(4, idx_fitstart0 + idx - fend1) = disp1(idx)
                    Next
                End If
            ElseIf fit0 - 1 - fend0 > 0 And fit1 - 1 - fend1 <= 0 Then
                ' Only file0 has skipped lines, so they get rows with file1 columns left empty
                ' (later typed DEL).
                For idx = fend0 + 1 To fit0 - 1
                    rtnoffset = rtnoffset + 1
                    rtn(1, rtnoffset) = idx
                    rtn(2, rtnoffset) = disp0(idx)
                Next
            ElseIf fit0 - 1 - fend0 <= 0 And fit1 - 1 - fend1 > 0 Then
                For idx = fend1 + 1 To fit1 - 1
                    rtnoffset = rtnoffset + 1
                    rtn(3, rtnoffset) = idx
                    rtn(4, rtnoffset) = disp1(idx)
                Next
            End If

            ' An anchor row is written only for a real pair, never for the past-the-end default.
            If fit0 <= UBound(data0) And fit1 <= UBound(data1) Then

                rtnoffset = rtnoffset + 1
                rtn(1, rtnoffset) = fit0
                rtn(2, rtnoffset) = disp0(fit0)
                rtn(3, rtnoffset) = fit1
                rtn(4, rtnoffset) = disp1(fit1)

            End If

            fend0 = fit0
            fend1 = fit1

        Loop

        rtn(0, 0) = "TYPE"
        rtn(1, 0) = "NO."
        rtn(2, 0) = file0
        rtn(3, 0) = "NO."
        rtn(4, 0) = file1

        For idx = 1 To rtnoffset
            rtn(0, idx) = ""
            ' Line numbers are stored as strings and converted back for indexing. Rows with both
            ' sides present compare the compared copies, so with blnNoSp whitespace-only
            ' differences keep TYPE empty.
            If rtn(1, idx) = "" Then
                rtn(0, idx) = "ADD"
            ElseIf rtn(3, idx) = "" Then
                rtn(0, idx) = "DEL"
            ElseIf data0(rtn(1, idx)) <> data1(rtn(3, idx)) Then
                rtn(0, idx) = "UPD"
            End If
        Next

        ' The table is cut to the rows actually filled.
        ReDim Preserve rtn(4, rtnoffset)

        TextDiff = rtn

    End Function

    ''' <summary>
    ''' Returns candidate anchor pairs (index in fdata0, index in fdata1) lying after sumi0/sumi1.
    ''' If both first remaining lines match, that pair alone is returned when p3 is 1. Otherwise a
    ''' pair qualifies when p1 consecutive lines match and their joined text reaches p2 characters,
    ''' or when the run hits the end. An empty collection means no anchor.
    ''' </summary>
    Private Function FitAnalysis(ByRef fdata0() As String, ByRef fdata1() As String, sumi0 As Long, sumi1 As Long, p1 As Long, p2 As Long, p3 As Long) As Collection
        On Error Resume Next

        Dim candf As Boolean
        Dim candfinish As Boolean
        Dim fitfinish As Boolean
        Dim i0, i1, i2, offset As Long

        Dim w As String
        ' The same two-element array is reused, so each Add stores a Clone; otherwise every entry
        ' would share the last values.
        Dim fitdata() As Object = New Object(1) {}
        Dim rtn As New Collection
        ' The past-the-end pair is kept only if the scan loops never run, that is, when either
        ' side has no lines left.
        fitdata(0) = UBound(fdata0) + 1 : fitdata(1) = UBound(fdata1) + 1
        rtn.Add(fitdata.Clone())

        candf = False
        candfinish = False
        offset = 0

        ' The first scan goes in file0 order and takes, for each file0 line, the first file1 line
        ' that qualifies.
        For i0 = sumi0 + 1 To UBound(fdata0)
            System.Windows.Forms.Application.DoEvents()

            For i1 = sumi1 + 1 To UBound(fdata1)

                If candf Then
                    If fdata0(i0) = fdata1(i1) Then
                        w = fdata0(i0)
                        fitfinish = False
                        candfinish = True
                        For i2 = 1 To 99
                            ' At i2, lines i0 .. i0+i2-1 are already known equal, so i2 >= p1
                            ' means p1 equal lines. w grows only until it reaches p2 characters.
                            ' With p1 = 5 and p2 = 1, five equal lines with at least one character
                            ' among them qualify.
                            If (i2 >= p1 And Len(w) >= p2) Or i0 + i2 > UBound(fdata0) Then
                                fitfinish = True
                                Exit For
                            End If
                            If i0 + i2 > UBound(fdata0) Then
                                Exit For
                            End If
                            If i1 + i2 > UBound(fdata1) Then
                                Exit For
                            End If
                            If fdata0(i0 + i2) <> fdata1(i1 + i2) Then
                                Exit For
                            End If
                            If Len(w) < p2 Then
                                w = w & fdata0(i0 + i2)
                            End If
                        Next
                        If fitfinish = True Then
                            fitdata(0) = i0
                            fitdata(1) = i1
                            rtn.Add(fitdata.Clone())
                            Exit For
                        End If
                    End If
                Else
                    ' The first pair, if equal, is taken at once without the run-length test.
                    ' The seeded past-the-end pair is discarded here.
                    rtn = New Collection
                    candf = True
                    If fdata0(i0) = fdata1(i1) Then
                        fitdata(0) = i0
                        fitdata(1) = i1
                        rtn.Add(fitdata.Clone())
                        Exit For
                    End If
                End If

            Next

            ' p3 caps how many candidates each scan contributes. offset is the count before the
            ' scan.
            If rtn.Count - offset >= p3 Then Exit For

        Next
        offset = rtn.Count
        ' The second scan runs only if the first scan saw any equal pair. It goes in file1 order,
        ' so a candidate near in file1 but far in file0 can also be offered.
        If candf And candfinish Then
            For i1 = sumi1 + 1 To UBound(fdata1)
                System.Windows.Forms.Application.DoEvents()

                For i0 = sumi0 + 1 To UBound(fdata0)
                    If fdata0(i0) = fdata1(i1) Then
                        w = fdata0(i0)
                        fitfinish = False
                        For i2 = 1 To 99
                            If (i2 >= p1 And Len(w) >= p2) Or i1 + i2 > UBound(fdata1) Then
                                fitfinish = True
                                Exit For
                            End If
                            If i0 + i2 > UBound(fdata0) Then
                                Exit For
                            End If
                            If i1 + i2 > UBound(fdata1) Then
                                Exit For
                            End If
                            If fdata0(i0 + i2) <> fdata1(i1 + i2) Then
                                Exit For
                            End If
                            If Len(w) < p2 Then
                                w = w & fdata0(i0 + i2)
                            End If
                        Next
                        If fitfinish = True Then
                            fitdata(0) = i0
                            fitdata(1) = i1
                            rtn.Add(fitdata.Clone())
                            Exit For
                        End If
                    End If
                Next

                If rtn.Count - offset >= p3 Then Exit For

            Next
        End If

        FitAnalysis = rtn
    End Function

    ''' <summary>
    ''' Lays out one gap (sumi0+1..fit0-1 against sumi1+1..fit1-1) into rtn from row 1. Each fdata0
    ''' line is greedily paired with the next equal non-empty fdata1 line, and skipped fdata1 lines
    ''' share rows with unpaired fdata0 lines. It returns the number of pairs. For example, A,B,C
    ''' against X,B gives rows A/X, B/B, C/-, which is 3 rows and returns 1.
    ''' </summary>
    Private Function FitAnalysis2(ByRef rtn(,) As String, ByRef fdisp0() As String, ByRef fdisp1() As String, _
                       ByRef fdata0() As String, ByRef fdata1() As String, _
                    sumi0 As Long, sumi1 As Long, fit0 As Long, fit1 As Long _
                    , p1 As Long, p2 As Long, p3 As Long) As Long
        On Error Resume Next

        Dim fend0 As Long
        Dim i0, i1, i2, offset As Long
        Dim m_i1 As Long
        Dim m_flg As Boolean

        FitAnalysis2 = 0

        ' Sized for the worst case of every gap line on its own row.
        ReDim rtn(4, fit0 - sumi0 - 1 + fit1 - sumi1 - 1)

        offset = 0
        fend0 = offset

        ' fend0 is the row of the last pair and m_i1 its fdata1 index. Later placements start
        ' after them.
        m_i1 = sumi1

        For i0 = sumi0 + 1 To fit0 - 1
            System.Windows.Forms.Application.DoEvents()

            m_flg = True
            ' With p1 <= 1 and p2 <= 0 no pairing is tried, so the gap comes out purely side by
            ' side.
            If p1 > 1 Or p2 > 0 Then
                For i1 = m_i1 + 1 To fit1 - 1
                    If fdata0(i0) <> "" And fdata0(i0) = fdata1(i1) Then
                        For i2 = m_i1 + 1 To i1 - 1
                            ' Skipped fdata1 lines fill rows after the last pair, beside unpaired
                            ' fdata0 lines already there. offset grows only when they outnumber
                            ' those rows.
                            If offset < fend0 + i2 - m_i1 Then
                                offset = offset + 1
                            End If
                            rtn(3, fend0 + i2 - m_i1) = i2
                            rtn(4, fend0 + i2 - m_i1) = fdisp1(i2)
                        Next
                        FitAnalysis2 = FitAnalysis2 + 1

                        offset = offset + 1
                        rtn(1, offset) = i0
                        rtn(2, offset) = fdisp0(i0)
                        rtn(3, offset) = i1
                        rtn(4, offset) = fdisp1(i1)

                        fend0 = offset
                        m_i1 = i1

                        m_flg = False
                        Exit For
                    End If
                Next
            End If

            If m_flg Then
                offset = offset + 1
                rtn(1, offset) = i0
                rtn(2, offset) = fdisp0(i0)
            End If
        Next

        ' fdata1 lines after the last pair are placed the same way.
        For i1 = m_i1 + 1 To fit1 - 1
            If offset < fend0 + i1 - m_i1 Then
                offset = offset + 1
            End If
            rtn(3, fend0 + i1 - m_i1) = i1
            rtn(4, fend0 + i1 - m_i1) = fdisp1(i1)
        Next

        ReDim Preserve rtn(4, offset)

    End Function

    ''' <summary>
    ''' Removes every ASCII space, full-width space and tab anywhere in the line, not just at the
    ''' ends.
    ''' </summary>
    Private Function MyTrim(ByVal str As String) As String
        str = Replace(str, " ", "")
        str = Replace(str, "　", "")
        MyTrim = Replace(str, vbTab, "")
    End Function

End Module
