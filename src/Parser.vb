' Turns a list of lexer tokens into a tree of nodes and evaluates that tree to a Double. Parser
' walks the tokens by recursive descent over priority levels 0 to 6, from assignment down to
' numbers, brackets, functions and variables, and moves one shared token position forward as it
' goes. Each node's eval calls eval on its children and passes down the PropertyHolder, which sets
' the angle unit for trigonometric functions. Every TVariable made during one parse call holds the
' Hashtable given to parse, so an assignment is seen by later reads of the same name.
Imports System.Collections.Specialized

Public Class PropertyHolder
  Public Enum AngleUnit
    DEG = 1
    RAD = 2
    GRAD = 3
  End Enum

  ''' <summary>
  ''' Angle unit used by TFunction for SIN, COS and TAN inputs and for ASIN, ACOS and ATAN results;
  ''' the caller sets it before calling eval.
  ''' </summary>
  Public aUnit As AngleUnit
End Class

''' <summary>
''' Leaf for a number literal that parseExpr has already converted, so eval just returns the stored
''' value.
''' </summary>
Public Class TDouble
  Implements SyntaxBase

  Public value As Double

  Public Sub New(ByVal value As Double)
    Me.value = value
  End Sub

  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    Return value
  End Function
End Class

Public Class TConst
  Implements SyntaxBase

  Public value As Double

  ''' <summary>
  ''' CDbl follows the current culture's number format, unlike the culture-fixed parsing the parser
  ''' uses for literals.
  ''' </summary>
  Public Sub New(ByVal value As String)
    Me.value = CDbl(value)
  End Sub

  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    Return value
  End Function
End Class

