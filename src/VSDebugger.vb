' Macros that drive the Visual Studio debugger through the EnvDTE automation object DTE, each
' public sub being a standalone command. Some subs control execution by stepping, running, running
' to the cursor, attaching and detaching. Others report threads, stacks, breakpoints, modes,
' processes and expressions to the command window or to a "Debugger" pane obtained from
' Utilities.GetOutputWindowPane. AddBreakpointToMain and RunToNextBreakpoint share a convention:
' breakpoints tagged "SetByMacro" by the first are recognised and disabled by the second.
Imports Microsoft.Vsa
Imports EnvDTE
Imports System
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Public Module VSDebugger
    ''' <summary>
    ''' The first StepOver runs unconditionally so that a call made in design mode still takes a
    ''' step; the loop then keeps stepping until the debugger is back in design mode, so it ends
    ''' only when the debugging session ends.
    ''' </summary>
    Public Sub StepOverAll()
        DTE.Debugger.StepOver()
        While Not DTE.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgDesignMode
            DTE.Debugger.StepOver()
        End While
    End Sub

    ''' <summary>
    ''' Writes every thread of the current program and each of its stack frames, with argument
    ''' types, names and values, to the command window.
    ''' </summary>
    Public Sub DumpStacks()
        With DTE.Debugger
            Dim cw As EnvDTE.CommandWindow = _
                CType(DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow).Object, _
                      EnvDTE.CommandWindow)

            If .CurrentProgram Is Nothing Then
                cw.OutputString("No program is currently being debugged." + vbCrLf)
            Else
                cw.OutputString("Current Program: " + .CurrentProgram.Name + vbCrLf)

                Dim program As EnvDTE.Program = .CurrentProgram
                Dim thread As EnvDTE.Thread
                For Each thread In program.Threads
                    ' Str pads a non-negative ID with a leading space, so thread 5 prints as
                    ' "Thread ( 5 ) " followed by its name.
                    cw.OutputString(vbTab + "Thread (" + Str(thread.ID) + " ) " + thread.Name + vbCrLf)

                    Dim stackFrame As EnvDTE.StackFrame
                    For Each stackFrame In thread.StackFrames
                        ' InStrRev gives the position of the last backslash, or 0 when there is
                        ' none. For "C:\bin\app.exe" bslPos is 7, and Right keeps 14 - 7 = 7
                        ' characters, giving "app.exe".
                        Dim bslPos As Integer = InStrRev(stackFrame.Module, "\")
                        Dim [module] As String

                        If bslPos > 0 Then
                            [module] = Right(stackFrame.Module, Len(stackFrame.Module) - bslPos)
                        Else
                            [module] = stackFrame.Module
                        End If

                        Dim functionName As String = stackFrame.FunctionName
                        Dim arguments As String = ""

                        ' The counter puts ", " only between arguments, so two arguments become
                        ' "Int32 a=1, Int32 b=2" with no leading or trailing separator.
                        Dim count = 0
                        Dim expression As EnvDTE.Expression
                        For Each expression In stackFrame.Arguments
                            If count > 0 Then
                                arguments = arguments + ", "
                            End If

                            arguments = arguments + expression.Type + " " + expression.Name + "=" + expression.Value

                            count = count + 1
                        Next

                        cw.OutputString(vbTab + vbTab + [module] + ": " + functionName + "(" + arguments + ")" + vbCrLf)
                    Next
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adding a breakpoint by function name can create several breakpoints, one per match, so every
    ''' breakpoint in the returned collection is tagged. RunToNextBreakpoint later reads that tag
    ''' through the hit breakpoint's Parent.
    ''' </summary>
    Public Sub AddBreakpointToMain()
        Dim breakpoint As EnvDTE.Breakpoint
        Dim newBP As EnvDTE.Breakpoints = _
            DTE.Debugger.Breakpoints.Add("main")
        For Each breakpoint In newBP
            breakpoint.Tag = "SetByMacro"
        Next
    End Sub

    Public Sub RunToNextBreakpoint()
        Dim bp As EnvDTE.Breakpoint
        ' Run the application. The second argument instructs the command 
        ' not to return until execution breaks.
        DTE.Debugger.Go(True)
        ' Determine if we exited the app (DebugMode is design mode) or 
        ' if we hit a breakpoint (DebugMode is break mode).
        If (DTE.Debugger.CurrentMode = _
            EnvDTE.dbgDebugMode.dbgBreakMode) Then
            ' Get the breakpoint object from the last one hit.
            bp = DTE.Debugger.BreakpointLastHit
            ' The tag is read from the parent breakpoint, while only the bound breakpoint that was
            ' hit is disabled below. A break for an exception or a manual break has no breakpoint.
            If bp Is Nothing Then
                ' BreakpointLastHit is Nothing here even though the mode is break mode, as happens
                ' for a manual or exception break.
                MsgBox("No breakpoint was hit")
            ElseIf bp.Parent.Tag = "SetByMacro" Then
                MsgBox("Hit tagged breakpoint")
                ' Turn off the breakpoint so it won't be hit the next 
                ' time.
                bp.Enabled = False
            Else
                MsgBox("Hit untagged breakpoint")
            End If
        Else
            MsgBox("Program ended")
        End If
    End Sub

    Public Sub ListBreakpointsLastHit()
        Dim bp As EnvDTE.Breakpoint
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        Dim bps As EnvDTE.Breakpoints = _
            DTE.Debugger.AllBreakpointsLastHit
        ' Nothing compared with an Integer converts to 0, so this test means at least one
        ' breakpoint was hit.
        If bps.Count > Nothing Then
            For Each bp In _
                DTE.Debugger.AllBreakpointsLastHit
                w.OutputString(bp.Name)
            Next
        Else
            w.OutputString("No breakpoints were hit")
        End If
    End Sub

    Public Sub BreakpointLastHit()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        If Not (DTE.Debugger.BreakpointLastHit Is Nothing) Then
            w.OutputString(DTE.Debugger.BreakpointLastHit.Name + vbCrLf)
        Else
            w.OutputString("No breakpoint was hit" + vbCrLf)
        End If
    End Sub

    Public Sub ListAllBreakpoints()
        Dim bp As EnvDTE.Breakpoint
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        Dim bps As EnvDTE.Breakpoints = _
            DTE.Debugger.Breakpoints
        ' As above, Count > Nothing means Count > 0; when there are no breakpoints, a message is
        ' written instead.
        If bps.Count > Nothing Then
            For Each bp In bps
                w.OutputString(bp.Name + vbCrLf)
            Next
        Else
            w.OutputString("No breakpoints are set" + vbCrLf)
        End If
    End Sub

    Public Sub DebuggerMode()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        Dim debugMode As EnvDTE.dbgDebugMode
        debugMode = DTE.Debugger.CurrentMode
        ' The three cases cover every dbgDebugMode value, so exactly one line is written.
        Select Case debugMode
            Case dbgDebugMode.dbgBreakMode
                w.OutputString("Break Mode" + vbCrLf)
            Case dbgDebugMode.dbgDesignMode
                w.OutputString("Design Mode" + vbCrLf)
            Case dbgDebugMode.dbgRunMode
                w.OutputString("Run Mode" + vbCrLf)
        End Select
    End Sub

    Public Sub ShowCurrentProcess()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        Dim p As EnvDTE.Process = DTE.Debugger.CurrentProcess
        If p Is Nothing Then
            w.OutputString("No process is being debugged")
        Else
            ' The empty string forces string concatenation, and Str adds a leading space before a
            ' non-negative ID.
            w.OutputString("" + Str(p.ProcessID) + ": " + p.Name + vbCrLf)
        End If
    End Sub

    Public Sub LastBreakReason()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        ' Only four break reasons are reported; any other reason, such as a step or a user break,
        ' writes nothing.
        Select Case DTE.Debugger.LastBreakReason
            Case dbgEventReason.dbgEventReasonBreakpoint
                w.OutputString("Breakpoint hit" + vbCrLf)
            Case dbgEventReason.dbgEventReasonNone
                w.OutputString("No reason" + vbCrLf)
            Case dbgEventReason.dbgEventReasonExceptionNotHandled
                w.OutputString("Exception not handled by the debuggee" + vbCrLf)
            Case dbgEventReason.dbgEventReasonExceptionThrown
                w.OutputString("Exception thrown" + vbCrLf)
        End Select
    End Sub

    Sub AttachToCalc()
        Dim found As Boolean = False
        Dim p As EnvDTE.Process
        For Each p In DTE.Debugger.LocalProcesses
            ' p.Name holds a full path, so only its last 8 characters are compared;
            ' "C:\Windows\system32\calc.exe" matches. Exit For means only the first matching
            ' process is attached.
            If Right(p.Name, 8) = "calc.exe" Then
                p.Attach()
                found = True
                Exit For
            End If
        Next p
        If Not found Then
            MsgBox("calc.exe is not running")
        End If
    End Sub

    Public Sub ListDebuggedProcesses()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        Dim debuggedProcesses As EnvDTE.Processes = DTE.Debugger.DebuggedProcesses
        Dim p As EnvDTE.Process
        ' Nothing converts to 0, so this branch runs when no process is attached.
        If debuggedProcesses.Count = Nothing Then
            w.OutputString("No processes are being debugged." + vbCrLf)
        Else
            For Each p In debuggedProcesses
                w.OutputString("Process: [" + Str(p.ProcessID) + "] " + p.Name + vbCrLf)
            Next
        End If
    End Sub

    Public Sub SupportedLanguages()
        Dim w As EnvDTE.OutputWindowPane = _
            Utilities.GetOutputWindowPane("Debugger", True)
        w.OutputString("Debugger supports the following languages:" + vbCrLf)
        Dim l As EnvDTE.Language
        For Each l In DTE.Debugger.Languages
            w.OutputString(l.Name + vbCrLf)
        Next
    End Sub

    Public Sub DetachAll()
        ' Any error raised by DetachAll jumps to the handler. The Exit Sub below keeps the success
        ' path from falling into the message.
        On Error GoTo DetachAllError
        DTE.Debugger.DetachAll()
        Exit Sub
