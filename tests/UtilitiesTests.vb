Imports System.IO
Imports Xunit

Public Class UtilitiesTests
    <Fact>
    Public Sub SaveViewAndLoadViewRestoreTheToolWindows()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        Dim output As EnvDTE.Window = ide.Host.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        output.Visible = True
        ' SaveView is answered "Mine" and writes to the settings file that the Ide constructor
        ' points the host at.
        ide.Run("Macros.Samples.Utilities.SaveView", "Mine")
        ' The layout lists the tool windows that are visible, here the Command Window and Output.
        Assert.Contains("Layout.Mine=Command Window,Output", File.ReadAllText(Path.Combine(ide.Folder, "settings.txt")))
        output.Visible = False
        ' Loading the layout shows Output again, which was hidden after saving.
        ide.Run("Macros.Samples.Utilities.LoadView", "Mine")
        Assert.True(output.Visible)
        ' An unknown name is reported as an error, not as a dialog.
        Assert.Contains("[error] No window layout named Other", ide.Run("Macros.Samples.Utilities.LoadView", "Other"))
        ' An empty name brings up a message box, dismissed by "[OK]".
        Assert.Contains(": Empty string, enter a window layout name", ide.Run("Macros.Samples.Utilities.LoadView", "", "[OK]"))
    End Sub

    <Fact>
    Public Sub EditorOptionsChangeAllFiveLanguagesAndPersist()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        Dim languages As String() = {"Basic", "PlainText", "CSharp", "HTML/XML", "C/C++"}
        ide.Run("Macros.Samples.Utilities.TurnOnLineNumbers")
        ide.Run("Macros.Samples.Utilities.TurnOnWordWrap")
        ' The last call wins for line numbers, while word wrap stays on, in all five languages.
        ide.Run("Macros.Samples.Utilities.TurnOffLineNumbers")
        For Each language As String In languages
            Assert.False(CBool(ide.Host.DTE.Properties("TextEditor", language).Item("ShowLineNumbers").Value))
            Assert.True(CBool(ide.Host.DTE.Properties("TextEditor", language).Item("WordWrap").Value))
        Next
        Dim settings As String = File.ReadAllText(Path.Combine(ide.Folder, "settings.txt"))
        ' Each option is saved as "TextEditor.language.property=value".
        Assert.Contains("TextEditor.C/C++.WordWrap=True", settings)
        Assert.Contains("TextEditor.Basic.ShowLineNumbers=False", settings)
        ide.Run("Macros.Samples.Utilities.TurnOffWordWrap")
        Assert.False(CBool(ide.Host.DTE.Properties("TextEditor", "CSharp").Item("WordWrap").Value))
    End Sub

    <Fact>
    Public Sub ListProjListsTheActiveProjectInItsPaneOrTheCommandWindow()
        ' The "path=text" argument adds an empty B.txt in the subfolder Sub of Proj.
        Dim ide As New Ide("A.vb", "x" & vbLf, "Sub/B.txt=")
        Dim out As String = ide.Run("Macros.Samples.Utilities.ListProj")
        Assert.Contains("[List Project] " & ide.FileIn("A.vb") & vbLf, out.Replace(vbCrLf, vbLf))
        ' The file in Sub is indented by four spaces under the project's own file.
        Assert.Contains("[List Project]     " & ide.FileIn(Path.Combine("Sub", "B.txt")), out)
        ' With the Command Window active, the listing goes there instead of to the List Project
        ' pane.
        ide.Host.DTE.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow).Activate()
        Assert.Contains("[Command Window] " & ide.FileIn("A.vb"), ide.Run("Macros.Samples.Utilities.ListProj"))
    End Sub

    <Fact>
    Public Sub ListModifiedDocumentsListsOnlyUnsavedOnes()
        Dim ide As New Ide("A.vb", "x" & vbLf)
        File.WriteAllText(ide.FileIn("B.vb"), "y" & vbLf)
        ide.Run("File.OpenFile " & ide.FileIn("B.vb"))
        ' The time is inserted into B.vb, the active document, so only B is modified.
        ide.Run("Macros.Samples.VSEditor.InsertTime")
        Dim out As String = ide.Run("Macros.Samples.Utilities.ListModifiedDocuments")
        ' Each entry is the document name, three spaces, then its full path.
        Assert.Contains("[Modified Documents] B.vb   " & ide.FileIn("B.vb"), out)
        Assert.DoesNotContain("[Modified Documents] A.vb", out)
    End Sub
End Class
