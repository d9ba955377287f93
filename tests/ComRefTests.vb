Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each run of the AddClassicComRef macro is answered through Ide.Run, where a plain answer is
''' typed into the macro's prompt and "[OK]" dismisses the message box that follows.
''' </summary>
Public Class ComRefTests
    <Fact>
    Public Sub AddClassicComRefImportsTheLibraryAndReferencesTheWrapper()
        ' Mono reads its registry from this folder: the test's own, set before the first registry use.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            ' The process id keeps concurrent test processes on separate registry folders, and an
            ' existing setting is left in force.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "standin-registry-" & Process.GetCurrentProcess().Id))
        End If
        ' The current directory is saved so the Finally can put it back for later tests, which run
        ' one at a time.
        Dim folder As String = Environment.CurrentDirectory
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("software\microsoft\.NetFramework")
        Dim macros As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"), "MyMacros")
        Directory.CreateDirectory(macros)
        Dim ide As New Ide("A.vb", "", "Lib/Shapes.tlb=library", "--macros", macros)
        Try
            ' With no sdkinstallroot value the macro cannot find tlbimp. Passing False lets the
            ' delete pass when the value is absent.
            key.DeleteValue("sdkinstallroot", False)
            ' Ide.Run prints each dialog as "[dialog] caption: message", so the leading colon
            ' matches the end of the caption.
            Assert.Contains(": Unable to get tlbimp.exe location from registry", ide.Run("Macros.Samples.Utilities.AddClassicComRef", ide.FileIn("Lib/Shapes.tlb"), "[OK]"))
            key.SetValue("sdkinstallroot", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/tlbimp/sdk")) & "/")
            ' The second answer, "Nothing", is given at the project prompt, which produces the
            ' error about the macros project.
            Assert.Contains(": Was unable to grab Macros solution project", ide.Run("Macros.Samples.Utilities.AddClassicComRef", ide.FileIn("Lib/Shapes.tlb"), "Nothing", "[OK]"))
            Dim wrapper As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PublicAssemblies", "Shapes.dll")
            ' Deleting the wrapper first means the File.Exists check proves that this run wrote
            ' it.
            File.Delete(wrapper)
            ide.Run("Macros.Samples.Utilities.AddClassicComRef", ide.FileIn("Lib/Shapes.tlb"), "MyMacros")
            Assert.True(File.Exists(wrapper))
            ' The reference just added is expected to be the last one in the project's list.
            Dim added As VSLangProj.Reference = CType(ide.Host.DTE.MacrosIDE.Solution.Projects.Item("MyMacros").Object, VSLangProj.VSProject).References.Last()
            Assert.Equal(wrapper, added.Path.Replace("\", "/"))
        Finally
            key.DeleteValue("sdkinstallroot", False)
            Environment.CurrentDirectory = folder
        End Try
    End Sub
End Class
