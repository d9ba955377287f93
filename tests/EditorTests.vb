Imports System.IO
Imports Xunit

Public Class EditorTests
    ''' <summary>
    ''' Tests read StartPoint.Line of this pane as the first visible line.
    ''' </summary>
    Private Shared Function Pane(ByVal ide As Ide) As EnvDTE.TextPane
        Return CType(ide.Host.DTE.ActiveWindow.Object, EnvDTE.TextWindow).ActivePane
    End Function

    <Fact>
    Public Sub InsertTimeAndDateReplaceTheSelection()
        Dim ide As New Ide("A.txt", "one two" & vbLf)
        ' The caret goes to the "t" of "two", and extending to offset 8 selects "two", which
        ' InsertDate replaces.
        ide.Sel.MoveToLineAndOffset(1, 5)
        ide.Sel.MoveToLineAndOffset(1, 8, True)
        ide.Run("Macros.Samples.VSEditor.InsertDate")
        Assert.Equal("one " & Date.Now.ToLongDateString() & vbLf, ide.Text)
        ide.Run("Macros.Samples.VSEditor.InsertTimeDate")
        ' The second insertion lands right after the first date. Only its leading date and space
        ' are checked, because the time that follows changes.
        Assert.StartsWith("one " & Date.Now.ToLongDateString() & Date.Now.ToLongDateString() & " ", ide.Text)
        ide.Sel.StartOfDocument()
        ide.Run("Macros.Samples.VSEditor.InsertTime")
        ' At the start of the document the time comes first, and only its h:mm:ss shape is
        ' checked.
        Assert.Matches("^\d+:\d\d:\d\d", ide.Text)
    End Sub

    <Fact>
    Public Sub FindPresetsOpenTheFindWindowWithTheirTarget()
        Dim ide As New Ide("A.txt", Lines("alpha beta", "gamma delta"))
        ' The caret is at the start of the file, so the word "alpha" becomes the target, and
        ' opening the Find window prints its settings.
        Assert.Contains("Find what: ""alpha"" MatchCase", ide.Run("Macros.Samples.Utilities.FindCase"))
        ide.Host.DTE.Find.FindWhat = "last"
        ide.Sel.MoveToLineAndOffset(2, 7)
        ' The caret sits on "delta", yet FindWhat stays "last", so this macro keeps the previous
        ' target.
        ide.Run("Macros.Samples.Utilities.FindLastTarget")
        Assert.Equal("last", ide.Host.DTE.Find.FindWhat)
        ' FindLine takes the whole current line as the target.
        ide.Run("Macros.Samples.Utilities.FindLine")
        Assert.Equal("gamma delta", ide.Host.DTE.Find.FindWhat)
    End Sub

    <Fact>
    Public Sub MatchingLinesAndCountsFindEveryMatchOnce()
        Dim ide As New Ide("A.txt", "a foo" & vbLf & "foo b foo" & vbLf & "c" & vbLf & "d foo")
        ' The line "foo b foo" holds two matches but is listed once, and the list ends right
        ' before the status line.
        Dim out As String = ide.Run("Macros.Samples.VSEditor.ListMatchingLines", "foo").Replace(vbCrLf, vbLf)
        Assert.Contains("[Matching Lines] a foo" & vbLf & "[Matching Lines] foo b foo" & vbLf & "[Matching Lines] d foo" & vbLf & "[status]", out)
        ' With an empty answer, exactly one line is reported, and it is "c", the only line without
        ' foo.
        out = ide.Run("Macros.Samples.VSEditor.ListNonMatchingLines", "")
        Assert.Equal(1, out.Split({"[Non-matching Lines]"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("[Non-matching Lines] c", out)
        ' "FOO" finds all four matches, 1 + 2 + 1, so the count ignores case.
        Assert.Contains(": There were 4 occurrences.", ide.Run("Macros.Samples.VSEditor.CountOccurrences", "FOO", "[OK]"))
        Assert.Contains(": There were 0 occurrences.", ide.Run("Macros.Samples.VSEditor.CountOccurrences", "zzz", "[OK]"))
        Assert.Equal({1, 1}, {ide.Sel.ActivePoint.Line, ide.Sel.ActivePoint.LineCharOffset})
    End Sub

    <Fact>
    Public Sub CommentRegionAndNewCommentLineUseTheLanguagesComment()
        Dim ide As New Ide("A.cs", Lines("void A() {", "    x = 1;", "    y = 2;", "    // y", "}"))
        ide.Sel.MoveToLineAndOffset(2, 1)
        ide.Sel.MoveToLineAndOffset(4, 1, True)
        ide.Run("Macros.Samples.VSEditor.CommentRegion")
        Assert.Equal(Lines("void A() {", "//    x = 1;", "//    y = 2;", "    // y", "}"), ide.Text)
        ide.Run("Edit.GoTo 4")
        ide.Run("Edit.LineEnd")
        ' The new line copies the indentation and the "// " of the comment line the caret was on.
        ide.Run("Macros.Samples.VSEditor.NewCommentLine")
        Assert.Equal(Lines("void A() {", "//    x = 1;", "//    y = 2;", "    // y", "    // ", "}"), ide.Text)
    End Sub

    <Fact>
    Public Sub SaveBackupWritesTheBakAndKeepsSelectionAndScroll()
        ' There are 50 CRLF-separated lines with no final line break; the .bak must match this
        ' exactly.
        Dim ide As New Ide("A.txt", String.Join(vbCrLf, Enumerable.Range(1, 50)))
        ide.Run("Edit.GoTo 8")
        ide.Sel.MoveToLineAndOffset(12, 2)
        ' The selection is made backwards (anchor 12,2, active 10,1), so the restore has to keep
        ' its direction too.
        ide.Sel.MoveToLineAndOffset(10, 1, True)
        ' The active line, 10, is scrolled to the top, and SaveBackup must leave that scroll
        ' position alone.
        ide.Run("Macros.Samples.VSEditor.LineToTop")
        ide.Run("Macros.Samples.VSEditor.SaveBackup")
        Assert.Equal(String.Join(vbCrLf, Enumerable.Range(1, 50)), File.ReadAllText(ide.FileIn("A.txt.bak")))
        Assert.Equal("A.txt", ide.Host.DTE.ActiveDocument.Name)
        ' The backup is written without leaving a second document open.
        Assert.Equal(1, ide.Host.DTE.Documents.Count)
        Assert.Equal({12, 2, 10, 1, 10}, {ide.Sel.AnchorPoint.Line, ide.Sel.AnchorPoint.LineCharOffset, ide.Sel.ActivePoint.Line, ide.Sel.ActivePoint.LineCharOffset, Pane(ide).StartPoint.Line})
    End Sub

    <Fact>
    Public Sub MovingMacrosPlaceTheCaretAndThePane()
        ' The numbers 1 to 50 are appended to make the file long enough to scroll.
        Dim ide As New Ide("A.vb", Lines("Sub A()", "    If x Then", "        y = 1", "", "        z = 2", "    End If", "End Sub") & String.Join(vbLf, Enumerable.Range(1, 50)))
        ide.Run("Edit.GoTo 5")
        ide.Run("Macros.Samples.VSEditor.TopOfBlock")
        Assert.Equal({2, 5}, {ide.Sel.ActivePoint.Line, ide.Sel.ActivePoint.LineCharOffset})
        ide.Run("Edit.GoTo 40")
        ide.Run("Macros.Samples.VSEditor.LineToTop")
        Assert.Equal(40, Pane(ide).StartPoint.Line)
        ide.Run("Macros.Samples.VSEditor.CenterScreen")
        Assert.Equal(25, Pane(ide).StartPoint.Line)
    End Sub

    <Fact>
    Public Sub EmacsStyleIndentLineIndentsByBlockDepth()
        Dim ide As New Ide("A.vb", Lines("Module M", "Sub A()", "If x Then", "y = 1", "  End If", "End Sub", "End Module"))
        For line As Integer = 2 To 5
            ide.Run("Edit.GoTo " & line)
            ide.Run("Macros.Samples.VSEditor.EmacsStyleIndentLine")
        Next
        Assert.Equal(Lines("Module M", "    Sub A()", "        If x Then", "            y = 1", "        End If", "End Sub", "End Module"), ide.Text)
    End Sub

    <Fact>
    Public Sub PrintNumberedLinesPrintsACopyWithNumbers()
        Dim ide As New Ide("A.txt", Lines("first", "second"))
        Dim out As String = ide.Run("Macros.Samples.VSEditor.PrintNumberedLines").Replace(vbCrLf, vbLf)
        ' The printed copy gets a third, empty line "3. " because the text ends with a line feed;
        ' the document itself stays unchanged.
        Assert.Contains("[Print] 1. first" & vbLf & "[Print] 2. second" & vbLf & "[Print] 3. " & vbLf, out)
        Assert.Equal(Lines("first", "second"), ide.Text)
        Assert.Equal(1, ide.Host.DTE.Documents.Count)
    End Sub

    <Fact>
    Public Sub DoForWholeFileRunsTheCommandOnAllAndRestoresTheSelection()
        Dim ide As New Ide("A.txt", Lines("abc", "def"))
        ide.Sel.MoveToLineAndOffset(2, 2)
        ide.Run("Macros.Samples.VSEditor.DoForWholeFile", "Edit.MakeUppercase")
        Assert.Equal(Lines("ABC", "DEF"), ide.Text)
        ' Both the caret line and the anchor offset return to 2 after the whole-file command.
        Assert.Equal({2, 2}, {ide.Sel.ActivePoint.Line, ide.Sel.AnchorPoint.LineCharOffset})
        ' An invalid command name is passed through, and the host reports it as an error.
        Assert.Contains("[error] Command ""Edit.Nothing"" is not valid.", ide.Run("Macros.Samples.VSEditor.DoForWholeFile", "Edit.Nothing"))
    End Sub

    <Fact>
    Public Sub LineEmUpAlignsTheNextWordsAndFixLineEndsTrims()
        Dim ide As New Ide("A.cs", Lines("    int a = 1;  ", "    long bb = 22 ;", "    x ccc = 3;", "end"))
        ide.Sel.MoveToLineAndOffset(4, 1, True)
        ' Second words start one column past the longest first word, "long", so "int" gets two
        ' spaces and "x" gets four. Trailing spaces and the space before ";" go away.
        ide.Run("Macros.Samples.VSEditor.LineEmUp")
        Assert.Equal(Lines("    int  a = 1;", "    long bb = 22;", "    x    ccc = 3;", "end"), ide.Text)
    End Sub

    <Fact>
    Public Sub SetFillColumnTakesTheArgumentOrAsks()
        Dim ide As New Ide("A.txt", "")
        ' The argument form stores the number in the global FillColumn without asking.
        ide.Run("Macros.Samples.VSEditor.SetFillColumn 30")
        Assert.Equal(30, ide.Host.DTE.Globals.VariableValue("FillColumn"))
        ' An empty answer to the prompt gives 80.
        Assert.Contains(": Enter the fill column:", ide.Run("Macros.Samples.VSEditor.SetFillColumn", ""))
        Assert.Equal(80, ide.Host.DTE.Globals.VariableValue("FillColumn"))
        Assert.Contains("[error]", ide.Run("Macros.Samples.VSEditor.SetFillColumn", "wide"))
    End Sub

    <Fact>
    Public Sub FillCommentParagraphBreaksAndJoinsAtTheFillColumn()
        Dim ide As New Ide("A.cs", Lines("x;", "// aaa bbb ccc ddd eee", "// fff", "// ggg", "", "/* hhh iii jjj kkk", " * lll", " */"))
        ide.Run("Edit.GoTo 2")
        ' With no fill column set, the macro prompts, and a non-number answer ends in an error.
        Assert.Contains("[error]", ide.Run("Macros.Samples.VSEditor.FillCommentParagraph", "wide"))
        ide.Run("Macros.Samples.VSEditor.SetFillColumn 14")
        ' A line is broken once it would reach 14 characters. "// aaa bbb ccc" is 14, so ccc moves
        ' down; "// eee fff" takes fff from the next line, but adding ggg would reach 14.
        ide.Run("Macros.Samples.VSEditor.FillCommentParagraph")
        ide.Run("Edit.GoTo 7")
        ' In the block comment, the lines after the first use " * ", and " * jjj kkk lll" would
        ' also be 14, so lll stays on its own line.
        ide.Run("Macros.Samples.VSEditor.FillCommentParagraph")
        Assert.Equal(Lines("x;", "// aaa bbb ", "// ccc ddd ", "// eee fff ", "// ggg", "", "/* hhh iii ", " * jjj kkk ", " * lll", " */"), ide.Text)
    End Sub
End Class