DetachAllError:
        MsgBox("Could not detach from all processes.")
    End Sub

    Public Sub RunToLine(Optional ByVal line As String = "-1")
        If Not Val(line) = -1 Then
            With DTE.ActiveDocument.Selection
                .GotoLine(Val(line))

                'With the insertion point in the active document,
                ' have the debugger run to that point in the document
                ' or block until the application breaks
                DTE.Debugger.RunToCursor(True)
            End With
        Else
            'No need to perform the GOTO, just run the document
            DTE.Debugger.RunToCursor(True)
        End If
    End Sub

    ''' <summary>
    ''' Evaluates ExpStr in the debugger and writes its value plus each direct data member to the
    ''' command window; nested members are not expanded.
    ''' </summary>
    Public Sub DumpExpression(Optional ByVal ExpStr As String = "")
        Dim ExpObj As EnvDTE.Expression
        Dim i As Integer
        Dim cw As EnvDTE.CommandWindow = _
            CType(DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow).Object, _
                EnvDTE.CommandWindow)

        ExpObj = DTE.Debugger.GetExpression(ExpStr, True, -1)
        If (ExpObj.IsValidValue) Then
            cw.OutputString(ExpStr + " = " + ExpObj.Value + vbCrLf)
            ' DataMembers is indexed from 1 up to Count, so an expression with no members prints
            ' only its own value.
            For i = 1 To ExpObj.DataMembers.Count
                cw.OutputString(vbTab + ExpObj.DataMembers.Item(i).Name + " = " _
                    + ExpObj.DataMembers.Item(i).Value + vbCrLf)
            Next
        Else
            cw.OutputString(ExpStr + " = Invalid value")
        End If
    End Sub

    ''' <summary>
    ''' Returns True in run or break mode. When the debugger object is Nothing, a message is shown
    ''' and the function exits with the Boolean default, False.
    ''' </summary>
    Function IsDebugging() As Boolean
        Dim dbg As EnvDTE.Debugger

        dbg = DTE.Debugger
        If dbg Is Nothing Then
            MsgBox("Debugger doesn't exist! Fatal error.")
            Exit Function
        Else
            ' Return true if we are debugging (either running
            '  or already in break mode)
            IsDebugging = _
                dbg.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode
        End If
    End Function

End Module
