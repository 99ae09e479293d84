''' <summary>
''' Splits a source string into word, symbol, string and number tokens, each tagged with the 1-based
''' line and column where it starts, and returns them as Token values in an ArrayList. The
''' constructor fixes the symbol characters, the comment markers and the number base. analyse then
''' walks the text once through nextChar, keeping one character of lookahead in cc. Whitespace and
''' end-of-line comments are dropped during that scan, and block comments are cut from the finished
''' token list in a second pass. charIs decides each token's kind, and the number branch can rewind
''' with pushPos and popPos and set a one-shot flag so that the same text is read again as a word.
''' </summary>
Public Class Lexer

    Enum TTokenType
        lexWord = 1
        lexSymbol = 2
        lexString = 3
        lexSpace = 4
        lexNumber = 5
    End Enum

    Enum NumberBase
        DEC = 1
        HEX = 2
        OCT = 3
        BIN = 4
    End Enum

    Structure Token
        Dim tokenType As TTokenType
        Dim value As String
        Dim line As Integer
        Dim column As Integer
        ''' <summary>
        ''' Arguments take column before line, the reverse of the field order; every call in analyse
        ''' passes startColumn and then startLine.
        ''' </summary>
        Sub New(ByVal tokenType As TTokenType, ByVal value As String, ByVal column As Integer, ByVal line As Integer)
            Me.tokenType = tokenType
            Me.value = value
            Me.column = column
            Me.line = line
        End Sub
    End Structure

    Private currentColumn As Integer
    Private currentLine As Integer
    Private strPos As Integer
    Private strString As String

    Private pushedPos As Integer
    Private pushedColumn, pushedLine As Integer

    ''' <summary>
    ''' Treated as a set of single characters: any character found anywhere in it lexes as a symbol,
    ''' and multi-character operators arise only as runs of these characters.
    ''' </summary>
    Private symbols As String
    Private eolComment As String
    Private commentStart As String
    Private commentEnd As String
    ''' <summary>
    ''' One-shot flag: charIs reads it and clears it on every call, so it affects only the
    ''' classification of the very next character.
    ''' </summary>
    Private forceNextIsNotNumber As Boolean = False
    Private numBase As NumberBase

    Sub New(ByVal str As String, ByVal symbols As String, ByVal eolComment As String, ByVal commentStart As String, ByVal commentEnd As String, ByVal numBase As NumberBase)
        MyBase.New()
        Me.strString = str
        Me.strPos = 0
        Me.symbols = symbols
        Me.eolComment = eolComment
        Me.commentStart = commentStart
        Me.commentEnd = commentEnd
        ' The marker characters join the symbol set so that comment markers lex as symbol runs,
        ' which the later steps can then recognise.
        Me.symbols += eolComment
        Me.symbols += commentStart
        Me.symbols += commentEnd
        Me.numBase = numBase
        Me.currentColumn = 1
        Me.currentLine = 1
    End Sub

    Private Function nextChar() As String
        ' Returns an empty string at end of input, and analyse uses "" as its end marker
        ' throughout.
        If strPos >= strString.Length Then Return ""
        Dim f As String
        f = strString.Substring(strPos, 1)
        strPos += 1
        ' Only LF starts a new line; a CR just advances the column, and the LF after it resets it
        ' to 1.
        If f = vbLf Then
            currentLine += 1
            currentColumn = 1
        Else
            currentColumn += 1
        End If
        Return f
    End Function

    ''' <summary>
    ''' Handles the end of input the same way as nextChar but leaves position, line and column
    ''' unchanged; it is used to look past a closing quote.
    ''' </summary>
    Private Function peekChar() As String
        If strPos >= strString.Length Then Return ""
        Dim f As String
        f = strString.Substring(strPos, 1)
        Return f
    End Function

    ''' <summary>
    ''' There is one saved slot, so a second push overwrites the first. popPos restores strPos with
    ''' the line and column.
    ''' </summary>
    Private Function pushPos()
        pushedPos = strPos
        pushedColumn = currentColumn
        pushedLine = currentLine
    End Function

    Private Function popPos()
        strPos = pushedPos
        currentColumn = pushedColumn
        currentLine = pushedLine
    End Function


    ''' <summary>
    ''' The checks run in a fixed order, so quotes win over the symbol set, and the symbol set wins
    ''' over whitespace and digits.
    ''' </summary>
    Private Function charIs(ByVal ch As String) As TTokenType
        Dim wasForced As Boolean = forceNextIsNotNumber
        forceNextIsNotNumber = False
        If ch = """" OrElse ch = "'" Then Return TTokenType.lexString
        If symbols.IndexOf(ch) <> -1 Then Return TTokenType.lexSymbol
        If ch = " " OrElse ch = ControlChars.Tab OrElse ch = vbCr OrElse ch = vbLf Then Return TTokenType.lexSpace
        ' In HEX mode only uppercase A-F count as digits here; lowercase letters are classed as
        ' word characters.
        If IsNumeric(ch) OrElse (ch = ".") _
        OrElse ((numBase = Lexer.NumberBase.HEX) And (Not wasForced) _
        And ((ch = "A") Or (ch = "B") Or (ch = "C") _
             Or (ch = "D") Or (ch = "E") Or (ch = "F"))) _
        Then Return TTokenType.lexNumber
        Return TTokenType.lexWord
    End Function

    Public Function analyse() As ArrayList
        Dim result As New ArrayList
        Dim cc, firstChar As String
        Dim nextType As TTokenType
        Dim startLine, startColumn As Integer

        Dim index As Long
        Dim current As Lexer.Token

        ' Each branch below must leave cc on the first character it did not take, or that
        ' character is lost or read twice.
        cc = nextChar()
        Do
            ' The token's position is taken before its first character is consumed.
            startColumn = Me.currentColumn
            startLine = Me.currentLine
            Select Case charIs(cc)

                Case TTokenType.lexString
                    Dim buffer As System.Text.StringBuilder
                    Dim end_quote As String, token As Boolean

                    buffer = New System.Text.StringBuilder
                    token = False
                    ' The opening quote is also the closing one, so a string opened with ' may
                    ' contain " and the reverse.
                    end_quote = cc
                    buffer.Append(cc)

                    Do
                        cc = nextChar()
                        If cc = end_quote Then
                            ' A doubled closing quote is an escape: the second quote is consumed
                            ' and only one is kept, so the input "a""b" gives the value "a"b",
                            ' outer quotes included.
                            If cc = peekChar() Then
                                nextChar()
                            Else
                                token = True
                            End If
                        End If
                        buffer.Append(cc)
                    Loop Until token Or cc = ""

                    result.Add(New Token(TTokenType.lexString, buffer.ToString, startColumn, startLine))
                    ' Moves past the closing quote so that cc holds the character after the
                    ' string; an unterminated string is still emitted, running to the end of
                    ' input.
                    cc = nextChar()

                Case TTokenType.lexSymbol
                    ' Parentheses are always single-character tokens, so "((" gives two tokens
                    ' rather than one run.
                    If cc = "(" OrElse cc = ")" Then
                        result.Add(New Token(TTokenType.lexSymbol, cc.ToString, startColumn, startLine))
                        cc = nextChar()
                    Else
                        Dim buffer As System.Text.StringBuilder
                        buffer = New System.Text.StringBuilder
                        Dim markers As String() = {eolComment, commentStart, commentEnd}

                        ' A run stops before a comment marker that follows it, unless the run so
                        ' far begins that marker, so "+/*" gives "+" and "/*".
                        Do
                            ' Substring(strPos - 1) in the stop test is the text from cc onward,
                            ' because nextChar has already moved strPos past it.
                            buffer.Append(cc)
                            cc = nextChar()
                        Loop Until buffer.ToString = commentStart _
                        OrElse buffer.ToString = commentEnd _
                        OrElse symbols.IndexOf(cc) = -1 OrElse cc = ")" _
                        OrElse cc = "(" OrElse cc = "" _
                        OrElse (Not Array.Exists(markers, Function(m) m.StartsWith(buffer.ToString)) _
                        AndAlso Array.Exists(markers, Function(m) strString.Substring(strPos - 1).StartsWith(m)))

                        ' A run beginning with the end-of-line marker produces no token;
                        ' characters are skipped up to the LF, which is left in cc and read as
                        ' whitespace next.
                        If buffer.ToString.StartsWith(eolComment) Then
                            While cc <> vbLf AndAlso cc <> ""
                                cc = nextChar()
                            End While
                        Else
                            result.Add(New Token(TTokenType.lexSymbol, buffer.ToString, startColumn, startLine))
                        End If
                    End If

                Case TTokenType.lexSpace
                    Dim buffer As System.Text.StringBuilder
                    buffer = New System.Text.StringBuilder
                    ' Whitespace is consumed without producing a token.
                    Do
                        buffer.Append(cc)
                        cc = nextChar()
                    Loop While charIs(cc) = TTokenType.lexSpace AndAlso cc <> ""

                Case TTokenType.lexWord
                    Dim buffer As System.Text.StringBuilder
                    buffer = New System.Text.StringBuilder
                    Do
                        buffer.Append(cc)
                        cc = nextChar()
                    Loop While charIs(cc) = TTokenType.lexWord AndAlso cc <> ""
                    ' The run ends at the first character of any other kind, so a digit or quote
                    ' right after letters starts a new token, as does an uppercase A-F in HEX
                    ' mode.
                    result.Add(New Token(TTokenType.lexWord, buffer.ToString, startColumn, startLine))


                Case TTokenType.lexNumber
                    ' Saves the position just after the first character, so a rewind below resumes
                    ' exactly where the word branch should continue.
                    pushPos()

                    Dim str As String, buffer As System.Text.StringBuilder
                    Dim afterE, isWord As Boolean
                    firstChar = cc
                    buffer = New System.Text.StringBuilder
                    afterE = False
                    isWord = False

                    Do
                        buffer.Append(cc)
                        cc = nextChar()

                        ' afterE lets a + or - right after an E stay in the number as an exponent
                        ' sign, as in 1e-5.
                        nextType = charIs(cc)

                        If cc.ToUpper = "E" Then afterE = True
                        ' In HEX mode E is classed as a number character, so the flag clears at
                        ' once and 1E-5 ends before the -; in DEC mode e is a word character, so
                        ' the flag survives until the 5.
                        If (afterE) And (nextType = TTokenType.lexNumber) Then afterE = False

                        ' Letters do not end the loop, so 12ab or 0x1F stay one number token
                        ' unless the HEX word check below applies.
                        If ((nextType = TTokenType.lexSpace) _
                        Or ((cc = "+") Or (cc = "-")) And (Not afterE)) Or ((nextType = TTokenType.lexSymbol) And (Not cc = "+") And (Not cc = "-")) Or (nextType = TTokenType.lexString) Then Exit Do


                        ' In HEX mode, a letter not listed here after a leading A-F means this run
                        ' is a word rather than a number; after a leading digit it stays in the
                        ' number.
                        If (nextType = TTokenType.lexWord) _
                        And (Not cc.ToUpper = "E") _
                        And (Not cc.ToUpper = "X") _
                        And (Not cc.ToUpper = "O") _
                        And (Not cc.ToUpper = "A") _
                        And (Not cc.ToUpper = "B") _
                        And (Not cc.ToUpper = "C") _
                        And (Not cc.ToUpper = "D") _
                        And (Not cc.ToUpper = "E") _
                        And (Not cc.ToUpper = "F") _
                        And "ABCDEF".Contains(firstChar) _
                        And numBase = NumberBase.HEX Then
                            isWord = True
                            Exit Do
                        End If

                    Loop Until cc = ""

                    ' Rewinds to just after firstChar and puts that character back in cc; the flag
                    ' makes charIs call it a word, so in HEX mode AG is reread as the word AG.
                    If isWord Then
                        forceNextIsNotNumber = True
                        cc = firstChar
                        popPos()
                    Else
                        str = buffer.ToString.Trim()
                        ' Adds the base prefix when it is missing: in HEX mode 1F becomes 0x1F and
                        ' 0x1F is left as it is, while DEC leaves the text unchanged.
                        If numBase = Lexer.NumberBase.BIN And Not str.StartsWith("0b") Then str = "0b" + str
                        If numBase = Lexer.NumberBase.HEX And Not str.StartsWith("0x") Then str = "0x" + str
                        If numBase = Lexer.NumberBase.OCT And Not str.StartsWith("0o") Then str = "0o" + str
                        result.Add(New Token(TTokenType.lexNumber, str, startColumn, startLine))
                    End If

            End Select
        Loop Until cc = ""

        ' Block comments are removed from the token list rather than from the text, so markers
        ' inside string tokens are not treated as comments.
        index = 0
        While index < result.Count
            current = result.Item(index)
            If current.tokenType = TTokenType.lexSymbol AndAlso current.value = commentStart Then
                Dim startToken As Long
                startToken = index
                Do
                    current = result.Item(index)
                    If current.tokenType = TTokenType.lexSymbol AndAlso current.value = commentEnd Then Exit Do
                    index += 1
                Loop Until index >= result.Count
                ' Removes everything from the start marker through the end marker inclusive; with
                ' no end marker, index reaches Count, and Math.Min limits the removal to the
                ' tokens that remain.
                result.RemoveRange(startToken, Math.Min(index + 1, result.Count) - startToken)
                ' Stays at startToken so that the token moved into the removed slot is checked
                ' too, since it may start another comment.
                index = startToken
            Else
                index += 1
            End If

        End While

        Return result
    End Function


End Class
