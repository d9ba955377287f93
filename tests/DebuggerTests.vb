Imports System.IO
Imports Xunit

Public Class DebuggerTests
    ''' <summary>
    ''' The document's text is the lines "1" to "10" joined by line feeds, and the --debuggee
    ''' argument hands the host a file next to the test binaries.
    ''' </summary>
    Private Shared Function Debugging() As Ide
        Dim ide As New Ide("Hello.vb", String.Join(vbLf, Enumerable.Range(1, 10)), "--debuggee", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Hello.debuggee"))
        ide.Host.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Visible = False
        Return ide
    End Function

    <Fact>
    Public Sub BreakpointsAreTaggedHitAndListed()
        Dim ide As Ide = Debugging()
        ' Both reports are checked before any breakpoint exists, so each shows its empty case.
        Assert.Contains("[Debugger] No breakpoints are set", ide.Run("Macros.Samples.VSDebugger.ListAllBreakpoints"))
        Assert.Contains("[Debugger] No breakpoint was hit", ide.Run("Macros.Samples.VSDebugger.BreakpointLastHit"))
        ide.Run("Macros.Samples.VSDebugger.AddBreakpointToMain")
        ' This adds a second breakpoint on Twice through the command instead of the macro. It is
        ' reported as untagged below, while the one on main is reported as tagged.
        ide.Run("Debug.BreakAtFunction Twice")
        ' Breakpoints are listed in the order they were added, main before Twice. CRLF is folded
        ' to LF so the check works on either line ending.
        Assert.Contains("[Debugger] main" & vbLf & "[Debugger] Twice", ide.Run("Macros.Samples.VSDebugger.ListAllBreakpoints").Replace(vbCrLf, vbLf))
        ' Each RunToNextBreakpoint ends with a message box, dismissed here by "[OK]"; the first
        ' run stops at main.
        Assert.Contains(": Hit tagged breakpoint", ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]"))
        Assert.Contains("[Debugger] main", ide.Run("Macros.Samples.VSDebugger.BreakpointLastHit"))
        Assert.Contains(": Hit untagged breakpoint", ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]"))
        Assert.Contains("[Debugger] Twice", ide.Run("Macros.Samples.VSDebugger.ListBreakpointsLastHit"))
        ' The third run finds no further breakpoint and reports that the program ended.
        Assert.Contains(": Program ended", ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]"))
        ' One more run after the end starts the program again, and the assertion expects the
        ' untagged breakpoint to be reported.
        Assert.Contains(": Hit untagged breakpoint", ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]"))
    End Sub

    <Fact>
    Public Sub SteppingEndsInDesignModeAndRunsToTheLine()
        Dim ide As Ide = Debugging()
        ' StepOverAll keeps stepping until the program is gone, so the debugger is back in design
        ' mode.
        ide.Run("Macros.Samples.VSDebugger.StepOverAll")
        Assert.Equal(EnvDTE.dbgDebugMode.dbgDesignMode, ide.Host.DTE.Debugger.CurrentMode)
        ide.Run("Macros.Samples.VSDebugger.RunToLine 8")
        Assert.Equal(8, ide.Sel.ActivePoint.Line)
        Assert.Contains("[Command Window] n = 21", ide.Run("Macros.Samples.VSDebugger.DumpExpression n"))
        ' Without an argument, RunToLine takes the caret line, which this GoTo sets to 5.
        ide.Run("Edit.GoTo 5")
        ide.Run("Macros.Samples.VSDebugger.RunToLine")
        Assert.Contains("[Command Window] Name = ""world""", ide.Run("Macros.Samples.VSDebugger.DumpExpression Name"))
        ' Running to the line where the program already stands lets it go on to its end.
        ide.Run("Macros.Samples.VSDebugger.RunToLine")
        Assert.Equal(EnvDTE.dbgDebugMode.dbgDesignMode, ide.Host.DTE.Debugger.CurrentMode)
    End Sub

    <Fact>
    Public Sub DumpStacksShowsEachThreadsFrames()
        Dim ide As Ide = Debugging()
        ' With nothing being debugged, DumpStacks prints only this message.
        Assert.Contains("[Command Window] No program is currently being debugged.", ide.Run("Macros.Samples.VSDebugger.DumpStacks"))
        ide.Run("Macros.Samples.VSDebugger.RunToLine 8")
        ' One tab indents a thread and two tabs indent its frames, innermost first. The finalizer
        ' thread lists no frames and is followed directly by the status line that Ide.Run appends.
        Assert.Contains(Lines("[Command Window] Current Program: Hello.exe", "[Command Window] " & vbTab & "Thread ( 1 ) Main Thread",
            "[Command Window] " & vbTab & vbTab & "Hello.exe: Twice(Integer n=21)", "[Command Window] " & vbTab & vbTab & "Hello.exe: Main()",
            "[Command Window] " & vbTab & "Thread ( 2 ) Finalizer") & "[status]", ide.Run("Macros.Samples.VSDebugger.DumpStacks").Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub DumpExpressionShowsAValueWithItsMembers()
        Dim ide As Ide = Debugging()
        ' Before the program runs, the expression cannot be evaluated.
        Assert.Contains("[Command Window] origin = Invalid value", ide.Run("Macros.Samples.VSDebugger.DumpExpression origin"))
        ide.Run("Macros.Samples.VSDebugger.RunToLine 4")
        Assert.Contains(Lines("[Command Window] origin = {X=0 Y=0}", "[Command Window] " & vbTab & "X = 0", "[Command Window] " & vbTab & "Y = 0"),
            ide.Run("Macros.Samples.VSDebugger.DumpExpression origin").Replace(vbCrLf, vbLf))
        ' A name with no variable behind it still gives "Invalid value" while in break mode.
        Assert.Contains("[Command Window] nothing = Invalid value", ide.Run("Macros.Samples.VSDebugger.DumpExpression nothing"))
    End Sub

    <Fact>
    Public Sub DebuggerStateIsReported()
        Dim ide As Ide = Debugging()
        ' The four design-mode reports are joined, so each check only needs its text to appear
        ' somewhere.
        Dim out As String = ide.Run("Macros.Samples.VSDebugger.DebuggerMode") & ide.Run("Macros.Samples.VSDebugger.ShowCurrentProcess") &
            ide.Run("Macros.Samples.VSDebugger.LastBreakReason") & ide.Run("Macros.Samples.VSDebugger.ListDebuggedProcesses")
        Assert.Contains("[Debugger] Design Mode", out)
        Assert.Contains("[Debugger] No process is being debugged", out)
        Assert.Contains("[Debugger] No reason", out)
        Assert.Contains("[Debugger] No processes are being debugged.", out)
        ' IsDebugging is called directly, without going through the host, and it agrees with the
        ' mode the macros reported.
        Assert.False(Samples.VSDebugger.IsDebugging())
        ide.Run("Macros.Samples.VSDebugger.RunToLine 4")
        out = ide.Run("Macros.Samples.VSDebugger.DebuggerMode") & ide.Run("Macros.Samples.VSDebugger.ShowCurrentProcess") &
            ide.Run("Macros.Samples.VSDebugger.ListDebuggedProcesses") & ide.Run("Macros.Samples.VSDebugger.SupportedLanguages")
        Assert.Contains("[Debugger] Break Mode", out)
        Assert.Contains("[Debugger]  4242: Hello.exe", out)
        Assert.Contains("[Debugger] Process: [ 4242] Hello.exe", out)
        Assert.Contains(Lines("[Debugger] Debugger supports the following languages:", "[Debugger] Basic", "[Debugger] C#"), out.Replace(vbCrLf, vbLf))
        Assert.True(Samples.VSDebugger.IsDebugging())
        ide.Run("Macros.Samples.VSDebugger.AddBreakpointToMain")
        ' The second run stops at the breakpoint on main, so the break reason becomes a breakpoint
        ' hit.
        ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]")
        ide.Run("Macros.Samples.VSDebugger.RunToNextBreakpoint", "[OK]")
        Assert.Contains("[Debugger] Breakpoint hit", ide.Run("Macros.Samples.VSDebugger.LastBreakReason"))
    End Sub

    <Fact>
    Public Sub AttachToCalcAttachesTheRunningOneAndDetachAllLetsGo()
        Dim ide As Ide = Debugging()
        ' With no process of that name running, the macro shows a message instead of attaching.
        Assert.Contains(": calc.exe is not running", ide.Run("Macros.Samples.VSDebugger.AttachToCalc", "[OK]"))
        Dim calc As String = Path.Combine(ide.Folder, "calc.exe")
        ' A copy of sleep under the name calc.exe gives a running process with that name; its
        ' argument keeps it alive for 30 seconds.
        File.Copy("/bin/sleep", calc)
        Using p As Diagnostics.Process = Diagnostics.Process.Start(calc, "30")
            ide.Run("Macros.Samples.VSDebugger.AttachToCalc")
            Assert.Equal(EnvDTE.dbgDebugMode.dbgRunMode, ide.Host.DTE.Debugger.CurrentMode)
            ' Str puts a leading space before a positive number, which matches the "[ id]" format
            ' of the listing.
            Assert.Contains("[Debugger] Process: [" & Str(p.Id) & "] " & calc, ide.Run("Macros.Samples.VSDebugger.ListDebuggedProcesses"))
            ide.Run("Macros.Samples.VSDebugger.DetachAll")
            Assert.Empty(ide.Host.DTE.Debugger.DebuggedProcesses)
            Assert.Equal(EnvDTE.dbgDebugMode.dbgDesignMode, ide.Host.DTE.Debugger.CurrentMode)
            ' The process is killed so that sleep does not outlive the test; Using then releases
            ' the handle.
            p.Kill()
        End Using
    End Sub
End Class
