Namespace Global.d4codeEditInterface

    ''' <summary>
    ''' Turns HTML source into a whole RTF document: tags in blue, quoted attribute values inside a
    ''' tag in maroon, comments in green, all other text black.
    ''' </summary>
    Public Class d4codeEditClass

        Private Const BLACK As Integer = 1, TAG As Integer = 2, VALUE As Integer = 3, COMMENT As Integer = 4

        ''' <summary>
        ''' fontsize is in points; RTF gives sizes in half-points. A tag runs from "&lt;" to its
        ''' "&gt;", a comment from "&lt;!--" to its "--&gt;"; either runs to the end when unclosed.
        ''' </summary>
        Public Function initinterface(ByVal htmltext As String, ByVal fontname As String, ByVal fontsize As Single) As String
            Dim rtf As New System.Text.StringBuilder
            rtf.Append("{\rtf1\ansi\deff0{\fonttbl{\f0\fnil " & fontname & ";}}")
            rtf.Append("{\colortbl ;\red0\green0\blue0;\red0\green0\blue255;\red128\green0\blue0;\red0\green128\blue0;}")
            rtf.Append("\uc1\pard\f0\fs" & CInt(fontsize * 2).ToString())
            Dim kind As Integer = BLACK, color As Integer = 0
            Dim ending As Integer = -1, opened As Integer = -1, quote As Char = Nothing
            For i As Integer = 0 To htmltext.Length - 1
                Dim ch As Char = htmltext.Chars(i)
                If kind = BLACK And ch = "<"c Then
                    If String.CompareOrdinal(htmltext, i, "<!--", 0, 4) = 0 Then
                        kind = COMMENT
                        ending = htmltext.IndexOf("-->", i + 4, StringComparison.Ordinal)
                        If ending >= 0 Then ending += 2 Else ending = htmltext.Length
                    Else
                        kind = TAG
                    End If
                ElseIf kind = TAG And (ch = """"c Or ch = "'"c) Then
                    kind = VALUE
                    quote = ch
                    opened = i
                ElseIf kind = VALUE And ch = ">"c Then
                    kind = TAG
                End If
                If color <> kind Then
                    color = kind
                    rtf.Append("\cf" & color.ToString() & " ")
                End If
                Select Case ch
                    Case "\"c, "{"c, "}"c
                        rtf.Append("\" & ch)
                    Case vbCr
                        If i + 1 = htmltext.Length OrElse htmltext.Chars(i + 1) <> vbLf Then rtf.Append("\par" & vbCrLf)
                    Case vbLf
                        rtf.Append("\par" & vbCrLf)
                    Case vbTab
                        rtf.Append("\tab ")
                    Case Else
                        If AscW(ch) > 127 Then rtf.Append("\u" & (AscW(ch) - If(AscW(ch) > 32767, 65536, 0)).ToString() & "?") Else rtf.Append(ch)
                End Select
                If kind = COMMENT And i = ending Then
                    kind = BLACK
                ElseIf kind = TAG And ch = ">"c Then
                    kind = BLACK
                ElseIf kind = VALUE And ch = quote And i > opened Then
                    kind = TAG
                End If
            Next
            rtf.Append("}")
            Return rtf.ToString()
        End Function

    End Class

End Namespace
