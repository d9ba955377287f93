' The host example: does the macro host's part for src/ on the stand-in IDE, and no more.
Imports System.IO
Imports System.Reflection

Public Class Host
    Private ReadOnly m_Startup As New Samples._Startup()
    Public ReadOnly DTE As EnvDTE._DTE

    ''' <summary>[--debuggee FILE] [--macros FOLDER]... SOLUTION_FOLDER [FILE...]</summary>
    Public Sub New(ByVal args As String())
        ' Each --debuggee or --macros consumes the argument after it. Every other argument is
        ' collected in order: the first is the solution folder and the rest are files to open. So
        ' folders(0) throws when no folder is given.
        Dim debuggee As String = Nothing, folders As New List(Of String), macros As New EnvDTE.Solution()
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--debuggee" Then
                i += 1 : debuggee = args(i)
            ElseIf args(i) = "--macros" Then
                i += 1 : macros.Projects.Add(New EnvDTE.Project(macros, args(i), True))
            Else
                folders.Add(args(i))
            End If
        Next
        ' The src/ project, named Samples, is added after any --macros projects.
        macros.Projects.Add(New EnvDTE.Project(macros, SourceFolder(), True, "Samples"))
        ' Each macro project has the references that Samples.dll has.
        For Each project As EnvDTE.Project In macros.Projects
            ' Every macro project gets the file of each assembly that Samples.dll references,
            ' loaded here only to learn its location.
            For Each name As AssemblyName In GetType(Samples._Startup).Assembly.GetReferencedAssemblies()
                project.References.Add(Assembly.Load(name).Location)
            Next
        Next
        ' Only the main IDE loads the debuggee; the second _DTE, built over the macro solution,
        ' becomes its MacrosIDE.
        DTE = New EnvDTE._DTE(New EnvDTE.Solution(folders(0)), New EnvDTE._DTE(macros), debuggee)
        ' Files open in the order given, so the last one is the active document at startup.
        For Each file As String In folders.Skip(1)
            DTE.ExecuteCommand("File.OpenFile", file)
        Next
        m_Startup.SetSite(New Microsoft.Vsa.IVsaSite(DTE))
        m_Startup.SetTitle(DTE.MainWindow.Caption)
        m_Startup.SetHandle(DTE.MainWindow.HWnd)
        m_Startup.PushVBHostIntoLibrary()
        m_Startup.Startup()
    End Sub

    ''' <summary>src/, the folder above this program that holds Samples.vbproj.</summary>
    Private Shared Function SourceFolder() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the program's folder until one holds src\Samples.vbproj. TrimEnd drops the
        ' trailing separator, so each GetDirectoryName call goes up a folder instead of returning
        ' the same one.
        While Not File.Exists(Path.Combine(d, "src", "Samples.vbproj"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(d, "src")
    End Function

    ''' <summary>Runs one Command Window line on a thread of its own, then prints the status line.</summary>
    Public Sub Run(ByVal line As String)
        ' Each line gets its own STA thread. Join makes lines run strictly one after another, so
        ' the status line printed afterwards shows that line's effect.
        Dim t As New Threading.Thread(Sub() Execute(line))
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        Console.WriteLine(DTE.StatusLine)
    End Sub

    ''' <summary>Macros.Samples.Module.Macro [arg] runs that macro; any other line is an IDE command.</summary>
    Public Sub Execute(ByVal line As String)
        ' The line splits at its first space only: "Edit.Goto 12" gives the name "Edit.Goto" and
        ' the argument "12".
        Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
        Dim arg As String = If(words.Length > 1, words(1).Trim(), Nothing)
        Try
            If words(0).StartsWith("Macros.Samples.") Then
                ' "Macros.Samples.Module1.Macro1" gives names(2) "Module1" and names(3) "Macro1".
                ' The type and its public Shared method are found ignoring case; an unknown type
                ' or too few parts throws into the last Catch.
                Dim names As String() = words(0).Split("."c)
                Dim macro As MethodInfo = GetType(Samples._Startup).Assembly.GetType("Samples." & names(2), True, True).GetMethod(names(3), BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                If macro Is Nothing Then Throw New MissingMethodException("No macro " & words(0))
                ' Every parameter receives the same argument string, or its own default value when
                ' the line has none.
                macro.Invoke(Nothing, macro.GetParameters().Select(Function(p) If(arg, p.DefaultValue)).ToArray())
            Else
                DTE.ExecuteCommand(words(0), If(arg, ""))
            End If
        Catch ex As TargetInvocationException When TypeOf ex.InnerException IsNot Threading.ThreadAbortException
            ' Invoke wraps an exception thrown inside the macro, so the inner message is the one
            ' that tells what went wrong.
            Console.WriteLine("[error] " & ex.InnerException.Message)
        Catch ex As Threading.ThreadAbortException
            ' ResetAbort keeps the abort from being raised again at the end of this Catch, so the
            ' thread ends normally.
            Threading.Thread.ResetAbort()
            Console.WriteLine("[stopped] " & line)
        Catch ex As Exception
            Console.WriteLine("[error] " & ex.Message)
        End Try
    End Sub

    Public Sub Shutdown()
        m_Startup.Shutdown()
    End Sub
End Class

Module Program
    Sub Main(ByVal args As String())
        ' Prints the starting status, runs each non-blank input line until standard input ends,
        ' then shuts _Startup down.
        Dim host As New Host(args)
        Console.WriteLine(host.DTE.StatusLine)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            If line.Trim() <> "" Then host.Run(line)
            line = Console.ReadLine()
        End While
        host.Shutdown()
    End Sub
End Module
