Option Strict Off
Option Explicit On

''' <summary>
''' Compares two text files: prints the character code of each, then the diff table, one row a
''' line, tab separated. Usage: Example.exe FILE0 FILE1 [/nosp]
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe FILE0 FILE1 [/nosp]")
            Return
        End If
        Dim nd As New NonDiffNet.NonDiffClass
        Dim strData(1) As String
        Dim idx As Long
        For idx = 0 To 1
            Dim byt() As Byte = System.IO.File.ReadAllBytes(args(idx))
            Dim strCode As String = nd.GetCodeName(byt)
            Console.WriteLine(args(idx) & vbTab & strCode)
            ' ASCII and BINARY have no converter of their own.
            Dim strFunc As String = strCode & "_To_VbUnicode"
            If nd.GetType().GetMethod(strFunc) Is Nothing Then strFunc = "UTF8_To_VbUnicode"
            strData(idx) = CallByName(nd, strFunc, CallType.Method, byt)
        Next
        Dim blnNoSp As Boolean = args.Length > 2 AndAlso LCase(args(2)) = "/nosp"
        Dim tbl(,) As String = nd.NonDiff(strData(0), strData(1), blnNoSp, file0:=args(0), file1:=args(1))
        For idx = 0 To UBound(tbl, 2)
            Console.WriteLine(tbl(0, idx) & vbTab & tbl(1, idx) & vbTab & tbl(2, idx) & vbTab & tbl(3, idx) & vbTab & tbl(4, idx))
        Next
    End Sub
End Module
