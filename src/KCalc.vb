''' <summary>
''' A Windows Forms calculator whose button keypads and keyboard edit an expression text box, then
''' evaluate it through Lexer, Parser and the syntax tree that Parser returns. Button_Click
''' dispatches on each button's caption, so the caption is the command: captions it does not name
''' are typed literally into the expression. solve lexes the text in the current number base, parses
''' it against vartable and evaluates it with calcProp's angle unit, storing lastExpr and
''' lastResult. displayResult then appends both to the result history, formatted in the requested
''' base. Number base, angle unit and the two saved values are form state shared by the keypads, the
''' status labels and the Ans and Rcl buttons.
''' </summary>
Public Class KCalc
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Entry point: runs the message loop with a new calculator form as the main window.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(New KCalc)
    End Sub
    ' Visual buttons and init buttons
    Friend decButton(20) As BaseButton
    Friend hexButton(24) As BaseButton
    Friend octButton(20) As BaseButton
    Friend binButton(20) As BaseButton
    Friend navButton(6) As BaseButton
    Friend alphaButton(28) As BaseButton
    Friend kpButton(5) As BaseButton
    Friend mathButton(20) As BaseButton
    Friend compButton(20) As BaseButton
    Friend funCatButton(2) As BaseButton
    ' Variables
    Dim vartable As Hashtable = New Hashtable
    ''' <summary>
    ''' Text of the last expression solved, inserted back by Rcl.
    ''' </summary>
    Dim lastExpr As String = ""
    ''' <summary>
    ''' Value of the last successful evaluation, inserted by Ans and returned again by solve when
    ''' the expression is empty.
    ''' </summary>
    Dim lastResult As Double
    ''' <summary>
    ''' Base the lexer reads numbers in. displayResult also uses it to decide whether to tag a
    ''' result with its base.
    ''' </summary>
    Dim numbase As Lexer.NumberBase = Lexer.NumberBase.DEC
    ' Visual stuff
    Dim bmpMetal As Bitmap = New Bitmap(GetType(KCalc).Assembly.GetManifestResourceStream("PlusCalc.metal029.jpg"))
    ''' <summary>
    ''' Keypad layouts are indexed (row, column). An empty cell produces no button. "Calc" is drawn
    ''' two cells wide, so the cell to its right is left empty.
    ''' </summary>
    Dim decimalKeypad As String(,) = {{"7", "8", "9", "(", ")"}, _
        {"4", "5", "6", "*", "/"}, _
        {"1", "2", "3", "+", "-"}, _
        {"0", ".", "Exp", "Calc", ""}}
    Dim binKeypad As String(,) = {{"", "", "", "(", ")"}, _
        {"", "", "", "*", "/"}, _
        {"", "", "", "+", "-"}, _
        {"0", "1", "", "Calc", ""}}
    Dim octKeypad As String(,) = {{"", "", "", "(", ")"}, _
        {"6", "7", "", "*", "/"}, _
        {"3", "4", "5", "+", "-"}, _
        {"0", "1", "2", "Calc", ""}}
    Dim hexKeypad As String(,) = {{"C", "D", "E", "F", "(", ")"}, _
        {"8", "9", "A", "B", "*", "/"}, _
        {"4", "5", "6", "7", "+", "-"}, _
        {"0", "1", "2", "3", "Calc", ""}}
    Dim alphaKeypad As String(,) = {{"A", "B", "C", "D", "E", "F", "G"}, _
        {"H", "I", "J", "K", "L", "M", "N"}, _
        {"O", "P", "Q", "R", "S", "T", "U"}, _
        {"V", "W", "X", "Y", "Z", "", "="}}
    Dim navigateKeypad As String(,) = {{"Del", "BS", "Ans", "Rcl", "CL", "CLR"}}
    Dim mathKeypad As String(,) = {{"Sin", "Cos", "Tan", "√", "x√y"}, _
        {"ASin", "ACos", "ATan", "x²", "^"}, _
        {"10^x", "e^x", "π", "n!", ""}, _
        {"Log", "Ln", "", "DRG", ","}}
    Dim compKeypad As String(,) = {{"And", "Or", "Xor", "Not", ""}, _
        {"toBin", "toOct", "toHex", "toDec", ""}, _
        {"", "", "", "", ""}, _
        {"", "", "", "", ""}}
    Dim kpChooserKeyPad As String(,) = {{"Dec"}, _
        {"Hex"}, _
        {"Bin"}, _
        {"Oct"}, _
        {"Al"}}
    Dim funCatChooserKeyPad As String(,) = {{"Mat"}, _
        {"Cmp"}}
    Friend WithEvents hexPanel As System.Windows.Forms.Panel
    Friend WithEvents binPanel As System.Windows.Forms.Panel
    Friend WithEvents octPanel As System.Windows.Forms.Panel
    Friend WithEvents alphaPanel As System.Windows.Forms.Panel
    Friend WithEvents compPanel As System.Windows.Forms.Panel
    ''' <summary>
    ''' Holds the angle unit that the syntax tree's eval receives.
    ''' </summary>
    Dim calcProp As PropertyHolder = New PropertyHolder

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The hex, alpha, oct and bin panels overlay the numeric keypad exactly and start hidden;
        ' the chooser buttons show one of them at a time.
        hexPanel = New Panel
        hexPanel.Location = New Point(numeric.Location.X, numeric.Location.Y)
        hexPanel.Size = New Size(numeric.Size.Width, numeric.Size.Height)
        Me.Controls.Add(hexPanel)
        hexPanel.Hide()
        alphaPanel = New Panel
        alphaPanel.Location = New Point(numeric.Location.X, numeric.Location.Y)
        alphaPanel.Size = New Size(numeric.Size.Width, numeric.Size.Height)
        Me.Controls.Add(alphaPanel)
        alphaPanel.Hide()
        octPanel = New Panel
        octPanel.Location = New Point(numeric.Location.X, numeric.Location.Y)
        octPanel.Size = New Size(numeric.Size.Width, numeric.Size.Height)
        Me.Controls.Add(octPanel)
        octPanel.Hide()
        binPanel = New Panel
        binPanel.Location = New Point(numeric.Location.X, numeric.Location.Y)
        binPanel.Size = New Size(numeric.Size.Width, numeric.Size.Height)
        Me.Controls.Add(binPanel)
        binPanel.Hide()
        ' The computing panel overlays the math panel instead, and Mat and Cmp switch between the
        ' two.
        compPanel = New Panel
        compPanel.Location = New Point(mathPanel.Location.X, mathPanel.Location.Y)
        compPanel.Size = New Size(mathPanel.Size.Width, mathPanel.Size.Height)
        Me.Controls.Add(compPanel)
        compPanel.Hide()
        ' The keypads are filled only after every panel exists and has its final size, since
        ' addButton derives button sizes from the panel's width and height.
        setupNumericKeypad()
        setupNavigateKeypad()
        setupChooserKeypad()
        setupHexKeypad()
        setupAlphaKeypad()
        setupBinKeypad()
        setupOctKeypad()
        setupMathKeypad()
        setupCompKeypad()
        setupFunCatKeypad()
        expression.Focus()
        lblAngle.Text = "Deg"
        lblBase.Text = "Dec"
        ' Hashtable.Add throws on an existing key, so each name can be preloaded only once.
        vartable.Add("Pi", Math.PI)
        vartable.Add("e", Math.E)
        calcProp.aUnit = PropertyHolder.AngleUnit.DEG
        ' Overwrites the two label texts just set, with the same values derived from numbase and
        ' calcProp.
        updateStatusbar()
    End Sub

    Private Sub sizeControls()
    End Sub
    ''' <summary>
    ''' Keeps the status labels in step with numbase and the angle unit; it is called after every
    ''' change to either one.
    ''' </summary>
    Private Sub updateStatusbar()
        Select Case numbase
            Case Lexer.NumberBase.BIN
                lblBase.Text = "Bin"
            Case Lexer.NumberBase.DEC
                lblBase.Text = "Dec"
            Case Lexer.NumberBase.HEX
                lblBase.Text = "Hex"
            Case Lexer.NumberBase.OCT
                lblBase.Text = "Oct"
        End Select
        Select Case calcProp.aUnit
            Case PropertyHolder.AngleUnit.DEG
                lblAngle.Text = "Deg"
            Case PropertyHolder.AngleUnit.GRAD
                lblAngle.Text = "Grad"
            Case PropertyHolder.AngleUnit.RAD
                lblAngle.Text = "Rad"
        End Select
    End Sub
    ''' <summary>
    ''' Places one button in cell (x, y) of a totalx by totaly grid that fills pnl, with hInset and
    ''' vInset as both the margin and the gap. Empty captions are skipped.
    ''' </summary>
    Private Sub addButton(ByVal pnl As Panel, ByVal btnList As BaseButton(), ByVal clr As System.Drawing.Color, ByVal fontsize As Integer, ByVal totalx As Integer, ByVal totaly As Integer, ByVal hInset As Integer, ByVal vInset As Integer, ByVal x As Integer, ByVal y As Integer, ByVal btnText As String)
        If btnText = "" Then Exit Sub
        ' Width left after two margins and totalx - 1 gaps, shared among the columns. For example,
        ' a 300 pixel panel with 5 columns and an inset of 5 gives (300 - 10 - 20) / 5 = 54. The
        ' quotient is a Double, which is rounded when stored in the Integer.
        Dim iwidth As Integer = (pnl.Width - hInset * 2 - hInset * (totalx - 1)) / totalx
        Dim iheight As Integer = (pnl.Height - vInset * 2 - vInset * (totaly - 1)) / totaly
        Dim pos As Integer = x + y * totalx
        btnList(pos) = New BaseButton(clr, fontsize)
        btnList(pos).Location = New System.Drawing.Point(hInset + x * (iwidth + hInset), vInset + y * (iheight + vInset))
        ' The width is widened after the location is set, so Calc covers its own cell, the gap and
        ' the next cell. That next cell must be empty, or two buttons would overlap.
        If btnText = "Calc" Then
            iwidth = iwidth * 2
            iwidth = iwidth + hInset
        End If
        btnList(pos).Size = New System.Drawing.Size(iwidth, iheight)
        btnList(pos).Text = btnText
        pnl.Controls.Add(btnList(pos))
        ' Every button goes through one handler, which tells buttons apart by their Text.
        AddHandler btnList(pos).Click, AddressOf Button_Click
    End Sub
    Private Sub setupNumericKeypad()
        For x As Integer = 0 To 4
            For y As Integer = 0 To 3
                ' Keypad arrays are indexed (row, column) and addButton takes the column before
                ' the row, so the bounds must match the array shape, here 4 rows by 5 columns.
                addButton(numeric, decButton, System.Drawing.Color.SlateGray, 10, 5, 4, 5, 5, x, y, decimalKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupHexKeypad()
        ' The hex layout is 6 columns wide, which gives 24 cells that fit hexButton's 25 slots.
        For x As Integer = 0 To 5
            For y As Integer = 0 To 3
                addButton(hexPanel, hexButton, System.Drawing.Color.SlateGray, 10, 6, 4, 5, 5, x, y, hexKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupBinKeypad()
        For x As Integer = 0 To 4
            For y As Integer = 0 To 3
                addButton(binPanel, binButton, System.Drawing.Color.SlateGray, 10, 5, 4, 5, 5, x, y, binKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupOctKeypad()
        For x As Integer = 0 To 4
            For y As Integer = 0 To 3
                addButton(octPanel, octButton, System.Drawing.Color.SlateGray, 10, 5, 4, 5, 5, x, y, octKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupAlphaKeypad()
        ' Seven columns by four rows give 28 cells, matching alphaButton's top index of 28.
        For x As Integer = 0 To 6
            For y As Integer = 0 To 3
                addButton(alphaPanel, alphaButton, System.Drawing.Color.SlateGray, 10, 7, 4, 5, 5, x, y, alphaKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupNavigateKeypad()
        ' A single row of six navigation buttons with smaller insets and font.
        For x As Integer = 0 To 5
            For y As Integer = 0 To 0
                addButton(navigate, navButton, System.Drawing.Color.SlateBlue, 8, 6, 1, 3, 3, x, y, navigateKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupChooserKeypad()
        For x As Integer = 0 To 0
            For y As Integer = 0 To 4
                ' The chooser arrays are one column of five rows, so here the single column is
                ' 0 and y runs over the rows.
                addButton(keyPadChooser, kpButton, System.Drawing.Color.IndianRed, 8, 1, 5, 2, 5, x, y, kpChooserKeyPad(y, x))
            Next
        Next
    End Sub
    Private Sub setupFunCatKeypad()
        For x As Integer = 0 To 0
            For y As Integer = 0 To 1
                addButton(funCatChooser, funCatButton, System.Drawing.Color.OrangeRed, 8, 1, 2, 2, 5, x, y, funCatChooserKeyPad(y, x))
            Next
        Next
    End Sub
    Private Sub setupMathKeypad()
        For x As Integer = 0 To 4
            For y As Integer = 0 To 3
                addButton(mathPanel, mathButton, System.Drawing.Color.SeaGreen, 8, 5, 4, 5, 2, x, y, mathKeypad(y, x))
            Next
        Next
    End Sub
    Private Sub setupCompKeypad()
        For x As Integer = 0 To 4
            For y As Integer = 0 To 3
                addButton(compPanel, compButton, System.Drawing.Color.SeaGreen, 8, 5, 4, 5, 2, x, y, compKeypad(y, x))
            Next
        Next
    End Sub
    ''' <summary>
    ''' Replaces the current selection with value and leaves the caret selPos characters into the
    ''' inserted text, or after all of it when selPos is -1. For example, "10^" with selPos 3 puts
    ''' the caret just after "^", ready for the exponent.
    ''' </summary>
    Private Sub insertTextInExpr(ByVal value As String, Optional ByVal selPos As Integer = -1)
        ' The selection start is saved first, because rewriting Text moves the selection.
        Dim pos As Short = expression.SelectionStart
        expression.Text = expression.Text.Remove(expression.SelectionStart, expression.SelectionLength)
        expression.Text = expression.Text.Insert(pos, value)
        If selPos = -1 Then selPos = value.Length
        expression.Select(pos + selPos, 0)
    End Sub
    ''' <summary>
    ''' Inserts funName followed by parentheses holding args - 1 commas, and puts the caret just
    ''' inside the "(". For example, Root with 2 arguments inserts "Root(,)" with the caret before
    ''' the comma.
    ''' </summary>
    Private Sub insertFunction(ByVal funName As String, ByVal args As Integer)
        Dim pos As Short = expression.SelectionStart
        expression.Text = expression.Text.Remove(expression.SelectionStart, expression.SelectionLength)
        Dim funText As String = funName & "("
        Dim i As Integer
        For i = 2 To args
            funText = funText & ","
        Next
        funText = funText & ")"
        expression.Text = expression.Text.Insert(pos, funText)
        expression.Select(pos + funName.Length + 1, 0)
    End Sub
    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Caret position captured before any edit; most cases below rebuild Text and restore the
        ' caret from it.
        Dim pos As Short = Me.expression.SelectionStart
        Dim btext As String = CType(sender, Control).Text
        Select Case btext
            ' Backspace deletes the selection if there is one; otherwise it deletes the character
            ' before the caret and does nothing at position 0.
            Case "BS"
                If expression.SelectionLength > 0 Then
                    expression.Text = expression.Text.Remove(expression.SelectionStart, expression.SelectionLength)
                Else
                    pos = pos - 1
                    If pos < 0 Then Exit Sub
                    expression.Text = expression.Text.Remove(pos, 1)
                End If
                expression.Select(pos, 0)
            ' Delete deletes the selection if there is one; otherwise it deletes the character at
            ' the caret and does nothing at the end of the text.
            Case "Del"
                If expression.SelectionLength > 0 Then
                    expression.Text = expression.Text.Remove(expression.SelectionStart, expression.SelectionLength)
                Else
                    If pos = expression.Text.Length Then Exit Sub
                    expression.Text = expression.Text.Remove(pos, 1)
                End If
                expression.Select(pos, 0)
            Case "CL"
                expression.Text = ""
            Case "CLR"
                result.Text = ""
            ' Each base chooser shows only its own keypad and sets numbase, which changes how the
            ' lexer reads numbers in the next solve.
            Case "Hex"
                numeric.Hide()
                alphaPanel.Hide()
                binPanel.Hide()
                octPanel.Hide()
                hexPanel.Show()
                numbase = Lexer.NumberBase.HEX
                updateStatusbar()
            Case "Dec"
                alphaPanel.Hide()
                binPanel.Hide()
                octPanel.Hide()
                hexPanel.Hide()
                numeric.Show()
                numbase = Lexer.NumberBase.DEC
                updateStatusbar()
            ' The alphabetic keypad changes only the visible panel and keeps the current numbase.
            Case "Al"
                numeric.Hide()
                binPanel.Hide()
                octPanel.Hide()
                hexPanel.Hide()
                alphaPanel.Show()
            Case "Oct"
                numeric.Hide()
                binPanel.Hide()
                hexPanel.Hide()
                alphaPanel.Hide()
                octPanel.Show()
                numbase = Lexer.NumberBase.OCT
                updateStatusbar()
            Case "Bin"
                numeric.Hide()
                hexPanel.Hide()
                alphaPanel.Hide()
                octPanel.Hide()
                binPanel.Show()
                numbase = Lexer.NumberBase.BIN
                updateStatusbar()
            Case "Mat"
                compPanel.Hide()
                mathPanel.Show()
            Case "Cmp"
                mathPanel.Hide()
                compPanel.Show()
            ' These captions double as the function names written into the expression.
            Case "Sin", "Cos", "Tan", "ASin", "ACos", "ATan", "Log", "Ln"
                insertFunction(btext, 1)
            Case "x²"
                insertTextInExpr("^2")
            Case "√"
                insertFunction("Sqrt", 1)
            Case "x√y"
                insertFunction("Root", 2)
            Case "Y^x"
                insertTextInExpr("^", 0)
            Case "10^x"
                insertTextInExpr("10^", 3)
            Case "e^x"
                insertTextInExpr("e^", 2)
            Case "π"
                insertTextInExpr("Pi")
            Case "n!"
                insertFunction("Fac", 1)
            ' Logical operators are padded with spaces so they stay separate words next to
            ' operands.
            Case "And"
                insertTextInExpr(" And ")
            Case "Or"
                insertTextInExpr(" Or ")
            Case "Xor"
                insertTextInExpr(" Xor ")
            Case "Not"
                insertTextInExpr(" Not ")
            Case "Calc"
                solveAndDisplay()
            ' The to-base buttons re-evaluate the expression and show the result in that base
            ' without changing numbase. On empty input, solve keeps lastResult and lastExpr, so
            ' the previous line is shown again in the new base.
            Case "toDec"
                Dim cancel = False
                solve(cancel)
                If Not cancel Then displayResult(Lexer.NumberBase.DEC)
            Case "toHex"
                Dim cancel = False
                solve(cancel)
                If Not cancel Then displayResult(Lexer.NumberBase.HEX)
            Case "toOct"
                Dim cancel = False
                solve(cancel)
                If Not cancel Then displayResult(Lexer.NumberBase.OCT)
            Case "toBin"
                Dim cancel = False
                solve(cancel)
                If Not cancel Then displayResult(Lexer.NumberBase.BIN)
            Case "Exp"
                insertTextInExpr("E")
            Case "Ans"
                ' The decimal comma of some cultures becomes a dot, because the lexer treats ","
                ' as a symbol separating arguments.
                insertTextInExpr(lastResult.ToString.Replace(",", "."))
            Case "Rcl"
                insertTextInExpr(lastExpr)
            ' Cycles the angle unit Deg, then Rad, then Grad, then back to Deg.
            Case "DRG"
                Select Case calcProp.aUnit
                    Case PropertyHolder.AngleUnit.DEG
                        calcProp.aUnit = PropertyHolder.AngleUnit.RAD
                    Case PropertyHolder.AngleUnit.RAD
                        calcProp.aUnit = PropertyHolder.AngleUnit.GRAD
                    Case PropertyHolder.AngleUnit.GRAD
                        calcProp.aUnit = PropertyHolder.AngleUnit.DEG
                End Select
                updateStatusbar()
            ' Digits, letters, operators and "=" are typed as their own caption, replacing any
            ' selection.
            Case Else
                expression.Text = expression.Text.Remove(expression.SelectionStart, expression.SelectionLength)
                expression.Text = expression.Text.Insert(pos, btext)
                expression.Select(pos + btext.Length, 0)
        End Select
        ' Focus goes back to the expression box so typing can carry on after any button press.
        expression.Focus()
    End Sub
    ''' <summary>
    ''' Returns number as an unsigned hex or octal string through the VB Hex and Oct functions.
    ''' Binary is built from the octal string by expanding each digit into three bits and stripping
    ''' the leading zeros. For example, 10 gives "12", then "001010", then "1010"; zero gives "000",
    ''' which is stripped to "" and then set to "0".
    ''' </summary>
    Private Function convertBase(ByVal number As Long, ByVal base As Integer) As String
        ' Converts a number from 10 base to binary, octal or hex
        ' depending on the base parameter.
        If (base = 16) Then
            Return Hex(number)
        End If
        If (base = 8) Then
            Return Oct(number)
        End If


        Dim res As String = ""
        If base = 2 Then
            Dim octstr As String = Oct(number)
            Dim ch As String
            Dim ch2 As String
            For i As Integer = 0 To octstr.Length - 1
                ' Convert oct to bin which is easy.
                ch = octstr.Substring(i, 1)
                If ch = "0" Then
                    ch2 = "000"
                ElseIf ch = "1" Then
                    ch2 = "001"
                ElseIf ch = "2" Then
                    ch2 = "010"
                ElseIf ch = "3" Then
                    ch2 = "011"
                ElseIf ch = "4" Then
                    ch2 = "100"
                ElseIf ch = "5" Then
                    ch2 = "101"
                ElseIf ch = "6" Then
                    ch2 = "110"
                ElseIf ch = "7" Then
                    ch2 = "111"
                End If
                res = res & ch2
            Next
        End If

        Do While res.StartsWith("0")
            res = res.Substring(1)
        Loop

        If res = "" And base = 2 Then res = "0"

        Return res
    End Function
    ''' <summary>
    ''' Evaluates the expression text and returns the value, also keeping it in lastResult. Any
    ''' exception from lexing, parsing or evaluation is shown in a message box and sets cancel, and
    ''' the function then returns 0 while lastResult is unchanged.
    ''' </summary>
    Private Function solve(ByRef cancel As Boolean) As Double

        cancel = False
        Try
            ' tom...
            If expression.Text.Length = 0 Then
                Return lastResult
            End If

            ' Saved before lexing, so Rcl also brings back an expression that then fails.
            Me.lastExpr = expression.Text

            Dim lex As Lexer

            Dim specSymbols As String = "+-*/(),^="
            ' Arguments are the expression, the single-character symbols, the line comment marker,
            ' the block comment start and end, and the base used for number literals.
            lex = New Lexer(expression.Text, specSymbols, "//", "/*", "*/", Me.numbase)

            Dim tokens As ArrayList = lex.analyse()

            Dim exprParser As Parser = New Parser(tokens)
            ' Annars calc
            Dim syntaxTree As SyntaxBase = exprParser.parse(vartable)

            Me.lastResult = syntaxTree.eval(calcProp)
            Return lastResult
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Calculation error")
            cancel = True
        End Try
    End Function
    ''' <summary>
    ''' Appends the expression line and an "=" line holding lastResult in the given base to the
    ''' history. A base tag is added when that base differs from numbase, and the expression box is
    ''' cleared only on success.
    ''' </summary>
    Private Sub displayResult(ByVal base As Lexer.NumberBase)
        Try
            ' Keeps only the last 500 characters of the history before appending, so the box
            ' cannot grow without bound.
            If result.Text.Length > 500 Then result.Text = result.Text.Remove(0, result.Text.Length - 500)
            If result.TextLength > 0 Then result.Text = result.Text & vbCrLf
            result.Text = result.Text & lastExpr & vbCrLf
            Dim resultStr As String = Nothing
            Select Case base
                Case Lexer.NumberBase.BIN
                    ' lastResult is a Double converted to Long here, rounding to the nearest whole
                    ' number. Values beyond the Long range throw, and the error is reported as a
                    ' conversion error below.
                    resultStr = Me.convertBase(lastResult, 2)
                Case Lexer.NumberBase.OCT
                    resultStr = Me.convertBase(lastResult, 8)
                Case Lexer.NumberBase.HEX
                    resultStr = Me.convertBase(lastResult, 16)
                Case Else
                    ' Decimal results use the Double's default string form.
                    resultStr = lastResult
            End Select
            result.Text = result.Text & "=" & resultStr
            If base <> numbase Then
                Select Case base
                    Case Lexer.NumberBase.BIN
                        result.Text = result.Text & "(Bin)"
                    Case Lexer.NumberBase.DEC
                        result.Text = result.Text & "(Dec)"
                    Case Lexer.NumberBase.HEX
                        result.Text = result.Text & "(Hex)"
                    Case Lexer.NumberBase.OCT
                        result.Text = result.Text & "(Oct)"
                End Select
            End If
            ' Moves the caret to the end and scrolls so the newest result is visible.
            result.SelectionStart = result.TextLength
            result.ScrollToCaret()
            expression.Text = ""
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Conversion error")
        End Try
    End Sub
    ''' <summary>
    ''' Shared by Calc and Enter. Empty input is ignored here, unlike in the to-base buttons, and
    ''' the result is shown in the current base.
    ''' </summary>
    Private Sub solveAndDisplay()
        If expression.Text.Length = 0 Then
            Exit Sub
        End If
        Dim cancel As Boolean = False
        solve(cancel)
        If Not cancel Then displayResult(Me.numbase)
    End Sub
    ''' <summary>
    ''' Tiles bmpMetal from the panel's origin out to the right and bottom edges of the clip
    ''' rectangle. Starting at 0 rather than at the clip origin keeps the tiles aligned whichever
    ''' region is repainted.
    ''' </summary>
    Private Sub paintPanel(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim ix As Short = 0
        Dim iy As Short = 0
        While (ix < (e.ClipRectangle.Width + e.ClipRectangle.X))
            iy = 0
            While (iy < (e.ClipRectangle.Height + e.ClipRectangle.Y))
                e.Graphics.DrawImage(bmpMetal, ix, iy)
                iy = iy + bmpMetal.Height
            End While
            ix = ix + bmpMetal.Width
        End While
    End Sub
    ''' <summary>
    ''' Each keypad panel paints the tiled background, then a white line along its top edge. The
    ''' line uses the form's width, and the graphics clip it to the panel.
    ''' </summary>
    Private Sub Numeric_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles numeric.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub hexPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles hexPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub binPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles binPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub octPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles octPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub alphaPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles alphaPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub mathPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles mathPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub

    Private Sub compPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles compPanel.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub keyPadChooser_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles keyPadChooser.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    Private Sub funCatChooser_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles funCatChooser.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    ''' <summary>
    ''' The status panel gets no tiles, only white lines on its top, left and right.
    ''' </summary>
    Private Sub statusPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles statusPanel.Paint
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        e.Graphics.DrawLine(linePen, 0, 0, 0, Me.Height)
        e.Graphics.DrawLine(linePen, Me.Width - 1, 0, Me.Width - 1, Me.Height)
        linePen.Dispose()
    End Sub
    ''' <summary>
    ''' Fills the form with dark gray and draws a light gray border down the left side, across the
    ''' top and down the right side, ending at the navigation panel's top.
    ''' </summary>
    Private Sub KCalc_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim myBrush As SolidBrush = New SolidBrush(Color.FromArgb(75, 75, 75))
        e.Graphics.FillRectangle(myBrush, e.ClipRectangle)

        Dim linePen As Pen = New Pen(Color.LightGray)
        e.Graphics.DrawLine(linePen, 0, Me.navigate.Location.Y, 0, 0)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        e.Graphics.DrawLine(linePen, Me.Width - 1, 0, Me.Width - 1, Me.navigate.Location.Y)
        myBrush.Dispose()
        linePen.Dispose()
    End Sub
    Private Sub navigate_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles navigate.Paint
        paintPanel(e)
        Dim linePen As Pen = New Pen(Color.White)
        e.Graphics.DrawLine(linePen, 0, 0, Me.Width, 0)
        linePen.Dispose()
    End Sub
    ''' <summary>
    ''' Returns the text the Copy menu should copy: the selection in the history box when that is
    ''' the active control, and otherwise the selection in the expression box.
    ''' </summary>
    Private Function getTextFromControl(ByVal sender As Object) As String
        If sender Is result Then
            ' Under Mono the multiline history's SelectionLength counts each line break as more
            ' characters than Text holds, so its SelectedText is read instead.
            Return result.SelectedText
        Else
            Return expression.Text.Substring(Me.expression.SelectionStart, Me.expression.SelectionLength)
        End If
    End Function
    ''' <summary>
    ''' Puts the selected text on the system clipboard.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim txt As String = getTextFromControl(ActiveControl)
        Clipboard.SetDataObject(txt)

    End Sub
    ''' <summary>
    ''' Enter in the expression box follows the same path as the Calc button.
    ''' </summary>
    Private Sub expression_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles expression.KeyDown
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Return Then
            solveAndDisplay()
        End If


    End Sub


    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        ' Shown modally, so the calculator waits until the dialog is closed.
        Dim frm As About = New About
        frm.ShowDialog()
    End Sub
End Class
