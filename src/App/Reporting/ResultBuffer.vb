' Holds a report buffer record and two shared text helpers. ResultBuffer stores buffer state
' behind the IItem and IBuffer interfaces. TextParser.ParseLines walks text from an offset, line
' by line and token by token, tracking nesting depth and a toggled block state, and returns a
' character position. CollapseIndentation blanks regex matches with spaces of equal length, so
' positions found in the input still line up with its result.
Imports System.Text.RegularExpressions

Namespace App.Reporting
Partial Module ReportFormatter

    Private Class ResultBuffer
        Implements IItem, IBuffer

        Public Property Items As List(Of IItem)
        Public Property Title As String Implements IBuffer.Title
        Public Property Locator As Descriptor
        Public Property Label As String Implements IBuffer.Label
        Public Property Path As String Implements IBuffer.Path
        Public Property Key As String Implements IBuffer.Key
        Public Property Mode As EntryLevel Implements IBuffer.Mode
        Public Property Current As IItem Implements IBuffer.Current
        Public Property IsComplete As Boolean Implements IBuffer.IsComplete

        ''' <summary>
        ''' Starts as complete with Mode None and an empty Items list. Title, Label and Locator stay
        ''' Nothing until a caller sets them.
        ''' </summary>
        Public Sub New()
            Key = Nothing
            Path = Nothing
            IsComplete = True
            Current = Nothing
            Mode = EntryLevel.None
            Items = New List(Of IItem)()
        End Sub
    End Class

    Partial Private Class TextParser

        ''' <summary>
        ''' The private constructor stops instances from being created, so callers use only the
        ''' shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result is counted from offset, not from the start of text. It is the stop position
        ''' when a match is found; otherwise it is the position reached after the last line.
        ''' </summary>
        Public Shared Function ParseLines(offset As Integer, text As Object, skipPrefixes As Boolean) As Integer
            Dim position As Integer = -1
            Dim depth As Integer = 0
            Dim inBlock As Boolean = False
            Dim inNested As Boolean = False
            Dim found As Boolean = False
            Dim combined As String = Nothing
            Dim token As String = Nothing
            Dim splitter As New Regex("")
            Dim ch As String
            text = CStr(text).Substring(offset)
            ' Splitting on Lf drops the separators, so each line adds one to position for the Lf
            ' before it; position starts at -1, as the first line has none.
            For Each line As String In CStr(text).Split(New Char() {ControlChars.Lf})
                position += 1
                For Each part As String In splitter.Split(line)
                    token = part.ToLower()
                    If token IsNot "" AndAlso token IsNot "" Then
                        ' While outside a block, an opening token raises depth and a closing token
                        ' lowers it. The nested state clears only once depth drops to zero or
                        ' below, so inner pairs keep it set.
                        If token.StartsWith("") AndAlso Not inBlock Then
                            depth += 1
                            inNested = True
                        ElseIf (token.StartsWith("") Or token.EndsWith("")) AndAlso Not inBlock Then
                            depth -= 1
                            If depth <= 0 Then
                                inNested = False
                            End If
                        ElseIf (token.StartsWith("") Or token.EndsWith("") Or token.IndexOf("") > 0) AndAlso Not inNested Then
                            If Not inBlock Then
                                inBlock = True
                            Else
                                inBlock = False
                            End If
                        ElseIf Not inNested AndAlso Not inBlock Then
                            ' Prefix matches are checked only when skipPrefixes is False. The
                            ' combined check below still runs either way.
                            If Not skipPrefixes Then
                                If token.StartsWith("") Then
                                    found = True
                                ElseIf token.StartsWith("") Then
                                    found = True
                                End If
                            End If
                            If Not found Then
                                If token.Trim() Is "" Or token.Trim() Is "" Then
                                    ' combined is declared once per call and is never reset per
                                    ' line, so it gathers qualifying tokens across lines.
                                    If combined IsNot "" Then
                                        combined = combined & ""
                                    End If
                                    combined = combined & token
                                    If combined.Trim() = "" Then
                                        position -= 5
                                        found = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This walks backward while the character at position is in the listed set.
                    ' When it reaches one outside the set, it steps forward one, so position lands
                    ' on the first character of that trailing run.
                    If found Then
                        ch = ""
                        Do
                            position -= 1
                            ch = CStr(text).Substring(position, 1)
                            If Not (ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = "") Then
                                position += 1
                            End If
                        Loop While ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = "" OrElse ch = ""
                        Exit For
                    End If
                    ' Advancing by the token length keeps position in step with the characters
                    ' consumed on this line.
                    position += token.Length
                Next
                If found Then
                    Exit For
                End If
            Next
            splitter = Nothing
            Return position
        End Function

        Public Shared Function CollapseIndentation(input As Object) As String
            Dim result As String
            Dim pattern As Regex
            result = CStr(input)
            pattern = New Regex("", RegexOptions.Singleline)
            ' Each match is removed and replaced by the same number of spaces, so later match
            ' indices stay valid in result.
            For Each segment As Match In pattern.Matches(CStr(input), 0)
                result = result.Remove(segment.Index, segment.Length)
                result = result.Insert(segment.Index, New String(" "c, segment.Length))
            Next
            pattern = New Regex("", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.ExplicitCapture Or RegexOptions.IgnorePatternWhitespace)
            ' This pass also matches against the original input, not the partly blanked result.
            ' Its indices still hold because the first pass kept every length unchanged.
            For Each segment As Match In pattern.Matches(CStr(input), 0)
                result = result.Remove(segment.Index, segment.Length)
                result = result.Insert(segment.Index, New String(" "c, segment.Length))
            Next
            Return result
        End Function
    End Class

End Module
End Namespace
