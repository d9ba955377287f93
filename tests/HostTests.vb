Imports System.IO
Imports Xunit
Imports Microsoft.VisualBasic.CompilerServices

Public Class HostTests
    <Fact>
    Public Sub StartupWiresTheSiteAndShutdownClearsIt()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        Dim dte As EnvDTE._DTE = ide.Host.DTE
        ' Startup hands the same DTE to the Samples application objects and gives VBHost the main
        ' window's caption and handle.
        Assert.Same(dte, Samples._ApplicationObjects.DTE)
        Assert.Equal(dte.MainWindow.Caption, HostServices.VBHost.GetWindowTitle())
        Assert.Equal(New IntPtr(dte.MainWindow.HWnd), HostServices.VBHost.GetParentWindow().Handle)
        ' Every shared property whose name ends in "Events" is checked; ten are expected, each set
        ' after startup.
        Dim events As Reflection.PropertyInfo() = GetType(Samples.EnvironmentEvents).GetProperties().Where(Function(f) f.Name.EndsWith("Events")).ToArray()
        Assert.Equal(10, events.Length)
        Assert.All(events, Sub(f) Assert.NotNull(f.GetValue(Nothing)))
        ' Shutdown must clear the DTE and every one of those event properties.
        ide.Host.Shutdown()
        Assert.Null(Samples._ApplicationObjects.DTE)
        Assert.All(events, Sub(f) Assert.Null(f.GetValue(Nothing)))
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsOnlyTheMacro()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        ' Host.Run is called directly here instead of through Ide.Run, so the console is captured
        ' by hand.
        Dim out As New StringWriter(), old As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            ide.Host.Run("Macros.Samples._Utility.StopDebugging")
            ' After StopDebugging ends its own macro with a "[stopped]" line, the host still runs
            ' the next one.
            ide.Host.Run("Macros.Samples.VSEditor.InsertDate")
        Finally
            Console.SetOut(old)
        End Try
        Assert.Contains("[stopped] Macros.Samples._Utility.StopDebugging", out.ToString())
        Assert.StartsWith(Date.Now.ToLongDateString(), ide.Text)
    End Sub

    <Fact>
    Public Sub UnknownCommandIsReportedAndTheHostGoesOn()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        Assert.Contains("[error] Command ""Edit.Nothing"" is not valid.", ide.Run("Edit.Nothing"))
        ' An unknown macro name gives its own error, separate from an unknown command.
        Assert.Contains("[error] No macro Macros.Samples.VSEditor.Nothing", ide.Run("Macros.Samples.VSEditor.Nothing"))
    End Sub
End Class