Public Class TVariable
  Implements SyntaxBase

  Public name As String
  ''' <summary>
  ''' Shared by reference with the Hashtable passed to Parser.parse, not copied, so values stored
  ''' here stay visible to the caller.
  ''' </summary>
  Public vartable As Hashtable

  Public Sub New(ByVal name As String, ByRef vartable As Hashtable)
    Me.name = name
    Me.vartable = vartable
  End Sub

  ''' <summary>
  ''' Adds the name on first assignment and overwrites it afterwards, so a repeated assignment never
  ''' throws for a duplicate key.
  ''' </summary>
  Public Sub setValue(ByVal value As Object)
    If vartable.ContainsKey(name) Then
      vartable(name) = value
    Else
      vartable.Add(name, value)
    End If
  End Sub

  ''' <summary>
  ''' A name that has never been assigned reads as 0 instead of raising an error.
  ''' </summary>
  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    If vartable.ContainsKey(name) Then
      Return CType(vartable(name), Double)
    End If
    Return 0
  End Function
End Class

Public Class TBinOp
  Implements SyntaxBase

  Public left, right As SyntaxBase
  ''' <summary>
  ''' Set only for a binary node that was written inside brackets; the reassociation steps in Parser
  ''' skip such nodes, so 8-(3-2) keeps its grouping.
  ''' </summary>
  Public forcePriority As Boolean
  Public opDef As BinaryOperator

  Public Sub New(ByVal opDef As BinaryOperator, ByVal left As SyntaxBase, ByVal right As SyntaxBase)
    Me.opDef = opDef
    Me.left = left
    Me.right = right
    Me.forcePriority = False
  End Sub

  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    ' Both operands are evaluated before the operator is chosen, so for an assignment the target
    ' variable is read first (0 if it is new).
    Dim l As Double = left.eval(prop)
    Dim r As Double = right.eval(prop)

    Select Case opDef
      ' Bitwise operators convert both sides to Int64 with VB rounding (ties to even), so 2.5 AND
      ' 3 becomes 2 AND 3 = 2, and the result is widened back to Double.
      Case BinaryOperator.BIN_AND
        Return CType(l, Int64) And CType(r, Int64)
      Case BinaryOperator.BIN_OR
        Return CType(l, Int64) Or CType(r, Int64)
      Case BinaryOperator.BIN_XOR
        Return CType(l, Int64) Xor CType(r, Int64)
      Case BinaryOperator.BIN_DIV
        Return l / r
      Case BinaryOperator.BIN_MUL
        Return l * r
      ' VB Mod on Doubles keeps the sign of the left side: -7 MOD 3 gives -1.
      Case BinaryOperator.BIN_MOD
        Return l Mod r
      Case BinaryOperator.BIN_PLUS
        Return l + r
      Case BinaryOperator.BIN_MINUS
        Return l - r
      Case BinaryOperator.BIN_EXP
        Return l ^ r
      Case BinaryOperator.BIN_ASSIGN
        ' Only a variable can take a value; the right-hand result is stored and also returned, so
        ' a=b=3 sets both names to 3.
        If TypeOf (left) Is TVariable Then
          CType(left, TVariable).setValue(r)
          Return r
        End If
        Throw New Exception("Assignment to non variable")
    End Select
    Return Nothing
  End Function
End Class

Public Class TUnOp
  Implements SyntaxBase

  Public expr As SyntaxBase
  Public opDef As UnaryOperator

  Public Sub New(ByVal opDef As UnaryOperator, ByVal expr As SyntaxBase)
    Me.opDef = opDef
    Me.expr = expr
  End Sub

  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    Select Case opDef
      Case UnaryOperator.UN_NEG
        Return -expr.eval(prop)
      Case UnaryOperator.UN_NOT
        ' Bitwise complement of the Int64 value, so NOT 5 gives -6.
        Return Not CType(expr.eval(prop), Int64)
    End Select
    Return Nothing
  End Function
End Class

''' <summary>
''' Node for a named function call; the name is matched without regard to case, and the argument
''' count is checked before any argument is evaluated.
''' </summary>
Public Class TFunction
  Implements SyntaxBase

  Public name As String
  Public args As ArrayList

  Private Sub checkArgs(ByVal expected As Integer)
    If args.Count <> expected Then
      Throw New Exception("Function '" & name & "' has invalid number of arguments")
    End If
  End Sub

  Public Sub New(ByVal name As String, ByVal args As ArrayList)
    Me.name = name
    Me.args = args
  End Sub

  Private Function RadToDeg(ByVal rad As Double) As Double
    Return rad * 180 / Math.PI
  End Function

  Private Function DegToRad(ByVal deg As Double) As Double
    Return deg * Math.PI / 180
  End Function

  ''' <summary>
  ''' GRAD is scaled by 0.9 to degrees before conversion: 100 grad becomes 90 degrees, which is pi/2
  ''' radians.
  ''' </summary>
  Private Function convertToRad(ByVal val As Double, ByVal prop As PropertyHolder) As Double
    Select Case prop.aUnit
      Case PropertyHolder.AngleUnit.RAD
        Return val
      Case PropertyHolder.AngleUnit.GRAD
        Return DegToRad(val * 0.9)
      Case PropertyHolder.AngleUnit.DEG
        Return DegToRad(val)
    End Select
  End Function

  ''' <summary>
  ''' Inverse of convertToRad: pi/2 radians becomes 90 degrees, and for GRAD 90 / 0.9 = 100.
  ''' </summary>
  Private Function convertFromRad(ByVal val As Double, ByVal prop As PropertyHolder) As Double
    Select Case prop.aUnit
      Case PropertyHolder.AngleUnit.RAD
        Return val
      Case PropertyHolder.AngleUnit.GRAD
        Return RadToDeg(val) / 0.9
      Case PropertyHolder.AngleUnit.DEG
        Return RadToDeg(val)
    End Select
  End Function


  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    Select Case Me.name.ToUpper()

      'Algebraische Funktionen
      Case "SQRT"
        checkArgs(1)
        Return Math.Sqrt(CType(args(0), SyntaxBase).eval(prop))
      Case "ABS"
        checkArgs(1)
        Return Math.Abs(CType(args(0), SyntaxBase).eval(prop))
      Case "MAX"
        checkArgs(2)
        Return Math.Max(CType(args(0), SyntaxBase).eval(prop), CType(args(1), SyntaxBase).eval(prop))
      Case "MIN"
        checkArgs(2)
        Return Math.Min(CType(args(0), SyntaxBase).eval(prop), CType(args(1), SyntaxBase).eval(prop))
      Case "POW"
        checkArgs(2)
        Return Math.Pow(CType(args(0), SyntaxBase).eval(prop), CType(args(1), SyntaxBase).eval(prop))
      Case "ROOT"
        checkArgs(2)
        ' The first argument is the degree of the root and the second the radicand: ROOT(3, 27) =
        ' 27 ^ (1/3) = 3.
        Return Math.Pow(CType(args(1), SyntaxBase).eval(prop), 1 / CType(args(0), SyntaxBase).eval(prop))

        'Winkelfunktionen
      Case "SIN"
        checkArgs(1)
        ' With DEG set, SIN(30) turns 30 into pi/6 radians and gives 0.5.
        Return Math.Sin(convertToRad(CType(args(0), SyntaxBase).eval(prop), prop))
      Case "ASIN"
        checkArgs(1)
        ' The inverse functions work in radians and their result is converted into the chosen
        ' unit, so with DEG set ASIN(1) gives 90.
        Return convertFromRad(Math.Asin(CType(args(0), SyntaxBase).eval(prop)), prop)
      Case "COS"
        checkArgs(1)
        Return Math.Cos(convertToRad(CType(args(0), SyntaxBase).eval(prop), prop))
      Case "ACOS"
        checkArgs(1)
        Return convertFromRad(Math.Acos(CType(args(0), SyntaxBase).eval(prop)), prop)
      Case "TAN"
        checkArgs(1)
        Return Math.Tan(convertToRad(CType(args(0), SyntaxBase).eval(prop), prop))
      Case "ATAN"
        checkArgs(1)
        Return convertFromRad(Math.Atan(CType(args(0), SyntaxBase).eval(prop)), prop)

        'Logarithmische Funktionen
      Case "LOG"
        checkArgs(1)
        Return Math.Log10(CType(args(0), SyntaxBase).eval(prop))
      Case "LN"
        checkArgs(1)
        Return Math.Log(CType(args(0), SyntaxBase).eval(prop))

        'Kombinatorische Funktionen
      Case "FAC"
        checkArgs(1)
        Dim res As Int64 = 1
        ' Multiplies 1·2·…·n while i stays at or below the argument, so FAC(0) is 1 because the
        ' loop never runs, and FAC(3.5) stops at 3 and gives 6.
        For i As Double = 1 To CType(args(0), SyntaxBase).eval(prop)
          res *= i
        Next
        Return res

      Case Else
        Throw New Exception("Unknown function '" & Me.name & "'")
    End Select
  End Function
