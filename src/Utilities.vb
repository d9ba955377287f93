' Editor macros built on the IDE automation object DTE: saving and loading window layouts,
' switching editor options, finding text, listing project files, unsaved documents and sample
' macros, inserting doc comment stubs, and importing a COM type library as a project reference.
' Listing routines send text either to the command window, when it is the active window, or to a
' named Output pane from GetOutputWindowPane. InsertDocComments depends on
' LineOrientedCommentStart for its comment prefix. WinWrapper gives WinForms dialogs the main IDE
' window as their owner.
Imports EnvDTE


Public Module Utilities

    Public Sub SaveView()
        ' InputBox returns an empty string both for blank input and for Cancel, so both cases
        ' reach the message below.
        Dim rtn_value As String = InputBox("Enter the name you want to save as:", "Save window layout")
        If rtn_value = "" Then
            MsgBox("Empty string, enter a window layout name")
        Else
            ' Stores the current window arrangement under the entered name.
            DTE.WindowConfigurations.Add(rtn_value)
        End If
    End Sub

    Public Sub LoadView()
        Dim rtn_value As String = InputBox("Which window layout would you like to load?", "Load Window Layout")
        If rtn_value = "" Then
            MsgBox("Empty string, enter a window layout name")
        Else
            ' Looks the layout up by the name typed in and applies it.
            DTE.WindowConfigurations.Item(rtn_value).Apply(True)
        End If
    End Sub

    ''' <summary>
    ''' Sets ShowLineNumbers in the TextEditor options for each of the five language categories
    ''' listed; other languages keep their own settings.
    ''' </summary>
    Public Sub TurnOnLineNumbers()
        DTE.Properties("TextEditor", "Basic").Item("ShowLineNumbers").Value = True
        DTE.Properties("TextEditor", "PlainText").Item("ShowLineNumbers").Value = True
        DTE.Properties("TextEditor", "CSharp").Item("ShowLineNumbers").Value = True
        DTE.Properties("TextEditor", "HTML/XML").Item("ShowLineNumbers").Value = True
        DTE.Properties("TextEditor", "C/C++").Item("ShowLineNumbers").Value = True
    End Sub

    Public Sub TurnOffLineNumbers()
        DTE.Properties("TextEditor", "Basic").Item("ShowLineNumbers").Value = False
        DTE.Properties("TextEditor", "PlainText").Item("ShowLineNumbers").Value = False
        DTE.Properties("TextEditor", "CSharp").Item("ShowLineNumbers").Value = False
        DTE.Properties("TextEditor", "HTML/XML").Item("ShowLineNumbers").Value = False
        DTE.Properties("TextEditor", "C/C++").Item("ShowLineNumbers").Value = False
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the line number routines, setting the WordWrap option for the
    ''' same five categories.
    ''' </summary>
    Public Sub TurnOnWordWrap()
        DTE.Properties("TextEditor", "Basic").Item("WordWrap").Value = True
        DTE.Properties("TextEditor", "PlainText").Item("WordWrap").Value = True
        DTE.Properties("TextEditor", "CSharp").Item("WordWrap").Value = True
        DTE.Properties("TextEditor", "HTML/XML").Item("WordWrap").Value = True
        DTE.Properties("TextEditor", "C/C++").Item("WordWrap").Value = True
    End Sub

    Public Sub TurnOffWordWrap()
        DTE.Properties("TextEditor", "Basic").Item("WordWrap").Value = False
        DTE.Properties("TextEditor", "PlainText").Item("WordWrap").Value = False
        DTE.Properties("TextEditor", "CSharp").Item("WordWrap").Value = False
        DTE.Properties("TextEditor", "HTML/XML").Item("WordWrap").Value = False
        DTE.Properties("TextEditor", "C/C++").Item("WordWrap").Value = False
    End Sub

    ''' <summary>
    ''' Prints every item of the first active solution project as a tree, one file path per line,
    ''' with four spaces of indent per nesting level.
    ''' </summary>
    Public Sub ListProj()
        Dim owpane As Object
        Dim projitem As Project
        Dim rgprojects() As Object
        Dim win As Window = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow)

        rgprojects = DTE.ActiveSolutionProjects
        ' With no project selected, ActiveSolutionProjects is empty and nothing is printed.
        If (rgprojects.Length = 0) Then
            Exit Sub
        End If
        projitem = DTE.ActiveSolutionProjects(0)
        ' Output goes straight to the command window when it has focus; otherwise a cleared "List
        ' Project" Output pane is used.
        If DTE.ActiveWindow Is win Then
            owpane = win.Object
        Else
            owpane = GetOutputWindowPane("List Project")
            owpane.clear()
        End If
        ListProjAux(projitem.ProjectItems, 0, owpane)

    End Sub

    ''' <summary>
    ''' Recursive walk of the item tree: each item is printed and then its children are visited at
    ''' Level + 1, so depth-first order puts children right under their parent.
    ''' </summary>
    Public Sub ListProjAux(ByVal projitems As ProjectItems, ByVal Level As Integer, ByVal owpane As Object)
        Dim projitem As ProjectItem
        Dim subitems As ProjectItems
        For Each projitem In projitems
            ' Only items whose owning collection is the one being walked are printed and descended
            ' into.
            If projitem.Collection Is projitems Then
                OutputItem(projitem, Level, owpane)
                subitems = projitem.ProjectItems
                If Not subitems Is Nothing Then
                    ListProjAux(subitems, Level + 1, owpane)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes level copies of four spaces and then the item's path; for level 2 that is eight
    ''' spaces before the name.
    ''' </summary>
    Public Sub OutputItem(ByVal projitem As ProjectItem, ByVal level As Integer, ByVal owpane As Object)
        Dim ix As Integer
        For ix = 0 To level - 1
            owpane.OutputString("    ")
        Next

        ' FileNames is 1-based, so index 1 is the item's first file.
        owpane.OutputString(projitem.FileNames(1))
        owpane.OutputString(vbCrLf)
    End Sub

    ''' <summary>
    ''' Asks for a COM library, runs tlbimp.exe to build a .dll wrapper in the IDE's
    ''' PublicAssemblies folder, and adds that wrapper as a reference to a chosen macro project; any
    ''' exception ends up in a message box.
    ''' </summary>
    Public Sub AddClassicComRef()
        Try
            Dim winwrap As New Samples.WinWrapper()
            Dim ofd As System.Windows.Forms.FileDialog = New System.Windows.Forms.OpenFileDialog()
            Dim sysdir As String = Environment.SystemDirectory
            ' Keeps the text up to and including the first backslash, e.g. "C:\Windows\system32"
            ' becomes "C:\", so the dialog opens at the drive root.
            sysdir = Left(sysdir, InStr(sysdir, "\", CompareMethod.Text))
            ofd.InitialDirectory = sysdir
            Dim res As System.Windows.Forms.DialogResult = ofd.ShowDialog(winwrap)
            Dim prjcomp As VSLangProj.VSProject
            If res = System.Windows.Forms.DialogResult.OK Then
                Dim wrapperfile As String
                wrapperfile = System.IO.Path.GetFileName(ofd.FileName)
                ' Cuts the name at its first dot and adds ".dll", so "comlib.tlb" becomes
                ' "comlib.dll" and "a.b.tlb" becomes "a.dll".
                wrapperfile = Left(wrapperfile, InStr(wrapperfile, ".", CompareMethod.Text) - 1)
                wrapperfile = wrapperfile + ".dll"
                Dim outputfile As String
                ' Strips "devenv.exe" from the IDE's full path, so "X:\Tools\IDE\devenv.exe" gives
                ' "X:\Tools\IDE\", and then "PublicAssemblies\" is appended.
                outputfile = Left(DTE.FullName, InStr(DTE.FullName, "devenv.exe", CompareMethod.Text) - 1)
                outputfile = outputfile + "PublicAssemblies\"
                Dim dtekeyret As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\microsoft\.NetFramework")
                Dim tlbimp As String
                If Not dtekeyret Is Nothing Then
                    ' GetValue falls back to "" when the value is absent, which leaves just "bin"
                    ' and triggers the check below.
                    tlbimp = dtekeyret.GetValue("sdkinstallroot", "") & "bin"
                End If
                If tlbimp = "bin" Then
                    MsgBox("Unable to get tlbimp.exe location from registry")
                    Exit Sub
                End If
                ' The working folder becomes the SDK bin folder so Shell can start tlbimp.exe by
                ' its bare name.
                ChDir(tlbimp)
                ' Paths are wrapped in Chr(34) quotes so spaces survive, and the wait flag True
                ' blocks until the tool exits, so the existence check further down sees the
                ' finished file.
                Shell("tlbimp.exe " & Chr(34) & ofd.FileName & Chr(34) & _
                      " /out:" & Chr(34) & outputfile & wrapperfile & Chr(34), AppWinStyle.NormalFocus, True)
                Dim projstr As String
                projstr = InputBox("Please enter the project to add the reference to" + _
                       " (entering nothing or canceling will default to the first project in the solution)", _
                       "AddComReference")
                ' An empty answer picks Projects.Item(1), the first project; otherwise the loop
                ' keeps the last project whose name matches exactly.
                If Len(projstr) = 0 Then
                    prjcomp = CType(DTE.MacrosIDE.Solution.Projects.Item(1).Object, VSLangProj.VSProject)
                Else
                    Dim prjitem As Project
                    For Each prjitem In DTE.MacrosIDE.Solution.Projects
                        If prjitem.Name = projstr Then
                            prjcomp = CType(prjitem.Object, VSLangProj.VSProject)
                        End If
                    Next
                End If
                If prjcomp Is Nothing Then
                    MsgBox("Was unable to grab Macros solution project")
                    Exit Sub
                End If
                ofd.FileName = outputfile & wrapperfile
                ' A missing output file means the import did not produce a wrapper, so no
                ' reference is attempted.
                If (Not System.IO.File.Exists(outputfile & wrapperfile)) Then
                    MsgBox("Was unable to create COM+ wrapper")
                    Exit Sub
                End If
                Dim refobj As VSLangProj.Reference
                refobj = prjcomp.References.Add(outputfile & wrapperfile)
                ' Only a failure to add the reference is reported; success is silent.
                If Not refobj Is Nothing Then
                Else
                    MsgBox("Was unable to add the reference")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ' perform default find with match case turned on.
    Public Sub FindCase()
        ' MatchCase is set after the Find command has run.
        DTE.ExecuteCommand("Edit.Find", "")
        DTE.Find.MatchCase = True
    End Sub

    ' perform default find with text in find what text box start as at last find target 
    Public Sub FindLastTarget()
        Dim strlast As String

        ' The previous search text is read before Edit.Find runs and written back after it, so the
        ' box shows the last target.
        strlast = DTE.Find.FindWhat
        DTE.ExecuteCommand("Edit.Find", "")
        DTE.Find.FindWhat = strlast
    End Sub

    ' perform default find with text in find what text box start as current line
    Public Sub FindLine()
        Dim objSel As TextSelection = DTE.ActiveDocument.Selection

        ' SelectLine takes the whole line including its line break, and extending one character
        ' left drops that break from the selection.
        objSel.SelectLine()
        objSel.CharLeft(True, 1)
        DTE.ExecuteCommand("Edit.Find", "")
        DTE.Find.FindWhat = objSel.Text
    End Sub

    Public Sub ListModifiedDocuments()
        Dim doc As EnvDTE.Document
        Dim owpane As Object
        Dim win As Window = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow)
        If DTE.ActiveWindow Is win Then
            owpane = win.Object
        Else
            owpane = GetOutputWindowPane("Modified Documents")
            owpane.clear()
        End If
        For Each doc In DTE.Documents
            If Not doc.Saved Then
                owpane.OutputString(doc.Name + "   " + doc.FullName + vbCrLf)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Inserts summary and param comment stubs above each method of the first type in the active
    ''' file.
    ''' </summary>
    Public Sub InsertDocComments()
        Dim proj As ProjectItem
        proj = DTE.ActiveDocument.ProjectItem
        Dim fcm As FileCodeModel = proj.FileCodeModel

        ' Takes the first code element in the file, or, if that is a namespace, the first member
        ' inside it.
        Dim elt As CodeElement = fcm.CodeElements.Item(1)
        If TypeOf elt Is CodeNamespace Then
            elt = CObj(elt).members().item(1)
        End If
        Dim typeelt As CodeType
        If TypeOf elt Is CodeType Then
            typeelt = elt
        Else
            Throw New Exception("Didn't find a type definition as first thing in file or find a namespace as the first thing with a type inside the namespace.")
        End If
        Dim ed As EditPoint = typeelt.GetStartPoint(EnvDTE.vsCMPart.vsCMPartHeader).CreateEditPoint
        Dim commentstart As String = Utilities.LineOrientedCommentStart
        ' Widens the comment marker to its doc-comment form: "//" becomes "/// " and "'" becomes
        ' "''' ".
        If commentstart.Length = 2 Then
            commentstart = commentstart + commentstart.Chars(1) + " "
        ElseIf commentstart.Length = 1 Then
            commentstart = commentstart + commentstart.Chars(0) + commentstart.Chars(0) + " "
        End If

        Try
            ' The inserts are grouped into one undo step, and Finally closes the group even when
            ' an insert throws.
            DTE.UndoContext.Open("Insert Doc Comments", False)
            For Each elt In typeelt.Members
                ' Only function members get stubs; properties, fields and nested types are
                ' skipped.
                If EnvDTE.vsCMElement.vsCMElementFunction = elt.Kind Then
                    Dim funct As CodeFunction = CType(elt, CodeFunction)
                    ed.MoveToPoint(funct.GetStartPoint(EnvDTE.vsCMPart.vsCMPartHeader))
                    Dim plst As CodeElements = funct.Parameters
                    ' The newline pushes the header down and LineUp moves back onto the new blank
                    ' line, so the stub lands directly above the header.
                    ed.Insert(vbCrLf)
                    ed.LineUp(1)
                    ed.Insert(vbTab + commentstart + "<summary>")
                    ed.Insert(vbCrLf)
                    ed.Insert(vbTab + commentstart + "Summary of " + elt.Name + ".")
                    ed.Insert(vbCrLf)
                    ed.Insert(vbTab + commentstart + "</summary>")
                    ed.Insert(vbCrLf)
                    ed.Insert(vbTab + commentstart)
                    Dim elt1 As CodeElement
                    For Each elt1 In plst
                        Dim parm As CodeParameter = elt1
                        ' Each parameter gets its own param tag, followed by a fresh indented
                        ' prefix, so the last prefix line sits just above the method header.
                        ed.Insert("<param name=""" & parm.Name & """></param>")
                        ed.Insert(vbCrLf)
                        ed.Insert(vbTab + commentstart)
                    Next
                End If
            Next
        Finally
            DTE.UndoContext.Close()
        End Try
    End Sub

    ' list all of the macro samples in the Output window raisable following doing a
    ' View.Output so that the listings are retained.  The Macros sample in Macros explorer
    ' is collapsed so that it must be expanded and scrolled
    Public Sub ListMacroSamples()
        ' Reads the Macro Explorer tree and prints the children of Macros\Samples plus one level
        ' below them, the inner names indented three spaces.
        Dim mcrsolutn As EnvDTE.UIHierarchy = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindMacroExplorer).Object
        Dim exist As UIHierarchyItem = mcrsolutn.GetItem("Macros\Samples")
        Dim owpane As OutputWindowPane
        owpane = Utilities.GetOutputWindowPane("List Macros")
        owpane.Clear()
        Dim item As UIHierarchyItem
        For Each item In exist.UIHierarchyItems
            owpane.OutputString(item.Name + vbCrLf)
            Dim itemInner As UIHierarchyItem
            For Each itemInner In item.UIHierarchyItems
                owpane.OutputString("   " + itemInner.Name + vbCrLf)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Chooses the line comment marker from the document's file extension, defaulting to the active
    ''' document; extensions not listed leave the result Nothing.
    ''' </summary>
    Public Function LineOrientedCommentStart(Optional ByVal doc As EnvDTE.Document = Nothing) As String
        If doc Is Nothing Then doc = DTE.ActiveDocument
        Dim docname As String = doc.Name
        Dim commentstart As String
        If (docname.EndsWith(".cs")) Then
            commentstart = "//"
        ElseIf (docname.EndsWith(".cpp")) Then
            commentstart = "//"
        ElseIf (docname.EndsWith(".h")) Then
            commentstart = "//"
        ElseIf (docname.EndsWith(".vb")) Then
            commentstart = "'"
        ElseIf (docname.EndsWith(".idl")) Then
            commentstart = "//"
        End If
        Return commentstart
    End Function

    ' Get an output window pane by name
    Public Function GetOutputWindowPane(ByVal Name As String, Optional ByVal show As Boolean = True) As EnvDTE.OutputWindowPane
        Dim window As EnvDTE.Window
        window = DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        ' The Output window is made visible unless show is False, and Activate brings the chosen
        ' pane to the front.
        If show Then window.Visible = True
        Dim ow As EnvDTE.OutputWindow
        ow = window.Object
        Dim owpane As EnvDTE.OutputWindowPane
        Try
            owpane = ow.OutputWindowPanes.Item(Name)
        Catch e As Exception
            owpane = ow.OutputWindowPanes.Add(Name)
        End Try
        owpane.Activate()
        Return owpane
    End Function

    ''' <summary>
    ''' Resets Find to a plain, forward, case-insensitive, non-whole-word search of the current
    ''' document and then prompts for the text.
    ''' </summary>
    Public Sub PrepareDefaultFind()
        DTE.Find.MatchWholeWord = False
        DTE.Find.Action = vsFindAction.vsFindActionFind
        DTE.Find.Target = vsFindTarget.vsFindTargetCurrentDocument
        DTE.Find.MatchCase = False
        DTE.Find.Backwards = False
        DTE.Find.MatchInHiddenText = True
        DTE.Find.PatternSyntax = vsFindPatternSyntax.vsFindPatternSyntaxLiteral

        Dim strlast As String
        strlast = DTE.Find.FindWhat
        DTE.Find.FindWhat = InputBox("List Matching Lines")
        ' An empty answer or Cancel restores the search text that was there before.
        If DTE.Find.FindWhat = "" Then
            DTE.Find.FindWhat = strlast
        End If
    End Sub
End Module


''' <summary>
''' Exposes the main IDE window handle through IWin32Window so it can be passed as the owner of a
''' WinForms dialog, with HWnd wrapped in an IntPtr.
''' </summary>
Public Class WinWrapper
    Implements System.Windows.Forms.IWin32Window

    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return New System.IntPtr(DTE.MainWindow.HWnd)
        End Get
    End Property
End Class
