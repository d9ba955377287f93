Imports Xunit

Public Class EditorTests
    <Fact>
    Public Sub InsertTimeAndDateReplaceTheSelection()
        Dim ide As New Ide("A.txt", "one two" & vbLf)
        ide.Sel.MoveToLineAndOffset(1, 5)
        ide.Sel.MoveToLineAndOffset(1, 8, True)
        ide.Run("Macros.Samples.VSEditor.InsertDate")
        Assert.Equal("one " & Date.Now.ToLongDateString() & vbLf, ide.Text)
        ide.Run("Macros.Samples.VSEditor.InsertTimeDate")
        Assert.StartsWith("one " & Date.Now.ToLongDateString() & Date.Now.ToLongDateString() & " ", ide.Text)
        ide.Sel.StartOfDocument()
        ide.Run("Macros.Samples.VSEditor.InsertTime")
        Assert.Matches("^\d+:\d\d:\d\d", ide.Text)
    End Sub
End Class
