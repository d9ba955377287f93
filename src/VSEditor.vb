Option Strict Off
Imports System
Imports EnvDTE


Public Module VSEditor

    'This is an example editor macro that shows various methods and objects 
    'related to source code editing in Visual Studio. The macros demonstrate
    'how to control the active window, read text from the buffer, and work with
    'line-oriented code from within an editor.

    '@ comment region
    Sub CommentRegion()
        'This example adds a comment character to the start of each line currently in the selection.

        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        Dim EP As EditPoint = sel.TopPoint.CreateEditPoint()
        Dim BottomPoint As TextPoint = sel.BottomPoint
        Dim CommentChar As String = LineOrientedCommentStart(Nothing)

        'Example of using the UndoContext to group a complex set of edit operations so
        'that they get undone as a single unit.
        DTE.UndoContext.Open("Comment Region")

        ' Closing in Finally keeps the undo context from staying open when an edit fails.
        Try
            ' A bottom point at column 1 is not passed, so that line is left uncommented.
            Do While EP.LessThan(BottomPoint)
                EP.Insert(CommentChar)
                EP.LineDown()
                ' Later lines get the comment at column 1; only the first insert uses the
                ' selection's own top position.
                EP.StartOfLine()
            Loop
        Finally
            DTE.UndoContext.Close()
        End Try

    End Sub

    Sub NewCommentLine()
        'Inserts a new line and a line comment (used in comment paragraphs and so on).
        '@ {KWshortcut=enter,alt+enter}{KeyBindingScopes=Text Editor}{KWcontext=UserMacros_NewCommentLine}
        Dim Sel As TextSelection = DTE.ActiveWindow.Selection
        ' NewLine lets the editor indent the new line before the comment start and a space are
        ' inserted.
        Sel.NewLine()
        Sel.Insert(LineOrientedCommentStart(Nothing))
        Sel.Insert(" ")
    End Sub

    Sub SaveBackup()

        'This example duplicates the active window to a backup file with the same
        'name plus a .bak extension. It illustrates working with existing documents,
        'creating new documents, getting code out of files, and restoring the original
        'selection once our operations are complete.

        Dim sel As TextSelection
        Dim BackupFileName As String
        Dim StartEP As EditPoint, EndEP As EditPoint
        Dim OldStartEP As EditPoint
        Dim CodeContents As String
        Dim CurrentTextPane As TextPane

        ' The anchor, the active point and the pane top are captured as EditPoints before
        ' SelectAll replaces the selection.
        sel = DTE.ActiveDocument.Selection   'Save active selection
        ' "Module1.vb" is backed up as "Module1.vb.bak" beside the original.
        BackupFileName = DTE.ActiveDocument.FullName() & ".bak"
        StartEP = sel.AnchorPoint.CreateEditPoint()
        EndEP = sel.ActivePoint.CreateEditPoint()
        CurrentTextPane = CType(DTE.ActiveWindow.Object, TextWindow).ActivePane
        OldStartEP = CurrentTextPane.StartPoint.CreateEditPoint()

        'Select all of the text with sel.Selectall and then get the text with EP.GetText
        sel.SelectAll()
        CodeContents = sel.Text()

        'Create a new document and insert the contents of the selection
        DTE.ItemOperations.NewFile("General\Text File")
        ' NewFile made the new buffer the active document, so from here DTE.ActiveDocument is the
        ' backup, not the source.
        DTE.ActiveDocument.Object("TextDocument").Selection.Insert(CodeContents)
        DTE.ActiveDocument.Save(BackupFileName)
        DTE.ActiveDocument.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)

        'Reset the selection
        sel.MoveToPoint(StartEP, False)
        ' The anchor is placed first and then extended to the active point, so the selection's
        ' direction is restored.
        sel.MoveToPoint(EndEP, True)

        ' Scrolls so that the previously first visible line is at the top again.
        CurrentTextPane.TryToShow(OldStartEP, EnvDTE.vsPaneShowHow.vsPaneShowTop)

    End Sub


    'This example looks at using the structure of the code in the document to 
    'outline it using code models.

    Sub OneFunctionView()
        'Show only one function at a time, the one you are in.

        Dim sel As TextSelection = DTE.ActiveWindow.Selection
        Dim StartPoint As EditPoint = sel.ActivePoint.CreateEditPoint()
        Dim EndPoint As EditPoint = sel.ActivePoint.CreateEditPoint()

        '%This code is just a workaround for a glitch in ENV60SP1. 
        '(in the below statement line 2 should be 4, but comments not covered by func model)
        EndPoint.MoveToPoint(EndPoint.CodeElement(vsCMElement.vsCMElementFunction).GetStartPoint(vsCMPart.vsCMPartWholeWithAttributes))
        ' LineUp keeps the function's first line out of the region collapsed above it.
        EndPoint.LineUp()


        'Collapse part of the function before the current one.
        sel.MoveToPoint(EndPoint, False)
        sel.StartOfDocument(True)
        sel.OutlineSection()

        'Collapse part of the function after the current one.
        EndPoint.LineDown()
        EndPoint.MoveToPoint(StartPoint)
        'This code is just a workaround for a glitch in ENV60SP1. 
        '(in the below statement line 2 should be 4, but comments not covered by func model)
        EndPoint.MoveToPoint(EndPoint.CodeElement(vsCMElement.vsCMElementFunction).GetEndPoint(vsCMPart.vsCMPartWholeWithAttributes))
        ' LineDown keeps the function's last line out of the region collapsed below it.
        EndPoint.LineDown()
        sel.MoveToPoint(EndPoint, False)
        sel.EndOfDocument(True)
        sel.OutlineSection()

        ' StartPoint still holds the original caret position.
        sel.MoveToPoint(StartPoint, False)

    End Sub

    Sub BeginningOfFunction()
        'Moves to the beginning of the current function
        Dim sel As TextSelection = DTE.ActiveWindow.Selection
        sel.MoveToPoint(sel.ActivePoint.CodeElement(vsCMElement.vsCMElementFunction).GetStartPoint(vsCMPart.vsCMPartBody), False)
    End Sub


    Sub LineToTop()
        'This one causes the active line to show at the top of the editor window

        Dim sel As TextSelection = DTE.ActiveWindow.Selection
        sel.ActivePoint.TryToShow(vsPaneShowHow.vsPaneShowTop)
    End Sub


    '@ emacs style indent line
    Sub EmacsStyleIndentLine()
        Dim sel As TextSelection = DTE.ActiveWindow.Selection
        ' An EditPoint is kept so the caret can be put back after SelectLine moves it.
        Dim ActEP As EditPoint = sel.ActivePoint.CreateEditPoint()
        sel.SelectLine()
        sel.SmartFormat()
        sel.MoveToPoint(ActEP, False)
    End Sub

    Sub TopOfBlock()
        'This macro moves the cursor to the top of the indent block in which the cursor is
        'currently located. Watch out for lines with no indent, and blocks with zero lines.

        Dim doc As EnvDTE.TextDocument = DTE.ActiveDocument.Object("TextDocument")
        Dim EP1 As EnvDTE.EditPoint = doc.CreateEditPoint()
        Dim sel As EnvDTE.TextSelection = doc.Selection
        EP1.LineDown(sel.ActivePoint.Line - 1)

        Dim StartLevel As Long = IndentLevel(EP1)

        ' -1 means only blank lines were found up to the top of the file.
        If StartLevel = -1 Then
            Beep()
        Else
            Dim CurrentLevel As Long = StartLevel

            'Iterate upwards until we find a line with a shallower indentation, 
            'watch out for invalid lines as we go.
            Do While CurrentLevel >= StartLevel
                CurrentLevel = IndentLevel(EP1)
                If CurrentLevel = -1 Then
                    Beep()
                    Return
                End If
                If CurrentLevel >= StartLevel Then
                    If EP1.Line = 1 Then Return
                    EP1.LineUp()
                End If
            Loop

            ' IndentLevel leaves EP1 on the first non-blank character, so the caret lands at the
            ' start of that line's text.
            sel.MoveToLineAndOffset(EP1.Line, EP1.LineCharOffset)

        End If
    End Sub

    'Find out what the indent level is for the editpoint.

    Function IndentLevel(ByVal EP As EnvDTE.EditPoint) As Object
        'This example works only for languageswhere the whitespace 
        'at the beginning of a line represents indentation, not tabulation.

        'Start at the beginning of the current line
        Dim InitialLine As Long

        Do
            InitialLine = EP.Line
            EP.StartOfLine()
            ' The result is a display column: no indent gives 1, and a tab counts by its display
            ' width.
            SkipSpaceRight(EP)

            ' Only a line made entirely of blanks lets SkipSpaceRight run onto the next line;
            ' LineUp(2) then reaches the line above the original.
            If EP.Line <> InitialLine Then
                EP.LineUp(2)
            ElseIf EP.LineCharOffset = EP.LineLength + 1 Then
                ' An empty line is skipped upward as well.
                EP.LineUp()
            Else
                Return EP.DisplayColumn
            End If

            ' If LineUp could not move because the top of the file was reached, -1 is returned.
            If EP.Line <> InitialLine - 1 Then
                Return -1
            End If

        Loop

    End Function

    Sub SkipSpaceRight(ByVal EP As EnvDTE.EditPoint)
        Dim CurrentLine As Long = EP.Line
        Dim SavedOffset As Long
        Do While (EP.Line = CurrentLine) And ((EP.GetText(1) = " ") Or (EP.GetText(1) = vbTab))
            SavedOffset = EP.LineCharOffset
            EP.CharRight(1)
            ' Exits when CharRight did not move, as at the end of the document, so the loop cannot
            ' spin.
            If EP.LineCharOffset = SavedOffset Then Exit Do
        Loop
    End Sub


    Sub OutlineCode()
        'This macro simply collapses all of the code into current regions to be expanded later.

        Dim fmod As EnvDTE.FileCodeModel = DTE.ActiveDocument.ProjectItem.FileCodeModel
        Dim elts As EnvDTE.CodeElements = fmod.CodeElements

        Dim i As Integer
        ' Code model collections are 1-based.
        For i = 1 To elts.Count
            CollapseElt(elts.Item(i), elts, i)
        Next

    End Sub

    'This function takes a code element, and collapses its last whole code member.
    'its location within the model is passed in so that if required, the next element
    'can be accessed and used to determine the end of the collapsible region.

    Sub CollapseElt(ByVal elt As CodeElement, ByVal elts As CodeElements, ByVal loc As Integer)

        'Start at the header of the code element
        Dim EP As EnvDTE.EditPoint = elt.GetStartPoint(vsCMPart.vsCMPartHeader).CreateEditPoint
        ' HeadEP starts at the element's end and becomes the end of the region to collapse.
        Dim HeadEP As EnvDTE.EditPoint = elt.GetEndPoint(vsCMPart.vsCMPartWhole).CreateEditPoint

        'Find section following the last member
        EP.EndOfLine()

        If elt.IsCodeType And Not (elt.Kind = vsCMElement.vsCMElementDelegate) Then
            Dim mems As CodeElements = elt.Members
            Dim i As Integer
            For i = 1 To mems.Count
                ' Members are outlined before their container.
                CollapseElt(mems.Item(i), mems, i)
            Next
        ElseIf elt.Kind = vsCMElement.vsCMElementNamespace Then

            Dim parms As CodeElements = elt.Members
            Dim i As Integer
            For i = 1 To parms.Count
                CollapseElt(parms.Item(i), parms, i)
            Next
        End If

        'An outline mode needs to be defined to collapse normal code
        If EP.LessThan(HeadEP) Then
            ' loc is ByVal, so stepping to the next sibling does not affect the caller's loop.
            loc = loc + 1
            If loc <= elts.Count Then
                ' When a sibling follows, the region extends to the end of the line before that
                ' sibling's header, so blank lines and comments between them fold too.
                HeadEP.MoveToPoint(elts.Item(loc).GetStartPoint(vsCMPart.vsCMPartHeader))
                HeadEP.LineUp()
                HeadEP.EndOfLine()
            End If
            EP.OutlineSection(HeadEP)
        End If

    End Sub

    Sub CenterScreen()
        'This macro shows the caret in the center of the editor window

        Dim ActEP As TextPoint = DTE.ActiveDocument.Selection.ActivePoint
        ActEP.TryToShow(vsPaneShowHow.vsPaneShowCentered)
    End Sub


    '&Print with line numbers
    Sub PrintNumberedLines()

        ' This macro takes a selection and appends line numbers before printing.

        ' (1) Copy the selected text or whole window to a new buffer.
        Dim Sel As TextSelection = DTE.ActiveDocument.Selection
        ' The whole document is printed whatever was selected, and the clipboard contents are
        ' replaced.
        Sel.SelectAll()
        Sel.Copy()
        Dim sel2 As TextSelection
        sel2 = DTE.ItemOperations.NewFile("General\Text File").Selection

        sel2.Paste()
        sel2.StartOfDocument()
        sel2.SelectAll()
        ' After SelectAll, BottomLine is the line count of the copy.
        Dim BL As Integer = sel2.BottomLine()
        sel2.StartOfDocument()

        ' (2) Add line numbers 1 -> last line.
        Dim I As Integer
        For I = 1 To BL
            ' The new file is the active document, so its selection is fetched again on each pass.
            sel2 = DTE.ActiveDocument.Selection

            ' Start at the beginning of the line so we know where the new text is 
            ' coming from.
            sel2.StartOfLine(vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn, False)

            Dim LNum As String
            LNum = I & ". "

            sel2.Text = LNum

            ' StartOfLine at the top of the next pass collapses this extended selection, so
            ' assigning Text there inserts rather than replaces.
            sel2.LineDown(True, 1)

        Next I

        ' (3) Print the new buffer out and close it without saving.
        DTE.ActiveDocument.PrintOut()
        DTE.ActiveDocument.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
    End Sub

    'Apply an editor command to the whole file, leaving the selection as it was.
    Sub DoForWholeFile()

        Dim CommandName As String = InputBox("Enter a command: ")

        Dim StartEP As EditPoint, EndEP As EditPoint
        Dim CurrentTextPane As TextPane
        Dim OldStartEP As EditPoint

        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        ' Positions are captured before the selection is replaced, so they can be restored after
        ' the command runs.
        StartEP = sel.AnchorPoint.CreateEditPoint
        EndEP = sel.ActivePoint.CreateEditPoint
        CurrentTextPane = DTE.ActiveDocument.ActiveWindow.Object.activepane
        OldStartEP = CurrentTextPane.StartPoint.CreateEditPoint

        ' Selecting the whole file makes a selection-scoped command act on everything.
        sel.StartOfDocument(False)
        sel.EndOfDocument(True)

        DTE.ExecuteCommand(CommandName)

        sel.MoveToPoint(StartEP, False)
        sel.MoveToPoint(EndEP, True)

        CurrentTextPane.TryToShow(OldStartEP, vsPaneShowHow.vsPaneShowTop)
    End Sub

    ' @ line em up
    Sub LineEmUp()

        'Line em up macro - supply a col# (or not if you kinda like your columns roughly lined up) 
        'and this nasty looking macro does its best to get your columns lined up. 

        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        Dim CurrentEP As EditPoint = sel.TopPoint.CreateEditPoint()
        Dim NumLines As Long = sel.BottomPoint.Line - sel.TopPoint.Line
        Dim CurrentWord As Long = 1
        Dim FinishedFlag As Boolean = False

        ' The loop ends after the first word column that needed padding, or once no line has the
        ' current word.
        While Not FinishedFlag

            ' this macro works by taking all the text in a selection and making the start
            ' of the next word in each line line-up in a column. Words are separated by blanks
            ' or tabs.

            Dim I As Long
            ' create arrays for saving the line, offset, line and column of each word.
            Dim StartOffset(NumLines) As Long
            ' VB array bounds are inclusive, so each array has NumLines + 1 slots; only 0 to
            ' NumLines - 1 are used.
            Dim StartColumn(NumLines) As Long
            Dim EndOffset(NumLines) As Long
            Dim EndColumn(NumLines) As Long

            Dim MaxEndLine As Long
            ' in the loop to be done for each CurrentWord.
            I = 0
            MaxEndLine = -1

            ' start at the beginning of each line in the selection
            CurrentEP.MoveToLineAndOffset(sel.TopPoint.Line, 1)

            Do While I < NumLines
                Dim StartLine2 As Long = CurrentEP.Line
                Dim J As Long
                CurrentEP.StartOfLine()

                If CurrentWord > 1 Then
                    'if CurrentWord > 1 move right to start of CurrentWord
                    For J = 1 To CurrentWord
                        MoveWordRight(CurrentEP)
                    Next
                Else
                    'alwayt skip over initial whitespace
                    SkipSpaceRight(CurrentEP)
                End If

                ' On a line with fewer words, MoveWordRight runs onto the next line; -1 marks that
                ' line to be skipped.
                If CurrentEP.Line > StartLine2 Then
                    'if the start of current word moved to next line, pad out previous line.
                    StartOffset(I) = -1
                    StartColumn(I) = -1
                    EndOffset(I) = -1
                    EndColumn(I) = -1
                Else
                    StartOffset(I) = CurrentEP.LineCharOffset
                    StartColumn(I) = CurrentEP.DisplayColumn
                    If CurrentWord > 1 Then
                        'move to end of current word
                        While IsWhitespace(CurrentEP.GetText(-2))
                            CurrentEP.CharLeft()
                        End While
                    End If
                    EndOffset(I) = CurrentEP.LineCharOffset
                    EndColumn(I) = CurrentEP.DisplayColumn
                    ' MaxEndLine holds the index of the line with the largest EndColumn; -1 means
                    ' none yet.
                    If (MaxEndLine = -1) OrElse (EndColumn(MaxEndLine) < EndColumn(I)) Then MaxEndLine = I

                End If

                CurrentEP.LineDown()
                I = I + 1
            Loop

            ' now we know the CurrentWord's start in each line and the max end. go through and line things up.
            FinishedFlag = False

            'check to see if any lines actually moved or whether we are out of words.
            Dim MovedWords As Boolean = False

            For I = 0 To NumLines - 1
                If StartColumn(I) <> -1 Then
                    MovedWords = True
                    If (StartColumn(I) <> EndColumn(MaxEndLine)) Then
                        ' if the word is already lined up then nothing to do.
                        ' pad the words out to the end of the longest one.
                        FinishedFlag = True

                        CurrentEP.MoveToLineAndOffset(I + sel.TopPoint.Line, StartOffset(I))
                        CurrentEP.DeleteWhitespace()
                        ' DeleteWhitespace clears the gap before the word, and PadToColumn refills
                        ' it up to the widest end column.
                        CurrentEP.PadToColumn(EndColumn(MaxEndLine))
                    End If
                End If
            Next

            If Not MovedWords Then FinishedFlag = True

            ' move on to next word
            CurrentWord = CurrentWord + 1
        End While

        FixLineEnds()

    End Sub

    Sub FixLineEnds()

        ' this macro removes all trailing line ends (and semicolons) within the selection

        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        Dim CurrentEP As EditPoint = sel.TopPoint.CreateEditPoint()

        ' The selection's bottom line is not processed, matching LineEmUp.
        Do While CurrentEP.Line < sel.BottomPoint.Line

            CurrentEP.EndOfLine()
            CurrentEP.DeleteWhitespace()
            ' The semicolon itself stays; only the blanks just before it are removed.
            If CurrentEP.GetText(-1) = ";" Then
                CurrentEP.CharLeft(1)
                CurrentEP.DeleteWhitespace()
            End If
            CurrentEP.LineDown()

        Loop

    End Sub

    'SetFillColumn - sets the value of the fill column.

    Sub SetFillColumn(Optional ByVal FillColumn As String = "")

        'DTE.Globals is the variable holder, not part of the official 
        'extensibility object model. #

        If FillColumn.Length > 0 Then
            ' A non-numeric string raises an error. A decimal such as "72.5" is rounded to an
            ' integer, to even, giving 72.
            DTE.Globals.VariableValue("FillColumn") = CType(FillColumn, Integer)
        Else

            'if no parameter is given, then prompt the user for one.
            Dim FillStr As String = InputBox("Enter the fill column:")

            'if the user entered a blank string, then set it back to a default.
            If FillStr = "" Then FillStr = "80"

            'set the fill column, rounded to the nearest integer, in the
            'variable holder. If there is a non-numeric string, then it errors.
            DTE.Globals.VariableValue("FillColumn") = CType(FillStr, Integer)
        End If
    End Sub

    '@ fill comment paragraph
    Sub FillCommentParagraph()
        ' This macro attempts to fill out a multi-line // or /*****/ comment

        Dim FillColumn As Integer = 0
        Dim FillColumn2 As Integer = 0
        'Save the default fillcolumn copy of the current fill column.

        DTE.UndoContext.Open("Fill Comment Paragraph")

        ' Closing in Finally keeps the undo context from staying open when the prompt or an edit fails.
        Try
            ' check to see if the fill column has been set, and initialize if not.

            If DTE.Globals.VariableExists("FillColumn") = False Then SetFillColumn()

            ' The value lives in DTE.Globals between runs, so SetFillColumn prompts only while the
            ' variable does not exist.
            FillColumn = DTE.Globals.VariableValue("FillColumn")

            ' need to change the above to be instanced, but not possible without programatic
            ' access to the edit menu.

            Dim Doc As EnvDTE.TextDocument = DTE.ActiveDocument.Object("TextDocument")
            Dim sel As TextSelection = DTE.ActiveDocument.Selection
            Dim EP As EditPoint = sel.ActivePoint.CreateEditPoint()

            ' What is the prefix of the comment line we are on?
            ' I.E.
            '   for // style comments it is whitechars followed by the next non-whitechar character
            '   for /* or */ style comment it is the first non-blank character of first two 
            '   lines followed by one blank.

            Dim CommentLinePrefix As String = GetCommentLinePrefix(EP)

            ' now move to the first line of the paragraph and then down to first
            ' non-blank comment line.

            Do While EP.Line > 1

                'This code moves EP up to the start of the first non-empty comment line.
                'if EP is on the first line of the file, then drop through and ignore.

                EP.LineUp()
                If Not (IsOnNonEmptyCommentLine(EP, CommentLinePrefix)) Then
                    'beginning of first nonblank comment line found.
                    EP.LineDown()
                    Exit Do

                End If
            Loop

            ' at this point, EP is on first non-empty comment line in the paragraph 
            ' at the end of the line delete whitespace then enter reformatting loop
            ' keep doing so till no more to change (if EndPart line).

            ' in theory, if we enter paragraph at start of a NON AND that line
            ' is shorter than FillColumn, then this whole thing is a structured no-op.


            Do While IsOnNonEmptyCommentLine(EP, CommentLinePrefix)

                EP.EndOfLine()
                EP.DeleteWhitespace()

                If EP.DisplayColumn > FillColumn Then

                    ' See if the text before the fill column can be left alone, otherwise
                    ' break the current line
                    Do While EP.DisplayColumn > FillColumn
                        ' Stops at the start of the first word that begins at or before FillColumn.
                        ' With FillColumn 10, "// aaa bbbbbbbb ccc" stops before "bbbbbbbb", so the
                        ' word crossing the limit is moved down.
                        MoveWordLeft(EP)
                    Loop

                    ' Reaching the prefix means no break point exists before the limit. A break then
                    ' goes after the first word, unless it is the only word on the line.
                    If EP.LineCharOffset <= CommentLinePrefix.Length + 1 Then
                        'in this case, EP.LineCharOffset = CommentLinePrefix.length + 1 which
                        'implies that there is only one word on the current line and so can do nothing with it.

                        ' the line needs to be broken, need to find the
                        ' character position before the prefix to insert before.

                        EP.MoveToLineAndOffset(EP.Line(), CommentLinePrefix.Length + 1)

                        ' EP now points to start of first word on comment line.
                        ' For efficiency reasons, figure if there are two words on the current line, if there are then don't 
                        ' bother with any of the loop below and just insert a new line at
                        ' CommentPrefix and be done with it.

                        MoveWordRight(EP)
                        ' MoveWordRight stops at offset LineLength + 1 after the last word, so
                        ' equality here means the line holds one word and is left unbroken.
                        If EP.LineCharOffset = EP.LineLength + 1 Then
                            EP.LineDown()
                            GoTo LineDone
                        End If

                    End If

                    'OK, time to do it. just put in cr lf and comment prefix

                    EP.Insert(vbCrLf & CommentLinePrefix)