End Class

Public Class TExpressions
  Implements SyntaxBase

  Public exprns As ArrayList

  Public Sub New(ByVal exprns As ArrayList)
    Me.exprns = exprns
  End Sub

  Public Function eval(ByVal prop As PropertyHolder) As Double Implements SyntaxBase.eval
    Return Nothing
  End Function
End Class

Public Class Parser
  Private tknList As ArrayList
  Private varTable As Hashtable
  Private valueCollection As NameValueCollection

  Public Sub New(ByVal tkn As ArrayList)
    tknList = tkn
  End Sub

  ''' <summary>
  ''' The variable table must be stored before parsing starts, because every TVariable is built with
  ''' it. An empty token list gives Nothing; tokens left over after a complete expression raise
  ''' "Syntax error".
  ''' </summary>
  Public Function parse(ByRef vartable As Hashtable) As SyntaxBase
    Me.varTable = vartable
    Dim parsePos As Int64 = 0
    Dim x As SyntaxBase = parseExpr(0, tknList, parsePos)
    If parsePos < tknList.Count Then
      Throw New Exception("Syntax error")
    End If

    Return x
  End Function

  'Parst einen Integer-String in beliebigen Zahlensystemen
  'Kann nur positive Ganzzahlen verarbeiten
  Private Function parseNumeric(ByVal number As String, ByVal base As Integer) As Double
    ' Reads digits from right to left, weighting each by base^position: "101" in base 2 is 1·1 +
    ' 0·2 + 1·4 = 5.
    Dim value As Double = 0
    Dim digit As Integer

    Dim pos As Integer = 0
    For i As Integer = number.Length - 1 To 0 Step -1
      digit = CInt(number.Substring(i, 1))
      If digit >= base Then
        Throw New Exception("Digit larger than allowed for base")
      End If
      value += Math.Pow(base, pos) * digit
      pos += 1
    Next

    Return value
  End Function

  ''' <summary>
  ''' Each level handles its own operators and hands operands to the next higher level, so a higher
  ''' number binds more tightly. At the end of the tokens it returns Nothing, which callers read as
  ''' "no operand".
  ''' </summary>
  Private Function parseExpr(ByVal prio As Integer, ByVal tkn As ArrayList, ByRef tokenPos As Int64) As SyntaxBase
    'Impossible to parse empty lists
    If tokenPos >= tkn.Count Then
      Return Nothing
    End If

    Select Case prio
      Case 0
        Dim nops As New Hashtable
        nops.Add("=", BinaryOperator.BIN_ASSIGN)
        Return parseBinOp(prio, nops, tkn, tokenPos)
      Case 1 'Token, bin_or, bin_and, bit_xor
        Dim nops As New Hashtable
        nops.Add("AND", BinaryOperator.BIN_AND)
        nops.Add("OR", BinaryOperator.BIN_OR)
        nops.Add("XOR", BinaryOperator.BIN_XOR)
        Return parseBinOp(prio, nops, tkn, tokenPos)
      Case 2
        Dim nops As New Hashtable
        nops.Add("+", BinaryOperator.BIN_PLUS)
        nops.Add("-", BinaryOperator.BIN_MINUS)
        Return parseBinOp(prio, nops, tkn, tokenPos)
      Case 3
        Dim nops As New Hashtable
        nops.Add("*", BinaryOperator.BIN_MUL)
        nops.Add("/", BinaryOperator.BIN_DIV)
        nops.Add("MOD", BinaryOperator.BIN_MOD)
        Return parseBinOp(prio, nops, tkn, tokenPos)
      Case 4
        Dim nops As New Hashtable
        nops.Add("^", BinaryOperator.BIN_EXP)
        Return parseBinOp(prio, nops, tkn, tokenPos)
      Case 5
        Dim nops As New Hashtable
        nops.Add("NOT", UnaryOperator.UN_NOT)
        nops.Add("-", UnaryOperator.UN_NEG)
        ' Because unary operators sit above ^, -2^2 is parsed as (-2)^2 = 4. Their operand is
        ' parsed at level 6, so a second prefix such as "- -3" reaches level 6 as a symbol and
        ' raises "Syntax error!".
        Return parseUnOp(prio, nops, tkn, tokenPos)
      Case 6 'Numeric  
        'Numbers
        If CType(tkn(CInt(tokenPos)), Lexer.Token).tokenType = Lexer.TTokenType.lexNumber Then
          ' The position moves past the literal before it is converted, so the conversion reads
          ' the previous token.
          tokenPos += 1
          Dim s As String = CType(tkn(CInt(tokenPos - 1)), Lexer.Token).value
          Dim d As Double = 0

          'Hexadecimal part
          If s.StartsWith("0x") Then
            ' Hex digits A to F map through their character codes to 10 to 15: "0x1F" gives 1·16 +
            ' 15 = 31.
            s = s.Substring(2).ToUpper
            Dim j As Integer
            Dim x As Integer

            j = 0
            For i As Integer = s.Length - 1 To 0 Step -1

              If s.Substring(i, 1) >= "A" And s.Substring(i, 1) <= "F" Then
                x = 10 + Asc(s.Substring(i, 1)) - 65
              Else
                x = CInt(s.Substring(i, 1))
              End If
              d += Math.Pow(16, j) * x
              j += 1
            Next
          ElseIf s.StartsWith("0b") Then
            'Binary
            d = parseNumeric(s.Substring(2), 2)
          ElseIf s.StartsWith("0o") Then
            'Octal
            d = parseNumeric(s.Substring(2), 8)
          Else 'Honorieren von . und , als Dezimaltrenner 
            ' CurrentCulture can be read-only, so a clone is changed instead; forcing "." as the
            ' decimal separator parses "3.5" as 3.5 whatever the system culture is.
            Dim ci As System.Globalization.CultureInfo = _
              CType(System.Globalization.CultureInfo.CurrentCulture.Clone(), System.Globalization.CultureInfo)
            ci.NumberFormat.NumberDecimalSeparator = "."
            d = Double.Parse(s, ci)
          End If
          Return New TDouble(d)
        End If
        If CType(tkn(CInt(tokenPos)), Lexer.Token).tokenType = Lexer.TTokenType.lexSymbol Then
          Dim t As Lexer.Token = CType(tkn(CInt(tokenPos)), Lexer.Token)
          If t.value = "(" Then
            tokenPos += 1
            ' Brackets restart at level 0, so an assignment or any operator may appear inside
            ' them.
            Dim st As SyntaxBase = parseExpr(0, tkn, tokenPos)
            t = CType(tkn(CInt(tokenPos)), Lexer.Token)
            If t.tokenType = Lexer.TTokenType.lexSymbol Then
              If CType(tkn(CInt(tokenPos)), Lexer.Token).value = ")" Then
                If Not st Is Nothing Then
                  If TypeOf (st) Is TBinOp Then
                    ' Marks the bracketed node so that reassociation in an enclosing expression
                    ' will not rotate through it.
                    CType(st, TBinOp).forcePriority = True
                  End If
                End If
                tokenPos += 1
                Return st
              End If
            End If
            Throw New Exception("Missing ')'")
          End If
        End If

        'Not 'symbol', check for function or variable
        If CType(tkn(CInt(tokenPos)), Lexer.Token).tokenType = Lexer.TTokenType.lexWord Then
          If tokenPos < tkn.Count - 1 Then 'Check if next token is an '('
            ' A word directly followed by "(" is a function call; any other word is a variable.
            If CType(tkn(CInt(tokenPos + 1)), Lexer.Token).value = "(" Then
              'Found function
              'Zuerst Name der Funktion holen
              Dim functionname As String = CType(tkn(CInt(tokenPos)), Lexer.Token).value
              'Dann Pos weitersetzen und Parameter holen
              tokenPos += 2
              ' Skips the name and the "(" first. If parseList finds no tokens left, it returns
              ' Nothing and the check below raises "Missing ')'".
              Dim functionargs As ArrayList = parseList(tkn, tokenPos)
              'Es muss noch die schliessende Klammer übrig sein
              If tokenPos < tkn.Count Then
                If CType(tkn(CInt(tokenPos)), Lexer.Token).value <> ")" Then
                  Throw New Exception("Missing ')' in function call")
                End If
              Else
                Throw New Exception("Missing ')' in function call")
              End If
              tokenPos += 1

              Return New TFunction(functionname, functionargs)
            End If
          End If
          'Found var
          'Wertübergabe an TVariable -> var object
          tokenPos += 1
          ' Every occurrence makes a new node, but all of them share the parser's variable table.
          Return New TVariable(CType(tkn(CInt(tokenPos - 1)), Lexer.Token).value, varTable)
        End If

    End Select
    Throw New Exception("Syntax error!")
  End Function

  Private Function parseBinOp(ByVal prio As Integer, ByVal op As Hashtable, _
                             ByVal tkn As ArrayList, ByRef tokenPos As Int64) As SyntaxBase
    'Impossible to parse empty lists
    If tokenPos >= tkn.Count Then
      Return Nothing
    End If
    ' A local copy of the position is used, so tokenPos changes only once an operand has actually
    ' been read.
    Dim p As Int64 = tokenPos
    Dim x As SyntaxBase = parseExpr(prio + 1, tkn, p)
    If p <> tokenPos And Not x Is Nothing And p < tkn.Count Then
      If op.ContainsKey(CType(tkn(CInt(p)), Lexer.Token).value.ToUpper) Then
        Dim bt As BinaryOperator = CType(op(CType(tkn(CInt(p)), Lexer.Token).value.ToUpper), BinaryOperator)
        p += 1
        ' Recursing at the same level gives 8-3+2 as 8-(3+2) at first; reAssociate then turns it
        ' into (8-3)+2 = 7.
        Dim y As SyntaxBase = parseExpr(prio, tkn, p)
        If y Is Nothing Then
          Throw New Exception("Right operand is missing")
        End If
        Dim t As SyntaxBase = reAssociate(New TBinOp(bt, x, y))
        tokenPos = p
        Return t
      End If
    End If
    tokenPos = p
    Return x
  End Function

  Private Function parseUnOp(ByVal prio As Integer, ByVal op As Hashtable, _
                             ByVal tkn As ArrayList, ByRef tokenPos As Int64) As SyntaxBase
    'Impossible to parse empty lists
    If tokenPos >= tkn.Count Then
      Return Nothing
    End If
    ' Operator names are upper-cased before lookup, so "not" and "NOT" are both accepted.
    If op.ContainsKey(CType(tkn(CInt(tokenPos)), Lexer.Token).value.ToUpper) Then
      Dim ut As UnaryOperator = CType(op(CType(tkn(CInt(tokenPos)), Lexer.Token).value.ToUpper), UnaryOperator)
      tokenPos += 1
      Dim y As SyntaxBase = parseExpr(prio + 1, tkn, tokenPos)
      Return New TUnOp(ut, y)
    Else
      Return parseExpr(prio + 1, tkn, tokenPos)
    End If
  End Function

  Private Function reAssociateMulDiv(ByVal syntaxTree As SyntaxBase) As SyntaxBase
    If TypeOf (syntaxTree) Is TBinOp Then
      Dim t As TBinOp = CType(syntaxTree, TBinOp)
      If t.opDef = BinaryOperator.BIN_DIV Or t.opDef = BinaryOperator.BIN_MUL Or t.opDef = BinaryOperator.BIN_MOD Then
        If TypeOf (t.right) Is TBinOp Then
          Dim right As TBinOp = CType(t.right, TBinOp)
          If Not right.forcePriority And (right.opDef = BinaryOperator.BIN_MUL Or right.opDef = BinaryOperator.BIN_DIV Or right.opDef = BinaryOperator.BIN_MOD) Then
            'Reassociation needed... 
            Dim l As SyntaxBase = t.left

            t.left = right
            t.right = right.right
            right.right = right.left
            right.left = l
            Dim op As BinaryOperator = right.opDef
            right.opDef = t.opDef
            t.opDef = op

            t.left = reAssociateMulDiv(t.left)
            t.right = reAssociateMulDiv(t.right)
            Return t
          End If
        End If
      End If
    End If
    Return syntaxTree
  End Function

  Private Function reAssociate(ByVal syntaxTree As SyntaxBase) As SyntaxBase
    ' Multiplication groups are fixed first; only the top node's own operator family is rotated,
    ' because lower levels were already rebuilt when they were parsed.
    Return reAssociateAddSub(reAssociateMulDiv(syntaxTree))
  End Function

  ''' <summary>
  ''' Same rotation as reAssociateMulDiv, for + and -: 8-(3-2) without brackets becomes (8-3)-2 = 3.
  ''' </summary>
  Private Function reAssociateAddSub(ByVal syntaxTree As SyntaxBase) As SyntaxBase
    If TypeOf (syntaxTree) Is TBinOp Then
      Dim t As TBinOp = CType(syntaxTree, TBinOp)
      If t.opDef = BinaryOperator.BIN_PLUS Or t.opDef = BinaryOperator.BIN_MINUS Then
        If TypeOf (t.right) Is TBinOp Then
          Dim right As TBinOp = CType(t.right, TBinOp)
          If Not right.forcePriority And (right.opDef = BinaryOperator.BIN_PLUS Or right.opDef = BinaryOperator.BIN_MINUS) Then
            'Reassociation needed... 
            Dim l As SyntaxBase = t.left

            t.left = right
            t.right = right.right
            right.right = right.left
            right.left = l
            Dim op As BinaryOperator = right.opDef
            right.opDef = t.opDef
            t.opDef = op

            t.left = reAssociateAddSub(t.left)
            t.right = reAssociateAddSub(t.right)
            Return t
          End If
        End If
      End If
    End If
    Return syntaxTree
  End Function

  ''' <summary>
  ''' Reads comma-separated expressions starting at tokenPos and leaves tokenPos on the first token
  ''' after the last argument, which the caller checks for ")".
  ''' </summary>
  Private Function parseList(ByVal tkn As ArrayList, ByRef tokenPos As Int64) As ArrayList
    'Impossible to parse empty lists
    If tokenPos >= tkn.Count Then
      Return Nothing
    End If
    Dim args As New ArrayList
    Dim arg As SyntaxBase
    Dim p As Int64
    Do
      p = tokenPos
      arg = parseExpr(0, tkn, tokenPos)
      ' An argument that consumed no tokens ends the list without adding an entry.
      If p = tokenPos Then
        Return args
      End If
      args.Add(arg)
      ' A comma continues the list; any other token ends it, and the caller must see ")" there.
      If tokenPos < tkn.Count Then
        If CType(tkn(CInt(tokenPos)), Lexer.Token).value = "," Then
          tokenPos += 1
        Else
          Exit Do
        End If
      Else
        Return args
      End If
    Loop
    Return args
  End Function
End Class
