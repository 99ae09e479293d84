''' <summary>
''' One test a job of the calculator, driven through KCalc as the program joins it: keys are
''' clicked and the expression box is typed into, and the history and status are read back.
''' </summary>
Public Class KCalcTests

    ''' <summary>
    ''' Calls Control's protected On* method by reflection, so the event reaches the handlers KCalc
    ''' attached without a real mouse or keyboard. The name must be a non-public instance method of
    ''' Control, such as "OnClick" or "OnKeyDown", or the call throws.
    ''' </summary>
    Private Shared Sub raise(ByVal target As Control, ByVal handler As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {e})
    End Sub

    ''' <summary>
    ''' Raises the Click of the key with this caption, as a mouse click would.
    ''' </summary>
    Private Shared Sub press(ByVal keys As BaseButton(), ByVal caption As String)
        ' Array.Find returns the first key whose caption matches, skipping empty slots in the
        ' array. With no match the target is Nothing and raise throws.
        raise(Array.Find(keys, Function(b) b IsNot Nothing AndAlso b.Text = caption), "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Shows the form so that its Load runs and controls get handles, which Visible, Focus and
    ''' Select in the tests depend on.
    ''' </summary>
    Private Shared Function started() As KCalc
        Dim k As New KCalc
        k.Show()
        Return k
    End Function

    ''' <summary>
    ''' Types text into the expression box, presses Calc and returns the newest history line.
    ''' </summary>
    Private Shared Function calc(ByVal k As KCalc, ByVal text As String) As String
        ' The box is filled directly rather than keyed in, so only the handling of the Calc key is
        ' exercised.
        k.expression.Text = text
        press(k.decButton, "Calc")
        Return lastLine(k)
    End Function

    ''' <summary>
    ''' Returns the text after the last line feed. Lines are joined by CrLf, so the CR stays on the
    ''' line before: "2+3*4" CrLf "=14" gives "=14". With no line feed, LastIndexOf gives -1 and the
    ''' whole text comes back.
    ''' </summary>
    Private Shared Function lastLine(ByVal k As KCalc) As String
        Return k.result.Text.Substring(k.result.Text.LastIndexOf(vbLf) + 1)
    End Function

    ''' <summary>
    ''' Drops the leading "=" and parses with the invariant culture, so "=0.5" reads as 0.5 whatever
    ''' the machine's decimal separator is.
    ''' </summary>
    Private Shared Function valueOf(ByVal line As String) As Double
        Return Double.Parse(line.Substring(1), CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub StartShowsEveryKeypadInsideTheWindowWithStatusAndIcon()
        Dim k As KCalc = started()
        For Each keys As BaseButton() In {k.decButton, k.hexButton, k.octButton, k.binButton, k.navButton, k.alphaButton, k.kpButton, k.mathButton, k.compButton, k.funCatButton}
            Assert.Contains(keys, Function(b) b IsNot Nothing AndAlso b.Parent IsNot Nothing)
        Next
        Assert.True(k.numeric.Visible And k.mathPanel.Visible)
        Assert.Equal(k.ClientSize.Height, k.numeric.Bottom)
        Assert.Equal("Deg", k.lblAngle.Text)
        Assert.Equal("Dec", k.lblBase.Text)
        Assert.Equal(16, k.Icon.Width)
        ' tFont is private to BaseButton, so it is read by reflection.
        Dim tFont As FieldInfo = GetType(BaseButton).GetField("tFont", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal(8, CType(tFont.GetValue(k.navButton(0)), Font).Size)
    End Sub

    <Fact>
    Public Sub EnterCalculatesIntoTheHistoryAndEmptiesTheBox()
        Dim k As KCalc = started()
        k.expression.Text = "2+3*4"
        ' Enter in the box works as the Calc key.
        raise(k.expression, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Equal("2+3*4" & vbCrLf & "=14", k.result.Text)
        Assert.Equal("", k.expression.Text)
        ' Calc on an empty box adds nothing to the history.
        press(k.decButton, "Calc")
        Assert.Equal("2+3*4" & vbCrLf & "=14", k.result.Text)
    End Sub

    <Fact>
    Public Sub ScientificKeysInsertFunctionsThatCalculate()
        Dim k As KCalc = started()
        press(k.mathButton, "Sin")
        press(k.decButton, "3")
        press(k.decButton, "0")
        ' The Sin key leaves the caret inside the brackets, so the digits typed next land there.
        Assert.Equal("Sin(30)", k.expression.Text)
        ' The angle unit starts as Deg, and sin 30° is 0.5, compared to 12 places.
        Assert.Equal(0.5, valueOf(calc(k, k.expression.Text)), 12)
        press(k.mathButton, "x√y")
        Assert.Equal("Root(,)", k.expression.Text)
        ' The caret sits at 5, between "(" and ",". Root(3,27) giving 3 shows that the first
        ' argument is the degree of the root.
        Assert.Equal(5, k.expression.SelectionStart)
        Assert.Equal(3, valueOf(calc(k, "Root(3,27)")), 12)
        press(k.mathButton, "n!")
        press(k.decButton, "5")
        Assert.Equal("=120", calc(k, k.expression.Text))
        ' Log is base 10.
        Assert.Equal("=3", calc(k, "Log(1000)"))
        k.expression.Text = "3"
        ' The caret is put after the "3", so x² applies to it.
        k.expression.Select(1, 0)
        press(k.mathButton, "x²")
        Assert.Equal("=9", calc(k, k.expression.Text))
    End Sub

    <Fact>
    Public Sub DrgCyclesTheAngleUnitOfTheAnswers()
        Dim k As KCalc = started()
        Dim units As String() = {"Deg", "Rad", "Grad"}
        ' ASin(1) is a quarter turn: 90 in degrees, π/2 in radians, 100 in grads. Three DRG
        ' presses return to Deg.
        Dim answers As Double() = {90, Math.PI / 2, 100}
        For i As Integer = 0 To 2
            Assert.Equal(units(i), k.lblAngle.Text)
            Assert.Equal(answers(i), valueOf(calc(k, "ASin(1)")), 12)
            press(k.mathButton, "DRG")
        Next
        Assert.Equal("Deg", k.lblAngle.Text)
    End Sub

    <Fact>
    Public Sub BaseKeysSwitchKeypadStatusAndInput()
        Dim k As KCalc = started()
        press(k.kpButton, "Hex")
        Assert.True(k.hexPanel.Visible And Not k.numeric.Visible)
        Assert.Equal("Hex", k.lblBase.Text)
        ' Input and answers follow the base: FF+1 is 256, shown as 100. Binary 101+1 is 6, shown
        ' as 110. Octal 17*2 is 15*2=30, shown as 36.
        Assert.Equal("=100", calc(k, "FF+1"))
        press(k.kpButton, "Bin")
        Assert.Equal("=110", calc(k, "101+1"))
        press(k.kpButton, "Oct")
        Assert.Equal("=36", calc(k, "17*2"))
        press(k.kpButton, "Dec")
        Assert.True(k.numeric.Visible And Not k.octPanel.Visible)
        Assert.Equal("Dec", k.lblBase.Text)
    End Sub

    <Fact>
    Public Sub ConversionKeysShowTheResultInAnotherBase()
        Dim k As KCalc = started()
        press(k.funCatButton, "Cmp")
        Assert.True(k.compPanel.Visible)
        ' 255 is typed but not calculated, and the conversion keys evaluate it themselves.
        k.expression.Text = "255"
        press(k.compButton, "toHex")
        Assert.Equal("=FF(Hex)", lastLine(k))
        press(k.compButton, "toBin")
        ' The box still holds "255" after toHex, so toBin writes it to the history again.
        Assert.EndsWith("255" & vbCrLf & "=11111111(Bin)", k.result.Text)
    End Sub

    <Fact>
    Public Sub BitwiseKeysInsertOperatorsThatCalculate()
        Dim k As KCalc = started()
        For Each op As String In {"And", "Or", "Xor", "Not"}
            k.expression.Text = ""
            press(k.compButton, op)
            ' Each bitwise key inserts its operator padded with spaces.
            Assert.Equal(" " & op & " ", k.expression.Text)
        Next
        ' 1100 And 1010 is 1000, or 8. 1100 Xor 1010 is 0110, or 6. Not 0 is -1 in two's
        ' complement.
        Assert.Equal("=8", calc(k, "12 And 10"))
        Assert.Equal("=15", calc(k, "12 Or 3"))
        Assert.Equal("=6", calc(k, "12 Xor 10"))
        Assert.Equal("=-1", calc(k, "Not 0"))
    End Sub

    <Fact>
    Public Sub AssignedVariablesStayForLaterExpressions()
        Dim k As KCalc = started()
        ' The keys build "A=5". The assignment keeps A for the later "A*2", which gives 10.
        press(k.kpButton, "Al")
        press(k.alphaButton, "A")
        press(k.alphaButton, "=")
        press(k.kpButton, "Dec")
        press(k.decButton, "5")
        press(k.decButton, "Calc")
        Assert.Equal("=10", calc(k, "A*2"))
        press(k.mathButton, "π")
        Assert.Equal(Math.PI, valueOf(calc(k, k.expression.Text)), 12)
    End Sub

    <Fact>
    Public Sub EditingKeysEraseClearAndRecall()
        Dim k As KCalc = started()
        k.expression.Text = "12345"
        ' With the caret at 2 in "12345", BS erases the "2" before it and Del the "3" after it,
        ' leaving "145".
        k.expression.Select(2, 0)
        press(k.navButton, "BS")
        press(k.navButton, "Del")
        Assert.Equal("145", k.expression.Text)
        press(k.navButton, "CL")
        Assert.Equal("", k.expression.Text)
        calc(k, "6*7")
        ' Ans inserts the last answer, 42, and Rcl then brings back the last expression "6*7"
        ' after it. CLR empties the history.
        press(k.navButton, "Ans")
        press(k.navButton, "Rcl")
        Assert.Equal("426*7", k.expression.Text)
        press(k.navButton, "CLR")
        Assert.Equal("", k.result.Text)
    End Sub

    <Fact>
    Public Sub AboutShowsTheNoticeUntilOK()
        Dim k As KCalc = started()
        Dim notice As String = Nothing
        ' The about box holds the menu call until it closes. A timer tick, run by its message loop
        ' 100 ms later, reads the notice and clicks OK.
        Dim closer As New Timer
        closer.Interval = 100
        AddHandler closer.Tick, Sub()
                                    closer.Stop()
                                    Dim dialog As About = Application.OpenForms.OfType(Of About)().Single()
                                    notice = dialog.license.Text
                                    dialog.OKButton.PerformClick()
                                End Sub
        closer.Start()
        k.mnuAbout.PerformClick()
        Assert.Contains("donations are welcome", notice)
        Assert.Empty(Application.OpenForms.OfType(Of About)())
    End Sub

    <Fact>
    Public Sub CopyPutsTheFocusedSelectionOnTheClipboard()
        Dim k As KCalc = started()
        calc(k, "2+3*4")
        ' The history is "2+3*4" CrLf "=14". Six characters from index 2 are "3*4", CR, LF and
        ' "=". Copy takes the selection of whichever box has the focus.
        k.result.Select(2, 6)
        k.result.Focus()
        k.mnuCopy.PerformClick()
        Assert.Equal("3*4" & vbCrLf & "=", Clipboard.GetText())
        k.expression.Text = "17-5"
        k.expression.Select(0, 2)
        k.expression.Focus()
        k.mnuCopy.PerformClick()
        Assert.Equal("17", Clipboard.GetText())
    End Sub

End Class