' The outer loop reruns the length check, so a carried-over part that is still too long is broken
' again.
LineDone:

                Else

                    ' FillColumn2 is the room left on this line. With FillColumn 80 and the trimmed
                    ' line ending at display column 61, 19 columns can take words from the next line.
                    FillColumn2 = FillColumn - EP.DisplayColumn

                    EP.LineDown()

                    If IsOnNonEmptyCommentLine(EP, CommentLinePrefix) Then

                        EP.StartOfLine()
                        EP.CharRight(CommentLinePrefix.Length)

                        ' if we get here we need to pull some material up to the current
                        ' line.

                        Dim SaveOffset As Long
                        Dim SaveColumn As Long
                        Dim StartOffset2 As Long
                        Dim LocalString As String

                        SaveOffset = EP.LineCharOffset()
                        SaveColumn = EP.DisplayColumn()


                        ' move to the end of the next word here.
                        'this is complicated because of the hack in the loop below
                        'to handle the danged ( case
                        StartOffset2 = SaveOffset
                        Dim StartLine2 As Long = EP.Line
                        ' EP advances a word at a time while its distance from the text start fits in
                        ' FillColumn2 and it stays on the same line; StartOffset2 ends as the start of
                        ' the last word reached within that room.
                        Do While ((EP.DisplayColumn() - SaveColumn <= FillColumn2) And _
                                    (StartLine2 = EP.Line()))
                            StartOffset2 = EP.LineCharOffset()
                            MoveWordRight(EP)
                        Loop

                        ' if need to pull up from next (or more) line then do this here.
                        If StartLine2 < EP.Line Then

                            EP.LineUp(EP.Line() - StartLine2)     ' go back up to current line
                            EP.StartOfLine()
                            EP.CharRight(SaveOffset - 1)



                            LocalString = EP.GetText(EP.LineLength() - (SaveOffset - 1))

                            EP.StartOfLine()
                            ' The extra character also removes the line break, so the emptied line
                            ' disappears and EP lands on the following line; LineUp then returns to
                            ' the line being filled.
                            EP.Delete(EP.LineLength() + 1)

                            EP.LineUp()
                            EP.EndOfLine()
                            EP.Insert(" " & LocalString)

                        ElseIf StartOffset2 > SaveOffset Then

                            ' I still don't understand why the line below works. Why are we
                            ' CharLeft'ing twice as far as we want to, but it almost always works..
                            EP.CharLeft(EP.LineCharOffset - StartOffset2)

                            ' The count SaveOffset - StartOffset2 is negative, so with EP at
                            ' StartOffset2 this reads the words to its left back to SaveOffset, and
                            ' Delete with the same count removes that span.
                            LocalString = EP.GetText(SaveOffset - StartOffset2)
                            LocalString = LocalString.Trim()
                            EP.Delete(SaveOffset - StartOffset2)

                            EP.LineUp()
                            EP.EndOfLine()
                            EP.Insert(" " & LocalString)
                            EP.LineDown()

                        Else
                            'in this case, you are trying to move a partial word to the line above
                            EP.LineDown()
                        End If

                    End If
                End If

            Loop

        Finally
            DTE.UndoContext.Close()
        End Try


    End Sub

    ' IsOnNonEmptyCommentLine, GetCommentLinePrefix and MoveWord (Right/Left) 
    ' all take an EditPoint argument and act on its location relative to 
    ' the current comment paragraph.
    ' The functions in this section are used to re implement comment paragraphs.

    Function IsOnNonEmptyCommentLine(ByVal EP As EnvDTE.EditPoint, ByVal LinePrefix As String) As Boolean

        ' Does the EditPoint (EP), supplied as an argument, point into an
        ' area within a comment paragraph? Return True if it does, return False otherwise.

        EP.StartOfLine()
        ' EP is left at the start of its line, and callers rely on that before EndOfLine and
        ' LineDown.
        Dim DocumentLine As String = EP.GetText(EP.LineLength).Trim()
        Dim PrefixString As String = LinePrefix.Trim()

        'ignore prefix of "/*"
        If Left(PrefixString, 2) = "/*" Or Left(PrefixString, 1) = "*" Then
            If DocumentLine.Length > 2 And (Left(DocumentLine, 2) = "/*" Or Left(DocumentLine, 2) = "*/") _
             Or DocumentLine.Length > 1 And Left(DocumentLine, 1) = "*" And Left(DocumentLine, 2) <> "*/" Then
                Return True
            Else
                Return False
            End If
        Else
            ' A line that is only the prefix, such as a bare "//", ends the paragraph, as does a
            ' line that does not start with the prefix.
            If (DocumentLine.Equals(PrefixString)) Or (DocumentLine.IndexOf(PrefixString) <> 0) Then
                Return False
            End If

            Return True
        End If

    End Function

    Function GetCommentLinePrefix(ByVal EP As EnvDTE.EditPoint) As String

        ' find the prefix of the current comment line, given an EP which points into it.
        ' comment prefix consists of all whitespace at the start of the line,
        ' plus comments signs plus 1 space. In the case of /*** comments, subsequent
        ' lines are assumed to have a prefix of " *".

        EP.StartOfLine()
        Dim DocumentLine As String = EP.GetText(EP.LineLength())
        Dim StartString As String = DocumentLine.TrimStart()
        Dim ReturnString As String

        ' The leading whitespace is what TrimStart removed. "    // text" is 11 characters long
        ' and 7 after trimming, so the first 4 are kept.
        ReturnString = Left(DocumentLine, Len(DocumentLine) - Len(StartString))

        If Left(StartString, 2) = "/*" Then
            ' first line of a c style comment - set prefix to blank lines at start.
            ReturnString = ReturnString & " * "
        Else
            Dim TestChar As Char = CType(Left(StartString, 1), Char)
            'otherwise, prefix is all whitespace plus the comment char.
            Do While Char.IsPunctuation(TestChar) Or Char.IsWhiteSpace(TestChar)
                ReturnString = ReturnString & CType(TestChar, String)
                StartString = Right(StartString, StartString.Length - 1)
                TestChar = CType(Left(StartString, 1), Char)
            Loop
        End If

        Return ReturnString

    End Function

    Sub MoveWordRight(ByRef EP As EnvDTE.EditPoint)

        ' moves an edit point to the start of the next word, if already at start of the
        ' EP moves to the next word's start, if at the last word in the line, moves to start
        ' of first word in the next line.

        Dim EndOffset As Long
        EndOffset = EP.LineLength()

        ' A point past the line end moves to the next line's column 1. On the last line LineDown
        ' cannot move, so the point stays put.
        If EP.LineCharOffset > EndOffset Then

            'EP was up past end of line, set back down and move to start of document line.
            Dim StartLine As Integer = EP.Line
            EP.LineDown(1)
            If EP.Line > StartLine Then EP.StartOfLine()

        Else

            ' After the last word the point stops at LineLength + 1; only a further call crosses
            ' to the next line.
            Do While (EP.LineCharOffset <= EndOffset) And (Not (IsWhitespace(EP.GetText(1))))
                EP.CharRight()
            Loop
            Do While ((EP.LineCharOffset <= EndOffset) And (IsWhitespace(EP.GetText(1))))
                EP.CharRight(1)
            Loop

        End If

    End Sub

    Sub MoveWordLeft(ByRef EP As EnvDTE.EditPoint)

        ' moves the EP to the end of the previous word, or the end of the previous
        ' word in the previous line, if the current line has no previous word.
        ' In particular, if the EP is at the end of a line, it is moved to the last
        ' word in the current line.

        Dim EndOffset As Long
        EndOffset = EP.LineLength

        If EP.LineCharOffset = 1 Then

            ' EP is at the start of the line. Move it left to the end of the
            ' previous line.
            Dim StartLine As Integer = EP.Line
            EP.LineUp(1)
            If EP.Line < StartLine Then EP.EndOfLine()

        Else

            ' Blanks are skipped first, then the word, so the point ends at the start of the
            ' previous word.
            Do While EP.LineCharOffset > 1 And IsWhitespace(EP.GetText(-1))
                EP.CharLeft(1)
            Loop

            Do While EP.LineCharOffset > 1 And Not (IsWhitespace(EP.GetText(-1)))
                EP.CharLeft()
            Loop

        End If

    End Sub

    Function IsWhitespace(ByVal str As String) As Boolean

        ' An empty string counts as whitespace, and so do line-break characters, since Trim
        ' removes them.
        If str.Trim().Length = 0 Then Return True
        Return False

    End Function

    'Display All Lines Matching sel in the Output Window

    Sub ListMatchingLines()
        Dim win As EnvDTE.Window = DTE.ActiveWindow
        Dim sel As TextSelection = win.Selection
        Dim ActEP As TextPoint = sel.ActivePoint.CreateEditPoint()
        sel.StartOfDocument(False)

        'Set the find options to the values we want for this search,
        'preserving the current settings so we can restore them later.
        'Search using the options the user has currently specified in Tools.Options.Find.
        PrepareDefaultFind()

        'Get a reference to the "Matching Lines" Output Window pane, creating it if necessary, and activate it.
        Dim outputPane As OutputWindowPane = GetOutputWindowPane("Matching Lines", True)
        win.Activate()
        outputPane.Clear()

        ' Besides a failed find, a status bar text starting with "Passed" ends the loop below.
        Dim findResult As vsFindResult = DTE.Find.Execute()
        'While More Lines and Not Canceled
        While (findResult = vsFindResult.vsFindResultFound) And Not (InStr(DTE.StatusBar.Text, "Passed") = 1)
            'Select and display the Current Line
            sel.SelectLine()
            outputPane.OutputString(sel.Text)
            ' SelectLine leaves the active point at the start of the next line, where the next find
            ' begins, so each matching line is listed once, even when it holds several matches.
            findResult = DTE.Find.Execute()
        End While
        'Put the Selection Back Where It Started, and Activate the Window
        sel.MoveToPoint(ActEP, False)
    End Sub

    'Display all lines not matching sel in the output window

    Sub ListNonMatchingLines()
        Dim win As EnvDTE.Window = DTE.ActiveWindow
        Dim sel As TextSelection = win.Selection
        Dim ActEP As TextPoint = sel.ActivePoint.CreateEditPoint()
        sel.StartOfDocument(False)

        'Set the find options to the values we want for this search,
        'preserving the current settings so we can restore them later.
        'Search using the options the user has currently specified in Tools.Options.Find.
        PrepareDefaultFind()

        ' Find searches only the selected line, so not-found means that line has no match.
        DTE.Find.Target = vsFindTarget.vsFindTargetCurrentDocumentSelection

        'Get a reference to the "Non-matching Liness" Output Window pane, creating it if necessary, and activate it.
        Dim outputPane As OutputWindowPane = GetOutputWindowPane("Non-matching Lines", True)
        win.Activate()
        outputPane.Clear()

        'NOTE: In VB.NET, ".EndPoint.Line" and ".ActivePoint.Line" both can translate to ".Line", potentially causing
        'problems.  Therefore, Dim statements for Integer, Boolean, etc. to keep these straight are very important.
        Dim EndOfDocLine As Integer = sel.Parent.EndPoint.Line
        ' The loop below ends once the last line has been searched; the find leaves the
        ' selection on the line it searched.
        Dim Finished As Boolean = False

        'While we Are not yet at the End of the Document and We Are not Finished...

        While (EndOfDocLine <> sel.ActivePoint.Line Or Not Finished)

            'Select and Display the Current Line
            sel.SelectLine()
            If DTE.Find.Execute() = vsFindResult.vsFindResultNotFound Then
                outputPane.OutputString(sel.Text)
            End If
            Finished = (sel.TopPoint.Line = EndOfDocLine)
            ' SelectLine leaves the active point on the next line; CharLeft steps back to the end
            ' of the current line so LineDown does not skip a line.
            sel.CharLeft(False, 1)
            sel.LineDown(False, 1)
        End While

        'Put the Selection Back Where It Started, and Activate the Window
        sel.MoveToPoint(ActEP, False)
    End Sub

    Sub CountOccurrences()
        'This example counts the number of occurrences of a search string in a document.
        Dim sel As TextSelection = DTE.ActiveWindow.Selection
        Dim ActEP As TextPoint = sel.ActivePoint.CreateEditPoint()
        sel.StartOfDocument(False)

        'Set the find options to the values we want for this search,
        'preserving the current settings so we can restore them later.
        'Search using the options the user has currently specified in Tools.Options.Find.
        PrepareDefaultFind()

        Dim Found As Integer = 0
        Dim findResult As vsFindResult = DTE.Find.Execute()

        'While More Lines and Not Canceled
        While (findResult = vsFindResult.vsFindResultFound) And Not (InStr(DTE.StatusBar.Text, "Passed") = 1)
            ' Every match counts, so a line with three matches adds 3.
            Found = (Found + 1)
            findResult = DTE.Find.Execute()
        End While

        ' restore the selection to the original point
        sel.MoveToPoint(ActEP, False)

        ' Display the number of times the string was found
        MsgBox("There were " & Found & " occurrences.")
    End Sub

    Sub InsertTime()
        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        ' The long time format follows the current culture settings.
        sel.Text = (Date.Now.ToLongTimeString())
    End Sub

    Sub InsertDate()
        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        sel.Text = (Date.Now.ToLongDateString())
    End Sub

    Sub InsertTimeDate()
        Dim sel As TextSelection = DTE.ActiveDocument.Selection
        sel.Text = (Date.Now.ToLongDateString() & " " & Date.Now.ToLongTimeString())
    End Sub


End Module
