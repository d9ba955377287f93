' Test helper: the host example on a solution of the test's own, with the dialogs answered by the test.
Imports System.IO
Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Class Ide
    Public ReadOnly Host As MacroHost.Host
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))

    ''' <summary>A solution with project Proj holding the file name (opened) with the text; "path=text" more files of
    ''' Proj, other arguments more host arguments.</summary>
    Public Sub New(ByVal name As String, ByVal text As String, ParamArray more As String())
        Environment.SetEnvironmentVariable("STANDIN_SETTINGS", Path.Combine(Folder, "settings.txt"))
        Directory.CreateDirectory(Path.Combine(Folder, "Sln", "Proj"))
        Dim args As New List(Of String)(more.Where(Function(m) Not m.Contains("=")))
        For Each m As String In more.Where(Function(x) x.Contains("="))
            Directory.CreateDirectory(Path.GetDirectoryName(FileIn(m.Split("="c)(0))))
            File.WriteAllText(FileIn(m.Split("="c)(0)), m.Substring(m.IndexOf("=") + 1))
        Next
        args.Add(Path.Combine(Folder, "Sln"))
        If name IsNot Nothing Then
            File.WriteAllText(FileIn(name), text)
            args.Add(FileIn(name))
        End If
        Host = New MacroHost.Host(args.ToArray())
    End Sub

    Public Function FileIn(ByVal name As String) As String
        Return Path.Combine(Folder, "Sln", "Proj", name)
    End Function

    Public ReadOnly Property Sel() As EnvDTE.TextSelection
        Get
            Return Host.DTE.ActiveDocument.Selection
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return Sel.Parent.StartPoint.CreateEditPoint().GetText(Sel.Parent.EndPoint)
        End Get
    End Property

    ''' <summary>Runs a Command Window line as the host does, answering each dialog in turn: "[Button]" presses
    ''' that button, other text is typed into the dialog's text or file name box and accepted. Returns what was printed, with
    ''' a "[dialog] caption: message" line for each dialog.</summary>
    Public Function Run(ByVal line As String, ParamArray answers As String()) As String
        Dim out As New StringWriter(), old As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            Dim t As New Threading.Thread(
                Sub()
                    Dim nextAnswer As Integer = 0
                    Dim timer As New Timer() With {.Interval = 300}
                    AddHandler timer.Tick,
                        Sub()
                            Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
                            If f Is Nothing OrElse nextAnswer >= answers.Length Then Return
                            Dim all As IEnumerable(Of Control) = Controls(f)
                            Dim box As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            out.WriteLine("[dialog] " & f.Text & ": " & If(box Is Nothing, String.Join(" ", all.OfType(Of Label).Select(Function(c) c.Text)), box.GetValue(f)))
                            Dim answer As String = answers(nextAnswer)
                            nextAnswer += 1
                            If answer.StartsWith("[") Then
                                CType(all.First(Function(c) TypeOf c Is Button AndAlso c.Text.Replace("&", "") = answer.Trim("["c, "]"c)), Button).PerformClick()
                            Else
                                all.First(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = answer
                                CType(f.AcceptButton, Button).PerformClick()
                            End If
                        End Sub
                    timer.Start()
                    Host.Execute(line)
                    timer.Dispose()
                End Sub)
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.Start()
            t.Join()
            out.WriteLine(Host.DTE.StatusLine)
        Finally
            Console.SetOut(old)
        End Try
        Return out.ToString()
    End Function

    Private Shared Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function
End Class

Public Module TestText
    ''' <summary>The lines, each ended by a line feed.</summary>
    Public Function Lines(ByVal ParamArray l As String()) As String
        Return String.Join(vbLf, l) & vbLf
    End Function
End Module
