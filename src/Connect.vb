' Converts a macro project into the code of a Visual Basic Add-in. Each module and class of the
' chosen macro project is copied as a new file, and the Exec, QueryStatus and OnConnection methods
' of the active project's Connect class are rewritten. Every macro that IsMacroCallableFunction
' accepts becomes a named command. MakeAddinFromMacroProj builds the three method bodies as
' strings while it walks the macro files, and it splices them into Connect.vb only after the walk
' ends. CopyReferences then carries the macro project's references across. The generated
' OnConnection fills the EnvironmentEvents fields by name, so those field names and the generated
' text must agree.
Option Strict Off
Imports EnvDTE

Public Module MakeAddin
    ''' <summary>
    ''' Requires the first active solution project to hold a Connect.vb whose Connect class already
    ''' has Exec, QueryStatus and OnConnection. If any piece is missing, the Catch reports it and
    ''' the run ends before anything is changed.
    ''' </summary>
    Public Sub MakeAddinFromMacroProj()
        Dim cmp As CodeElement
        Dim mthExec As CodeElement
        Dim StartPoint As EditPoint
        Dim isProject As Boolean
        Dim objProjectSrc As EnvDTE.Project
        Dim mthQueryStatus As CodeElement
        Dim prjMacro As EnvDTE.Project
        Dim pi As ProjectItem
        Dim pi2 As ProjectItem
        Dim mthOnConnection As CodeElement
        Dim strExec As String
        Dim strQueryStatus As String
        Dim strOnConnection As String
        Dim strMsg As String
        Dim strProjName As String
        Dim res As EnvDTE.CodeElements
        Dim p2 As EnvDTE.Project

        Try
            prjMacro = _ApplicationObjects.DTE.ActiveSolutionProjects(0)
            pi2 = prjMacro.ProjectItems.Item("Connect.vb")
            cmp = pi2.FileCodeModel.CodeElements.Item("Connect")
            ' The element found by name is treated as a CodeType to reach its members. Each of the
            ' three lookups throws if its member is absent, which sends control to the Catch
            ' below.
            res = CType(cmp, EnvDTE.CodeType).Members
            mthExec = res.Item("Exec")
            mthQueryStatus = res.Item("QueryStatus")
            mthOnConnection = res.Item("OnConnection")


        Catch
            MsgBox("Could not find the proper items in the project." + controlChars.Lf + _
            "To use this macro run the Add-in wizard, select VB as the programming language and select to create a Tools Menu item.", MsgBoxStyle.Exclamation, "CreateAddinFromMacros")
            Return
        End Try

        If MsgBox("Warning: Running this macro will replace the Exec, QueryStatus, and OnConnection of your Add-in." + controlChars.Lf + controlChars.Lf + "Do you wish to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "Create Addin From Macros") = MsgBoxResult.No Then
            Return
        End If

        ' A blank answer picks the first project of the macros IDE solution instead of searching
        ' by name.
        strProjName = InputBox("Enter the name of the Macro Project to create an Add-in out of", "")
        If Len(strProjName) = 0 Then
            objProjectSrc = _ApplicationObjects.DTE.MacrosIDE.Solution().Projects.Item(1)
        Else
            ' Every project is checked, so if names repeat, the last match wins. No match leaves
            ' objProjectSrc as Nothing, which the test below catches.
            For Each p2 In _ApplicationObjects.DTE.MacrosIDE.Solution().Projects
                If p2.Name = strProjName Then
                    objProjectSrc = p2
                End If
            Next
        End If

        If objProjectSrc Is Nothing Then
            MsgBox("Could not find the specified macro project", MsgBoxStyle.Exclamation, "Make Add-in From Macro Project")
            Return
        End If

        ' The three generated methods are built up as text, one statement per line feed. Exec and
        ' QueryStatus are left open inside an If, and OnConnection inside the UISetup If; all
        ' three are closed only after every macro has been appended.
        strExec = "Public Sub Exec(ByVal cmdName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec" & controlChars.Lf
        strExec = strExec + "   handled = False" & controlChars.Lf
        ' Generated commands run only for the default execute option; for any other option,
        ' handled stays False.
        strExec = strExec + "   If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) Then" & controlChars.Lf

        ' Every command starts out reported as unsupported. Only names matched by the appended If
        ' blocks become enabled and supported, and only when no status text is requested.
        strQueryStatus = "Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef statusOption As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus" & controlChars.Lf
        strQueryStatus = strQueryStatus + "statusOption = vsCommandStatus.vsCommandStatusUnsupported" & controlChars.Lf
        strQueryStatus = strQueryStatus + "If neededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then" & controlChars.Lf

        strOnConnection = "Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection" & controlChars.Lf
        strOnConnection = strOnConnection + "applicationObject = CType(Application, EnvDTE.DTE)" & controlChars.Lf
        strOnConnection = strOnConnection + "addInInstance = CType(addInInst, EnvDTE.AddIn)" & controlChars.Lf
        strOnConnection = strOnConnection + "If connectMode = ext_ConnectMode.ext_cm_UISetup Then" & controlChars.Lf + "Dim objAddIn As AddIn = CType(addInInst, AddIn)" & controlChars.Lf + "Dim CommandObj As Command" & controlChars.Lf + "Dim objCommandBar As CommandBar" & controlChars.Lf & controlChars.Lf
        strOnConnection = strOnConnection + "'If your command no longer appears on the appropriate command bar, or if you would like to re-create the command," & controlChars.Lf + _
        "' close all instances of Visual Studio .NET, open a command prompt (MS-DOS window), and run the command 'devenv /setup'." & controlChars.Lf
        ' The generated code creates one menu command bar under Tools, named after the macro
        ' project, and every command added later is attached to it.
        strOnConnection = strOnConnection + _
        "objCommandBar = CType(applicationObject.Commands.AddCommandBar(""" + objProjectSrc.Name + """, vsCommandBarType.vsCommandBarTypeMenu, applicationObject.CommandBars.Item(""Tools"")), Microsoft.Office.Core.CommandBar)" & _
        controlChars.Lf & controlChars.Lf

        ' Every item is opened so its text can be read. Items whose first code element is neither
        ' a module nor a class are opened but not copied.
        For Each pi In objProjectSrc.ProjectItems
            Dim wndMacro As Window
            Dim docMacro As Document
            Dim txtdoc2 As TextDocument
            Dim txt As String
            Dim fcm As FileCodeModel
            Dim ce As CodeElement
            Dim cf As CodeFunction
            Dim prjItemMacro As EnvDTE.ProjectItem
            'Need to open each file with the macro code window and get the text from it
            wndMacro = pi.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
            docMacro = wndMacro.Document
            txtdoc2 = docMacro.Object("TextDocument")
            ' txt holds the whole file, from the start point to the end point, and is later
            ' inserted unchanged.
            txt = txtdoc2.StartPoint.CreateEditPoint().GetText(txtdoc2.EndPoint)

            'Only copy modules and classes (classes in macro land are modules in addin land)
            If pi.FileCodeModel.CodeElements.Item(1).Kind = vsCMElement.vsCMElementModule Or _
               pi.FileCodeModel.CodeElements.Item(1).Kind = vsCMElement.vsCMElementClass Then
                ' The class or module template is chosen to match the macro item, and the new file
                ' is named after the item with .vb appended, so item Module1 gives Module1.vb.
                If pi.FileCodeModel.CodeElements.Item(1).Kind = vsCMElement.vsCMElementClass Then
                    'create the new project item which will hold the copy of this macro project item
                    prjItemMacro = _ApplicationObjects.DTE.ItemOperations.AddNewItem("Local Project Items\Class", pi.Name & ".vb")
                Else
                    prjItemMacro = _ApplicationObjects.DTE.ItemOperations.AddNewItem("Local Project Items\Module", pi.Name & ".vb")
                End If

                Dim tddoc As TextDocument
                Dim ts As TextSelection
                Dim cr As CodeElement
                'activate the text window of the file for project item in the Add-in solution
                tddoc = prjItemMacro.Document.Object("TextDocument")

                'select all the text in the file and delete it
                tddoc.Selection.SelectAll()
                ts = tddoc.Selection
                ' Clearing the template's generated text first means the new file holds only the
                ' copied macro code.
                ts.Delete(1)

                'insert the "option strict off" into the window because it did
                'not copy over in the get text, the environmentEvents module
                'copied properly so there's no need to mess with it
                'Insert the text from the macro project to the file
                If pi.Name <> "EnvironmentEvents" Then ts.Insert("Option Strict Off" & controlChars.Lf, 1)
                ' Both inserts go through the same selection, so the Option Strict line ends up
                ' before the macro text.
                ts.Insert(txt, 1)
                fcm = prjItemMacro.FileCodeModel
                ' The copied type is looked up by the project item's name. This only works when
                ' the module or class inside the file is named like the item; otherwise the lookup
                ' throws.
                cr = fcm.CodeElements.Item(pi.Name)
                ts = tddoc.Selection
                ' The caret moves to the end of the type's declaration line, so the DTE field
                ' becomes the type's first member.
                ts.MoveToPoint(cr.GetStartPoint(vsCMPart.vsCMPartWhole))
                ts.EndOfLine()

                'add the DTE variable to each class so the macro calls will work
                If pi.FileCodeModel.CodeElements.Item(1).Kind = vsCMElement.vsCMElementClass Then
                    ' Classes get a Shared field so the generated Exec can set it through the type
                    ' name. Module members are already shared, so a plain public field is enough
                    ' there.
                    ts.Insert(controlChars.Lf & vbTab & "public shared DTE as EnvDTE.DTE", 1)
                Else : ts.Insert(controlChars.Lf & vbTab & "public Dim DTE as EnvDTE.DTE", 1)
                End If

                ' Members are read from the copy in the Add-in, which now also contains the DTE
                ' field. Only function elements are examined.
                For Each ce In CType(cr, EnvDTE.CodeType).Members
                    If ce.Kind = vsCMElement.vsCMElementFunction Then
                        cf = CType(ce, EnvDTE.CodeFunction)
                        ' IsMacroCallableFunction declares no return type, so it returns Object;
                        ' the comparison with True relies on Option Strict Off.
                        If IsMacroCallableFunction(cf) = True Then
                            Dim strInternalName As String
                            ' For an Add-in project named MyAddin and a macro Foo, this gives
                            ' MyAddin.Connect.Foo, the string that Exec and QueryStatus compare
                            ' cmdName against. The command itself is registered under the short
                            ' name Foo further down.
                            strInternalName = prjMacro.Name & ".Connect." & cf.Name
                            strExec = strExec + "If cmdName = """ + strInternalName + """ Then" & controlChars.Lf
                            strExec = strExec + "handled = True" & controlChars.Lf
                            ' Each branch sets the type's DTE field before the call, so macro code
                            ' that uses DTE sees the Add-in's application object. For item Module1
                            ' and macro Foo, the branch emits Module1.DTE = applicationObject and
                            ' then Module1.Foo().
                            strExec = strExec + pi.Name & ".DTE = applicationObject" & controlChars.Lf
                            strExec = strExec + pi.Name & "." + cf.Name + "()" & controlChars.Lf
                            ' Exit Sub stops at the first matching name and leaves handled True.
                            strExec = strExec + "Exit Sub" & controlChars.Lf + "End If" & controlChars.Lf

                            strQueryStatus = strQueryStatus + "If cmdName = """ + strInternalName + """Then" & controlChars.Lf + _
                            "statusOption = CType(vsCommandStatus.vsCommandStatusEnabled + vsCommandStatus.vsCommandStatusSupported, vsCommandStatus)" & _
                            controlChars.Lf + "End If" & controlChars.Lf

                            ' Registers the command under the macro's own name with a placeholder
                            ' description; the trailing 1 + 2 is the status explained in the
                            ' generated comment.
                            strOnConnection = strOnConnection + _
                            "CommandObj = applicationObject.Commands.AddNamedCommand(objAddIn, """ + cf.Name + _
                                       """, """ + cf.Name + """, ""TODO: Enter your command description"", True, 59, Nothing, 1 + 2)  '1+2 == vsCommandStatusSupported+vsCommandStatusEnabled" & controlChars.Lf

                            'assuming that all macros commands will want to be added to the Tools Menu.
                            'If this assumption is incorrect comment the next line out and add interactivly in add-in wizard
                            strOnConnection = strOnConnection + "CommandObj.AddControl(objCommandBar)" & controlChars.Lf

                        End If
                    End If
                Next
            End If
        Next

        ' Closes the DoDefault If and the Sub that were opened before the walk.
        strExec = strExec + "End If" & controlChars.Lf + "End Sub" & controlChars.Lf

        'Replace the function definition with a new definition
        mthExec = CType(cmp, EnvDTE.CodeType).Members.Item("Exec")
        StartPoint = mthExec.GetStartPoint(vsCMPart.vsCMPartWhole).CreateEditPoint()
        StartPoint.Delete(mthExec.GetEndPoint(vsCMPart.vsCMPartWhole))
        StartPoint.Insert(strExec)

        'Now finish up QueryStatus and OnConnection
        strQueryStatus = strQueryStatus + controlChars.Lf + "End If" & controlChars.Lf + "End Sub"

        mthQueryStatus = CType(cmp, EnvDTE.CodeType).Members.Item("QueryStatus")
        StartPoint = mthQueryStatus.GetStartPoint(vsCMPart.vsCMPartWhole).CreateEditPoint()
        StartPoint.Delete(mthQueryStatus.GetEndPoint(vsCMPart.vsCMPartWhole))
        StartPoint.Insert(strQueryStatus)

        ' Any connect mode other than UISetup wires the event fields. Each target name must exist
        ' as a public field of an EnvironmentEvents module in the Add-in, matching the ten
        ' declared at the end of this file.
        strOnConnection = strOnConnection + "Else" & controlChars.Lf & _
        "'If you are not using events, you may wish to remove some of these to increase performance." & controlChars.Lf & _
        "EnvironmentEvents.DTEEvents = CType(applicationObject.Events.DTEEvents, EnvDTE.DTEEvents)" & controlChars.Lf & _
        "EnvironmentEvents.DocumentEvents = CType(applicationObject.Events.DocumentEvents(Nothing), EnvDTE.DocumentEvents)" & controlChars.Lf & _
        "EnvironmentEvents.WindowEvents = CType(applicationObject.Events.WindowEvents(Nothing), EnvDTE.WindowEvents)" & controlChars.Lf & _
        "EnvironmentEvents.TaskListEvents = CType(applicationObject.Events.TaskListEvents(""""), EnvDTE.TaskListEvents)" & controlChars.Lf & _
        "EnvironmentEvents.FindEvents = CType(applicationObject.Events.FindEvents, EnvDTE.FindEvents)" & controlChars.Lf & _
        "EnvironmentEvents.OutputWindowEvents = CType(applicationObject.Events.OutputWindowEvents(""""), EnvDTE.OutputWindowEvents)" & controlChars.Lf & _
        "EnvironmentEvents.SelectionEvents = CType(applicationObject.Events.SelectionEvents, EnvDTE.SelectionEvents)" & controlChars.Lf & _
        "EnvironmentEvents.SolutionItemsEvents = CType(applicationObject.Events.SolutionItemsEvents, EnvDTE.ProjectItemsEvents)" & controlChars.Lf & _
        "EnvironmentEvents.MiscFilesEvents = CType(applicationObject.Events.MiscFilesEvents, EnvDTE.ProjectItemsEvents)" & controlChars.Lf & _
        "EnvironmentEvents.DebuggerEvents = CType(applicationObject.Events.DebuggerEvents, EnvDTE.DebuggerEvents)" & controlChars.Lf & _
        "End If" & controlChars.Lf
        strOnConnection = strOnConnection + "End Sub"

        mthOnConnection = CType(cmp, EnvDTE.CodeType).Members.Item("OnConnection")
        StartPoint = mthOnConnection.GetStartPoint(vsCMPart.vsCMPartWhole).CreateEditPoint()
        StartPoint.Delete(mthOnConnection.GetEndPoint(vsCMPart.vsCMPartWhole))
        StartPoint.Insert(strOnConnection)

        'Add any references to the reference list of the Add-in project that exist in the Macro project
        CopyReferences(prjMacro, objProjectSrc)

        'Should always reference system.windows.forms for predefined dialogs
        prjMacro.Object().References.Add("System.Windows.Forms.dll")

        ' Formatting only changes layout, so any failure here is swallowed and the completion
        ' message still appears.
        Try
            Dim ts As TextSelection
            ts = pi2.Document().Selection()
            ts.SelectAll()
            ts.SmartFormat()
            ts.Collapse()
        Catch
        End Try

        strMsg = "Add-in generation complete" & controlChars.Lf & controlChars.Lf
        strMsg = strMsg + "To make sure your Add-in compiles, you need to perform two actions:" & controlChars.Lf
        strMsg = strMsg + "1) If you had any modules with an 'Option Explicit', a duplicate will appear in the generated module. You need to remove the duplicate." & controlChars.Lf
        strMsg = strMsg + "2) Any calls to automation methods/properties not prepended with 'DTE.' will need to have these manually added (for example, change 'ActiveDocument()' to 'DTE.ActiveDocument()')."
        MsgBox(strMsg, MsgBoxStyle.Information, "Make Add-in From Macro Project")
    End Sub

    ''' <summary>
    ''' Copies references from objProjectSrc to objProjectDest through each project's VSLangProj
    ''' object. A reference that fails to add only produces a message, and the loop goes on with the
    ''' rest.
    ''' </summary>
    Sub CopyReferences(ByVal objProjectDest As EnvDTE.Project, ByVal objProjectSrc As EnvDTE.Project)
        Dim addinref As VSLangProj.References
        Dim ref As VSLangProj.Reference

        'Add any references to the references list in the Add-in project that were in the macro project
        addinref = objProjectDest.Object().References()
        For Each ref In objProjectSrc.Object().References()
            ' References without a path are skipped, since Add is given the path.
            If ref.Path <> "" Then
                Try
                    addinref.Add(ref.Path)
                Catch
                    MsgBox("Could not add a reference to " + ref.Path + controlChars.Lf + "Try adding a reference manually.")
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decides whether a macro can become a command. Every parameter must be both Optional and a
    ''' String, because the generated Exec calls the macro with no arguments. For example, Sub
    ''' Foo(Optional ByVal s As String = "x") passes; Sub Bar(ByVal s As String) fails the Optional
    ''' test; an Optional Integer parameter fails the type test.
    ''' </summary>
    Function IsMacroCallableFunction(ByVal objCodeFunction As EnvDTE.CodeFunction)
        ' Macros can be called if function is marked as public and every parameter
        ' is optional.
        Dim objCodeParameter As CodeParameter
        Dim StartPoint As EditPoint
        Dim strParameterDef As String

        ' Private and Protected are rejected, since the generated Exec cannot call either.
        If objCodeFunction.Access = vsCMAccess.vsCMAccessPrivate Or objCodeFunction.Access = vsCMAccess.vsCMAccessProtected Then Return False
        ' A parameterless function passes as long as its access is neither Private nor Protected;
        ' every other access level is accepted.
        If objCodeFunction.Parameters.Count = 0 Then Return True

        For Each objCodeParameter In objCodeFunction.Parameters()
            StartPoint = objCodeParameter.GetStartPoint(vsCMPart.vsCMPartWhole).CreateEditPoint()
            strParameterDef = StartPoint.GetText(objCodeParameter.GetEndPoint(vsCMPart.vsCMPartWhole))
            ' Optional is detected from the parameter's source text, so the definition must begin
            ' with the keyword followed by a space.
            If strParameterDef.StartsWith("Optional ") = False Then Return False
            If objCodeParameter.Type.TypeKind <> vsCMTypeRef.vsCMTypeRefString Then Return False
        Next
        Return True

    End Function

