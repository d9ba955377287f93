Imports System.IO
Imports Xunit

Public Class CodeModelTests
    ''' <summary>
    ''' Line numbers in the tests refer to this text: Sub A spans 3–5, Property P 7–11 and Function
    ''' B 13–15, with blank lines at 6 and 12, the class at 2–16 and the namespace at 1–17.
    ''' </summary>
    Private Shared ReadOnly Source As String = Lines("Namespace N", "    Public Class C", "        Public Sub A(ByVal x As Integer, Optional ByVal s As String = """")", "            x = 1",
        "        End Sub", "", "        Property P() As Integer", "            Get", "                Return 1", "            End Get", "        End Property", "",
        "        Function B() As Integer", "            Return 2", "        End Function", "    End Class", "End Namespace")

    <Fact>
    Public Sub InsertDocCommentsDocumentsEveryFunctionOfTheFirstType()
        Dim ide As New Ide("A.vb", Source)
        ide.Run("Macros.Samples.Utilities.InsertDocComments")
        ' The expected text is Source with a tab-indented doc block above Sub A (a summary plus
        ' one param line each for x and s) and one above Function B (summary only), each ending in
        ' an empty ''' line; Property P gets no block.
        Assert.Equal(Lines("Namespace N", "    Public Class C", vbTab & "''' <summary>", vbTab & "''' Summary of A.", vbTab & "''' </summary>",
            vbTab & "''' <param name=""x""></param>", vbTab & "''' <param name=""s""></param>", vbTab & "''' ") & Source.Substring(Source.IndexOf("        Public Sub A")).Replace(
            "        Function B", vbTab & "''' <summary>" & vbLf & vbTab & "''' Summary of B." & vbLf & vbTab & "''' </summary>" & vbLf & vbTab & "''' " & vbLf & "        Function B"), ide.Text)
        ' No assertion follows, so this step fails the test only if Open throws after the macro
        ' has run.
        ide.Host.DTE.UndoContext.Open("closed again")
    End Sub

    <Fact>
    Public Sub InsertDocCommentsTakesTheLanguagesCommentAndNeedsAType()
        ' The content is VB but the name ends in .cs, so the /// prefix asserted below follows the
        ' file name.
        Dim ide As New Ide("A.cs", Lines("Class C", "    Sub A()", "    End Sub", "End Class"))
        ide.Run("Macros.Samples.Utilities.InsertDocComments")
        Assert.Contains(vbTab & "/// <summary>" & vbLf & vbTab & "/// Summary of A.", ide.Text)
        ide = New Ide("A.vb", Lines("Sub X()", "End Sub"))
        ' Without a Class, the macro reports an error in its output instead of editing.
        Assert.Contains("[error] Didn't find a type definition", ide.Run("Macros.Samples.Utilities.InsertDocComments"))
    End Sub

    <Fact>
    Public Sub OutliningAndBeginningOfFunctionFollowTheCode()
        Dim ide As New Ide("A.vb", Source)
        ide.Run("Edit.GoTo 14")
        ide.Run("Macros.Samples.VSEditor.BeginningOfFunction")
        Assert.Equal({14, 1}, {ide.Sel.ActivePoint.Line, ide.Sel.ActivePoint.LineCharOffset})
        ide.Run("Edit.GoTo 4")
        Assert.Contains(" Collapsed 1-2,6-18 ", ide.Run("Macros.Samples.VSEditor.OneFunctionView"))
        Assert.Equal(4, ide.Sel.ActivePoint.Line)
        ide = New Ide("A.vb", Source)
        ' Each member's range runs to the line before the next member, so it takes in the blank
        ' line, and inner ranges are listed before the class and namespace that hold them.
        Assert.Contains(" Collapsed 3-6,7-12,13-15,2-16,1-17 ", ide.Run("Macros.Samples.VSEditor.OutlineCode"))
    End Sub

    <Fact>
    Public Sub ListMacroSamplesListsSamplesItemsAndTheirMacros()
        ' Line breaks in the output are normalized to LF so that the assertions can use vbLf.
        Dim out As String = New Ide("A.vb", "").Run("Macros.Samples.Utilities.ListMacroSamples").Replace(vbCrLf, vbLf)
        Assert.Contains("[List Macros] Utilities" & vbLf & "[List Macros]    SaveView" & vbLf, out)
        Assert.Contains("[List Macros]    RunToLine" & vbLf, out)
        ' CopyReferences and IsDebugging must not appear, so the listing leaves out some members
        ' of the samples.
        Assert.DoesNotContain("CopyReferences", out)
        Assert.DoesNotContain("IsDebugging", out)
    End Sub

    ''' <summary>
    ''' A minimal add-in class with the OnConnection assignment and empty QueryStatus and Exec
    ''' bodies, which the MakeAddin macro has to fill in.
    ''' </summary>
    Private Shared ReadOnly Connect As String = Lines("Imports EnvDTE", "Public Class Connect", "    Dim applicationObject As EnvDTE.DTE",
        "    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection",
        "        applicationObject = CType(application, EnvDTE.DTE)", "    End Sub", "    Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef statusOption As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus",
        "    End Sub", "    Public Sub Exec(ByVal cmdName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec",
        "    End Sub", "End Class")

    <Fact>
    Public Sub MakeAddinCopiesTheMacroProjectIntoTheAddin()
        Dim macros As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"), "MyMacros")
        Directory.CreateDirectory(macros)
        ' Only Hello and Helper.Run should become commands: Count, with its Optional Integer
        ' parameter, and the Private Hidden are left out, as the two AddNamedCommand calls
        ' asserted below show.
        File.WriteAllText(Path.Combine(macros, "Tools.vb"), Lines("Public Module Tools", "    Public Sub Hello(Optional ByVal who As String = """")", "    End Sub",
            "    Public Sub Count(Optional ByVal n As Integer = 1)", "    End Sub", "    Private Sub Hidden()", "    End Sub", "End Module"))
        File.WriteAllText(Path.Combine(macros, "Helper.vb"), Lines("Public Class Helper", "    Sub Run()", "    End Sub", "End Class"))
        Dim ide As New Ide("Connect.vb", Connect, "--macros", macros)
        ' The extra arguments answer the macro's prompts in order: yes, then the macro project
        ' name, then OK.
        Dim out As String = ide.Run("Macros.Samples.MakeAddin.MakeAddinFromMacroProj", "[Yes]", "MyMacros", "[OK]")
        Assert.Contains(": Add-in generation complete", out)
        ' GetText(Int32.MaxValue) reads to the end of the document because PosOf clamps the count
        ' to the text length; CRLF is then turned back into LF.
        Dim textOf As Func(Of String, String) = Function(name) ide.Host.DTE.Documents.First(Function(d) d.Name = name).Selection.Parent.StartPoint.CreateEditPoint().GetText(Int32.MaxValue).Replace(vbCrLf, vbLf)
        ' A module gets an instance DTE field and a class gets a shared one, each after an added
        ' Option Strict Off line.
        Assert.StartsWith("Option Strict Off" & vbLf & "Public Module Tools" & vbLf & vbTab & "public Dim DTE as EnvDTE.DTE" & vbLf & "    Public Sub Hello", textOf("Tools.vb"))
        Assert.StartsWith("Option Strict Off" & vbLf & "Public Class Helper" & vbLf & vbTab & "public shared DTE as EnvDTE.DTE", textOf("Helper.vb"))
        Dim text As String = textOf("Connect.vb")
        For Each command As String In {"Proj.Connect.Hello", "Proj.Connect.Run"}
            Assert.Contains("If cmdName = """ & command & """ Then", text)
        Next
        ' Splitting on a word and subtracting one counts its occurrences, giving one
        ' AddNamedCommand per command and a single Exec, so the command branches go into the
        ' existing Exec.
        Assert.Equal(2, text.Split({"AddNamedCommand"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(1, text.Split({"Public Sub Exec("}, StringSplitOptions.None).Length - 1)
        ' The applicationObject assignment from Connect stays, with the parameter written as
        ' Application, and an addInInstance line comes right after it.
        Assert.Contains(vbLf & "        applicationObject = CType(Application, EnvDTE.DTE)" & vbLf & "        addInInstance", text)
        Dim refs As List(Of String) = CType(ide.Host.DTE.Solution.Projects.Item("Proj").Object, VSLangProj.VSProject).References.Select(Function(r) Path.GetFileName(r.Path)).ToList()
        Assert.Contains("StandIn.dll", refs)
        Assert.Contains("System.Windows.Forms.dll", refs)
    End Sub

    <Fact>
    Public Sub MakeAddinNeedsAConnectClass()
        ' An empty A.vb has no Connect class, so the macro stops with this message.
        Dim out As String = New Ide("A.vb", "").Run("Macros.Samples.MakeAddin.MakeAddinFromMacroProj", "[OK]")
        Assert.Contains(": Could not find the proper items in the project.", out)
    End Sub
End Class
