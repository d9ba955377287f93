' Stand-in for the IDE's debugger (EnvDTE): not a debugger, only a walk through the program that a
' debuggee file describes (its stops, frames, arguments and locals), and this machine's real processes.
Imports System.IO

Namespace EnvDTE

    Public Enum dbgDebugMode
        dbgDesignMode = 1
        dbgBreakMode = 2
        dbgRunMode = 3
    End Enum

    Public Enum dbgEventReason
        dbgEventReasonNone = 1
        dbgEventReasonGo = 2
        dbgEventReasonEndProgram = 6
        dbgEventReasonStep = 8
        dbgEventReasonBreakpoint = 9
        dbgEventReasonExceptionThrown = 10
        dbgEventReasonExceptionNotHandled = 11
    End Enum

    Public Class Debugger
        Private ReadOnly m_DTE As _DTE
        Private ReadOnly m_Stops As New List(Of [Stop])
        Private ReadOnly m_Threads As New List(Of Thread)
        Private ReadOnly m_Attached As New Processes()
        Private m_Program As Program
        Private m_Process As Process
        Private m_Index As Integer = -1
        Private m_Mode As dbgDebugMode = dbgDebugMode.dbgDesignMode

        Friend Sub New(ByVal dte As _DTE)
            m_DTE = dte
        End Sub

        ''' <summary>Reads the debuggee file: program, language, thread, stop, frame, arg, local and member lines.</summary>
        Friend Sub Load(ByVal file As String)
            Dim frame As StackFrame = Nothing, local As Expression = Nothing
            For Each raw As String In IO.File.ReadAllLines(file)
                Dim f As String() = raw.Trim().Split(New Char() {" "c, vbTab(0)}, 4, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 OrElse f(0).StartsWith("'") Then Continue For
                Select Case f(0)
                    Case "program"
                        m_Program = New Program(f(1), m_Threads)
                        m_Process = New Process(Me, CInt(f(2)), f(1))
                    Case "language"
                        Languages.Add(New Language() With {.Name = raw.Trim().Substring(9).Trim()})
                    Case "thread"
                        m_Threads.Add(New Thread(Me, CInt(f(1)), If(f.Length > 2, raw.Trim().Split(New Char() {" "c}, 3)(2), "")))
                    Case "stop"
                        m_Stops.Add(New [Stop]() With {.FunctionName = f(1), .Line = CInt(f(2))})
                    Case "frame"
                        frame = New StackFrame() With {.[Module] = f(1), .FunctionName = f(2)}
                        m_Stops.Last().Frames.Add(frame)
                    Case "arg", "local", "member"
                        Dim e As New Expression() With {.Type = f(1), .Name = f(2), .Value = If(f.Length > 3, f(3), ""), .IsValidValue = True}
                        If f(0) = "arg" Then frame.Arguments.Add(e)
                        If f(0) = "local" Then m_Stops.Last().Locals.Add(e) : local = e
                        If f(0) = "member" Then local.DataMembers.Add(e)
                End Select
            Next
        End Sub

        Public ReadOnly Property Breakpoints As New Breakpoints()
        Public ReadOnly Property Languages As New Languages()
        Public ReadOnly Property BreakpointLastHit As Breakpoint
        Public ReadOnly Property AllBreakpointsLastHit As New Breakpoints()
        Public ReadOnly Property LastBreakReason As dbgEventReason = dbgEventReason.dbgEventReasonNone

        Public ReadOnly Property CurrentMode() As dbgDebugMode
            Get
                Return m_Mode
            End Get
        End Property

        Public ReadOnly Property CurrentProgram() As Program
            Get
                Return If(m_Index >= 0, m_Program, Nothing)
            End Get
        End Property

        Public ReadOnly Property CurrentProcess() As Process
            Get
                Return If(m_Index >= 0, m_Process, m_Attached.LastOrDefault())
            End Get
        End Property

        Public ReadOnly Property DebuggedProcesses() As Processes
            Get
                Dim all As New Processes()
                If m_Index >= 0 Then all.Add(m_Process)
                all.AddRange(m_Attached)
                Return all
            End Get
        End Property

        ''' <summary>This machine's processes; Name is the executable's path.</summary>
        Public ReadOnly Property LocalProcesses() As Processes
            Get
                Dim all As New Processes()
                For Each p As Diagnostics.Process In Diagnostics.Process.GetProcesses()
                    ' A process that has exited has no name left, and is left out.
                    Dim exe As String = Nothing
                    Try
                        exe = p.ProcessName
                        exe = p.MainModule.FileName
                    Catch
                    End Try
                    If exe IsNot Nothing Then all.Add(New Process(Me, p.Id, exe))
                Next
                Return all
            End Get
        End Property

        Friend ReadOnly Property CurrentStop() As [Stop]
            Get
                Return If(m_Index >= 0 AndAlso m_Mode = dbgDebugMode.dbgBreakMode, m_Stops(m_Index), Nothing)
            End Get
        End Property

        ''' <summary>Runs on from stop to stop until one that the test stops at; past the last stop the program ends.</summary>
        Private Sub Run(ByVal stopHere As Func(Of [Stop], dbgEventReason))
            If m_Program Is Nothing Then Throw New InvalidOperationException("No program to debug: start the host with --debuggee")
            m_Mode = dbgDebugMode.dbgRunMode
            m_Index += 1
            While m_Index < m_Stops.Count
                Dim reason As dbgEventReason = stopHere(m_Stops(m_Index))
                If reason <> dbgEventReason.dbgEventReasonNone Then
                    m_Mode = dbgDebugMode.dbgBreakMode
                    _LastBreakReason = reason
                    Return
                End If
                m_Index += 1
            End While
            m_Index = -1
            m_Mode = If(m_Attached.Count > 0, dbgDebugMode.dbgRunMode, dbgDebugMode.dbgDesignMode)
        End Sub

        Private Function AtBreakpoint(ByVal s As [Stop]) As dbgEventReason
            Dim hit As List(Of Breakpoint) = Breakpoints.Where(Function(b) String.Equals(b.Name, s.FunctionName, StringComparison.OrdinalIgnoreCase) AndAlso b.Enabled AndAlso b.Bound.Enabled).Select(Function(b) b.Bound).ToList()
            If hit.Count = 0 Then Return dbgEventReason.dbgEventReasonNone
            _BreakpointLastHit = hit(0)
            AllBreakpointsLastHit.Clear()
            AllBreakpointsLastHit.AddRange(hit)
            Return dbgEventReason.dbgEventReasonBreakpoint
        End Function

        ''' <summary>
        ''' WaitForBreakOrEnd is ignored here: the walk reaches the next break or the end before Go
        ''' returns, while the IDE's Go(False) returns at once.
        ''' </summary>
        Public Sub Go(Optional ByVal WaitForBreakOrEnd As Boolean = True)
            Run(AddressOf AtBreakpoint)
        End Sub

        ''' <summary>
        ''' Moves to the next stop listed in the debuggee file, however many lines away it is,
        ''' whereas the IDE steps one source line.
        ''' </summary>
        Public Sub StepOver(Optional ByVal WaitForBreakOrEnd As Boolean = True)
            Run(Function(s) dbgEventReason.dbgEventReasonStep)
        End Sub

        Public Sub RunToCursor(Optional ByVal WaitForBreakOrEnd As Boolean = True)
            ' Only the caret's line number is compared with each stop's line, whatever document is
            ' active and whatever function the stop is in.
            Dim line As Integer = m_DTE.ActiveDocument.Selection.ActivePoint.Line
            Run(Function(s) If(AtBreakpoint(s) <> dbgEventReason.dbgEventReasonNone, dbgEventReason.dbgEventReasonBreakpoint, If(s.Line = line, dbgEventReason.dbgEventReasonStep, dbgEventReason.dbgEventReasonNone)))
        End Sub

        Friend Sub Attach(ByVal p As Process)
            m_Attached.Add(p)
            If m_Mode = dbgDebugMode.dbgDesignMode Then m_Mode = dbgDebugMode.dbgRunMode
        End Sub

        Public Sub DetachAll()
            m_Attached.Clear()
            m_Index = -1
            m_Mode = dbgDebugMode.dbgDesignMode
        End Sub

        ''' <summary>A local of the current stop, with its data members; invalid when unknown or not in break mode.</summary>
        Public Function GetExpression(ByVal ExpressionText As String, Optional ByVal UseAutoExpandRules As Boolean = False, Optional ByVal Timeout As Integer = -1) As Expression
            ' Only a local of the current stop is looked up, by its name; the IDE evaluates any
            ' expression in the current frame. UseAutoExpandRules and Timeout are ignored here.
            Dim found As Expression = If(CurrentStop Is Nothing, Nothing, CurrentStop.Locals.FirstOrDefault(Function(e) String.Equals(e.Name, ExpressionText, StringComparison.OrdinalIgnoreCase)))
            Return If(found, New Expression() With {.Name = ExpressionText, .Value = "error: '" & ExpressionText & "' is not declared", .IsValidValue = False})
        End Function
    End Class

    Friend Class [Stop]
        Friend FunctionName As String
        Friend Line As Integer
        Friend ReadOnly Frames As New List(Of StackFrame)
        Friend ReadOnly Locals As New List(Of Expression)
    End Class

    Public Class Program
        Friend Sub New(ByVal name As String, ByVal threads As List(Of Thread))
            Me.Name = name
            Me.Threads = threads
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Threads As List(Of Thread)
    End Class

    Public Class Thread
        Private ReadOnly m_Debugger As Debugger

        Friend Sub New(ByVal debugger As Debugger, ByVal id As Integer, ByVal name As String)
            m_Debugger = debugger
            Me.ID = id
            Me.Name = name
        End Sub

        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String

        ''' <summary>The first thread runs the stops: its stack is the current stop's frames.</summary>
        Public ReadOnly Property StackFrames() As List(Of StackFrame)
            Get
                Dim s As [Stop] = m_Debugger.CurrentStop
                ' Every thread but the first has an empty stack here, while in the IDE each thread
                ' in break mode has its own frames.
                Return If(s Is Nothing OrElse m_Debugger.CurrentProgram.Threads(0) IsNot Me, New List(Of StackFrame), s.Frames)
            End Get
        End Property
    End Class

    Public Class StackFrame
        Public Property [Module] As String
        Public Property FunctionName As String
        Public ReadOnly Property Arguments As New List(Of Expression)
    End Class

    Public Class Expression
        Public Property Name As String
        Public Property Type As String
        Public Property Value As String
        Public Property IsValidValue As Boolean
        Public ReadOnly Property DataMembers As New Expressions()
    End Class

    Public Class Expressions
        Inherits List(Of Expression)

        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Expression
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

    Public Class Language
        Public Property Name As String
    End Class

    Public Class Languages
        Inherits List(Of Language)
    End Class

    Public Class Breakpoint
        Friend Bound As Breakpoint

        Public Property Name As String
        Public Property Tag As String = ""
        Public Property Enabled As Boolean = True
        ''' <summary>A bound breakpoint's parent is the breakpoint that was set.</summary>
        Public Property Parent As Breakpoint
    End Class

    ''' <summary>
    ''' This class, like Languages and Processes, inherits List's Integer indexer, so Item(1) is the
    ''' second breakpoint, while the IDE's collections count from 1.
    ''' </summary>
    Public Class Breakpoints
        Inherits List(Of Breakpoint)

        ''' <summary>Sets a breakpoint on a function; it binds to that function's stops.</summary>
        Public Overloads Function Add(Optional ByVal [Function] As String = "") As Breakpoints
            ' Only a function name is taken here, matched to stops by name ignoring case; the
            ' IDE's Add also takes a file, line, column and condition.
            Dim bp As New Breakpoint() With {.Name = [Function]}
            bp.Bound = New Breakpoint() With {.Name = [Function], .Parent = bp}
            MyBase.Add(bp)
            Return New Breakpoints() From {bp}
        End Function
    End Class

    Public Class Process
        Private ReadOnly m_Debugger As Debugger

        Friend Sub New(ByVal debugger As Debugger, ByVal id As Integer, ByVal name As String)
            m_Debugger = debugger
            ProcessID = id
            Me.Name = name
        End Sub

        Public ReadOnly Property ProcessID As Integer
        Public ReadOnly Property Name As String

        ''' <summary>
        ''' Only records the process as debugged; nothing attaches to the real process, as the IDE's
        ''' Attach does.
        ''' </summary>
        Public Sub Attach()
            m_Debugger.Attach(Me)
        End Sub
    End Class

    Public Class Processes
        Inherits List(Of Process)
    End Class

End Namespace