End Module

''' <summary>
''' Holds the public WithEvents fields that the generated OnConnection assigns by name.
''' ContextStatic gives each context its own copy, and handlers declared with Handles on these
''' fields start receiving events once the fields are set.
''' </summary>
Public Module EnvironmentEvents

    <System.ContextStaticAttribute()> Public WithEvents WindowEvents As EnvDTE.WindowEvents
    <System.ContextStaticAttribute()> Public WithEvents TaskListEvents As EnvDTE.TaskListEvents
    <System.ContextStaticAttribute()> Public WithEvents OutputWindowEvents As EnvDTE.OutputWindowEvents
    <System.ContextStaticAttribute()> Public WithEvents SolutionItemsEvents As EnvDTE.ProjectItemsEvents
    <System.ContextStaticAttribute()> Public WithEvents MiscFilesEvents As EnvDTE.ProjectItemsEvents
    <System.ContextStaticAttribute()> Public WithEvents DebuggerEvents As EnvDTE.DebuggerEvents
    <System.ContextStaticAttribute()> Public WithEvents SelectionEvents As EnvDTE.SelectionEvents
    <System.ContextStaticAttribute()> Public WithEvents DTEEvents As EnvDTE.DTEEvents
    <System.ContextStaticAttribute()> Public WithEvents FindEvents As EnvDTE.FindEvents
    <System.ContextStaticAttribute()> Public WithEvents DocumentEvents As EnvDTE.DocumentEvents

End Module
