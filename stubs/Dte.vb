' Stand-in for the IDE's automation model (EnvDTE): not the IDE itself, only its documents, windows,
' Output and Command Window (written to standard output), status bar, find, commands and settings.
Imports System.IO

Namespace EnvDTE

    Public Enum vsSaveChanges
        vsSaveChangesYes = 1
        vsSaveChangesNo = 2
        vsSaveChangesPrompt = 3
    End Enum

    Public Enum vsFindAction
        vsFindActionFind = 1
    End Enum

    Public Enum vsFindTarget
        vsFindTargetCurrentDocument = 1
        vsFindTargetCurrentDocumentSelection = 2
    End Enum

    Public Enum vsFindPatternSyntax
        vsFindPatternSyntaxLiteral = 0
    End Enum

    Public Enum vsFindResult
        vsFindResultNotFound = 0
        vsFindResultFound = 1
    End Enum

    Public Class Constants
        Public Const vsWindowKindCommandWindow As String = "{28836128-FC2C-11D2-A433-00C04F72D18A}"
        Public Const vsWindowKindOutput As String = "{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}"
        Public Const vsWindowKindMacroExplorer As String = "{07CD18B4-3BA1-11D2-890A-0060083196C6}"
        Friend Const vsWindowKindFind As String = "{CF2DDC32-8CAD-11D2-9302-005345000000}"
    End Class

    ' The event sources that the macro host hands to _Startup; no event is raised here.
    Public Class DebuggerEvents
    End Class
    Public Class ProjectItemsEvents
    End Class
    Public Class SelectionEvents
    End Class
    Public Class OutputWindowEvents
    End Class
    Public Class FindEvents
    End Class
    Public Class TaskListEvents
    End Class
    Public Class WindowEvents
    End Class
    Public Class DocumentEvents
    End Class
    Public Class DTEEvents
    End Class

    ''' <summary>Writes what the IDE shows in its panes to standard output, each line marked with the pane's name.</summary>
    Friend Class Echo
        Private Shared s_Open As String

        Friend Shared Sub Write(ByVal pane As String, ByVal text As String)
            SyncLock GetType(Echo)
                Dim parts As String() = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                For i As Integer = 0 To parts.Length - 1
                    If i > 0 Then
                        StartLine(pane)
                        EndLine()
                    End If
                    If parts(i) <> "" Then
                        StartLine(pane)
                        Console.Out.Write(parts(i))
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>Goes on with this pane's open line, else ends another pane's and starts one.</summary>
        Private Shared Sub StartLine(ByVal pane As String)
            If s_Open = pane Then Return
            EndLine()
            Console.Out.Write("[" & pane & "] ")
            s_Open = pane
        End Sub

        Friend Shared Sub EndLine()
            If s_Open IsNot Nothing Then Console.Out.WriteLine()
            s_Open = Nothing
        End Sub
    End Class

    ''' <summary>Tools/Options values and window layouts, kept in one small settings file.</summary>
    Friend Class Settings
        Private Shared s_Values As Dictionary(Of String, String)

        Private Shared ReadOnly Property FileName() As String
            Get
                Dim f As String = Environment.GetEnvironmentVariable("STANDIN_SETTINGS")
                If String.IsNullOrEmpty(f) Then f = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "StandInIde", "settings.txt")
                Return f
            End Get
        End Property

        Friend Shared Function Values() As Dictionary(Of String, String)
            If s_Values Is Nothing Then
                s_Values = New Dictionary(Of String, String)
                If File.Exists(FileName) Then
                    For Each line As String In File.ReadAllLines(FileName)
                        If line.Contains("=") Then s_Values(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
                    Next
                End If
            End If
            Return s_Values
        End Function

        Friend Shared Sub Store(ByVal key As String, ByVal value As String)
            Values()(key) = value
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)))
            File.WriteAllLines(FileName, s_Values.Select(Function(kv) kv.Key & "=" & kv.Value))
        End Sub
    End Class

    ''' <summary>The IDE: the main one, or the Macros IDE (a second one, with the macro projects).</summary>
    Public Class _DTE
        Private ReadOnly m_Solution As Solution
        Private ReadOnly m_MacrosIDE As _DTE
        Private ReadOnly m_Windows As New Windows()
        Private ReadOnly m_Documents As New Documents()
        Private ReadOnly m_Find As New Find(Me)
        Private ReadOnly m_StatusBar As New StatusBar()
        Private ReadOnly m_Globals As New Globals()
        Private ReadOnly m_UndoContext As New UndoContext()
        Private ReadOnly m_Debugger As New Debugger(Me)
        Private m_ActiveWindow As Window
        Private m_Untitled As Integer

        Public Sub New(ByVal solution As Solution, Optional ByVal macrosIDE As _DTE = Nothing, Optional ByVal debuggee As String = Nothing)
            m_Solution = solution
            m_MacrosIDE = macrosIDE
            solution.DTE = Me
            If debuggee IsNot Nothing Then m_Debugger.Load(debuggee)
            m_Windows.Add(New Window(Me, Constants.vsWindowKindCommandWindow, "Command Window", New CommandWindow()) With {.Visible = True})
            m_Windows.Add(New Window(Me, Constants.vsWindowKindOutput, "Output", New OutputWindow()))
            m_Windows.Add(New Window(Me, Constants.vsWindowKindMacroExplorer, "Macro Explorer", New UIHierarchy(If(macrosIDE, Me).Solution)))
            m_Windows.Add(New Window(Me, Constants.vsWindowKindFind, "Find", m_Find))
            m_ActiveWindow = m_Windows.First()
            MainWindow = New Window(Me, "Main", If(macrosIDE Is Nothing, "Macros IDE", "Stand-in IDE"), Nothing)
        End Sub

        Public ReadOnly Property Solution() As Solution
            Get
                Return m_Solution
            End Get
        End Property

        Public ReadOnly Property MacrosIDE() As _DTE
            Get
                Return m_MacrosIDE
            End Get
        End Property

        ''' <summary>Where the IDE's program would be: beside the host; its folder holds PublicAssemblies.</summary>
        Public ReadOnly Property FullName() As String
            Get
                ' Reading this creates a PublicAssemblies folder beside the host, and the
                ' devenv.exe path it names need not exist; the IDE's FullName points at its
                ' installed devenv.exe and creates nothing.
                Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PublicAssemblies"))
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devenv.exe")
            End Get
        End Property

        Public ReadOnly Property MainWindow() As Window

        Public ReadOnly Property Windows() As Windows
            Get
                Return m_Windows
            End Get
        End Property

        Public ReadOnly Property ActiveWindow() As Window
            Get
                Return m_ActiveWindow
            End Get
        End Property

        Public ReadOnly Property Documents() As Documents
            Get
                Return m_Documents
            End Get
        End Property

        Public ReadOnly Property ActiveDocument() As Document
            Get
                Return m_Documents.LastOrDefault()
            End Get
        End Property

        Public ReadOnly Property ActiveSolutionProjects() As Object()
            Get
                Dim item As ProjectItem = If(ActiveDocument Is Nothing, Nothing, ActiveDocument.ProjectItem)
                If item IsNot Nothing Then Return {item.ContainingProject}
                ' With no active document in a project, the first project comes back here, while
                ' the IDE returns the projects selected in Solution Explorer.
                Return m_Solution.Projects.Take(1).ToArray()
            End Get
        End Property

        Public ReadOnly Property Find() As Find
            Get
                Return m_Find
            End Get
        End Property

        Public ReadOnly Property StatusBar() As StatusBar
            Get
                Return m_StatusBar
            End Get
        End Property

        Public ReadOnly Property Globals() As Globals
            Get
                Return m_Globals
            End Get
        End Property

        Public ReadOnly Property UndoContext() As UndoContext
            Get
                Return m_UndoContext
            End Get
        End Property

        Public ReadOnly Property Debugger() As Debugger
            Get
                Return m_Debugger
            End Get
        End Property

        Public ReadOnly Property ItemOperations() As ItemOperations
            Get
                Return New ItemOperations(Me)
            End Get
        End Property

        Public ReadOnly Property WindowConfigurations() As WindowConfigurations
            Get
                Return New WindowConfigurations(Me)
            End Get
        End Property

        ''' <summary>Tools/Options pages: TextEditor with a language's ShowLineNumbers and WordWrap.</summary>
        Public ReadOnly Property Properties(ByVal Category As String, ByVal Page As String) As Properties
            Get
                If Category <> "TextEditor" OrElse Not {"Basic", "PlainText", "CSharp", "HTML/XML", "C/C++"}.Contains(Page) Then
                    Throw New ArgumentException("No options page " & Category & "\" & Page)
                End If
                Return New Properties(Category & "." & Page)
            End Get
        End Property

        Friend Sub Activate(ByVal w As Window)
            m_ActiveWindow = w
            If w.Document IsNot Nothing Then
                m_Documents.Remove(w.Document)
                m_Documents.Add(w.Document)
            End If
        End Sub

        Friend Function Open(ByVal file As String, Optional ByVal text As String = Nothing) As Document
            Dim doc As Document = m_Documents.FirstOrDefault(Function(d) d.FullName = Path.GetFullPath(file))
            If doc Is Nothing Then
                doc = New Document(Me, Path.GetFullPath(file), If(text, IO.File.ReadAllText(file)))
                doc.m_Saved = text Is Nothing
            End If
            Activate(doc.ActiveWindow)
            Return doc
        End Function

        Friend Function NewUntitled() As Document
            m_Untitled += 1
            Dim doc As Document = Open(Path.Combine(Path.GetTempPath(), "TextFile" & m_Untitled & ".txt"), "")
            doc.m_Untitled = True
            Return doc
        End Function

        Friend Sub Closed(ByVal doc As Document)
            m_Documents.Remove(doc)
            If m_ActiveWindow Is doc.ActiveWindow Then m_ActiveWindow = If(ActiveDocument Is Nothing, m_Windows.First(), ActiveDocument.ActiveWindow)
        End Sub

        ''' <summary>The few IDE commands that a user or a macro here needs; any other name is an error.</summary>
        Public Sub ExecuteCommand(ByVal CommandName As String, Optional ByVal CommandArgs As String = "")
            CommandArgs = If(CommandArgs, "").Trim().Trim(""""c)
            Dim sel As TextSelection = If(ActiveDocument Is Nothing, Nothing, ActiveDocument.Selection)
            Select Case CommandName.Trim().ToLower()
                Case "edit.find"
                    m_Windows.Item(Constants.vsWindowKindFind).Visible = True
                    If sel IsNot Nothing AndAlso Not sel.IsEmpty AndAlso Not sel.Text.Contains(vbLf) Then
                        m_Find.FindWhat = sel.Text
                    ElseIf sel IsNot Nothing AndAlso sel.IsEmpty Then
                        Dim ep As EditPoint = sel.ActivePoint.CreateEditPoint()
                        Dim word As String = Text.RegularExpressions.Regex.Match(ep.Doc.LineText(ep.Line).Substring(ep.LineCharOffset - 1), "^\w*").Value
                        If word <> "" Then m_Find.FindWhat = word
                    End If
                Case "edit.goto"
                    sel.GotoLine(CInt(CommandArgs))
                Case "edit.lineend"
                    sel.EndOfLine()
                Case "edit.linedownextend"
                    sel.LineDown(True)
                Case "edit.charrightextend"
                    sel.CharRight(True)
                Case "edit.makeuppercase", "edit.makelowercase"
                    Dim a As Integer = sel.AnchorPoint.Pos, b As Integer = sel.ActivePoint.Pos
                    sel.Text = If(CommandName.ToLower().EndsWith("uppercase"), sel.Text.ToUpper(), sel.Text.ToLower())
                    sel.Select2(a, b)
                Case "file.openfile"
                    Open(CommandArgs)
                Case "file.saveall"
                    For Each d As Document In m_Documents
                        If Not d.m_Untitled Then d.Save()
                    Next
                Case "debug.start"
                    ' Go runs to the next break or to the program's end before this returns,
                    ' unlike the IDE's Debug.Start, which returns while the program runs.
                    m_Debugger.Go(False)
                Case "debug.breakatfunction"
                    m_Debugger.Breakpoints.Add(CommandArgs)
                Case Else
                    Throw New ArgumentException("Command """ & CommandName & """ is not valid.")
            End Select
        End Sub

        ''' <summary>For the host: one line that tells what the IDE shows now.</summary>
        Public ReadOnly Property StatusLine() As String
            Get
                Echo.EndLine()
                Dim s As String = "[status]"
                Dim doc As Document = ActiveDocument
                If doc IsNot Nothing Then
                    Dim sel As TextSelection = doc.Selection
                    s &= " " & doc.Name & " Ln " & sel.ActivePoint.Line & " Col " & sel.ActivePoint.LineCharOffset
                    If Not sel.IsEmpty Then s &= " Sel " & sel.TopPoint.Line & "," & sel.TopPoint.LineCharOffset & "-" & sel.BottomPoint.Line & "," & sel.BottomPoint.LineCharOffset
                    s &= " Top " & doc.TextDoc.TopLine
                    If doc.TextDoc.Collapsed.Count > 0 Then s &= " Collapsed " & String.Join(",", doc.TextDoc.Collapsed.Select(Function(r) r(0).Line & "-" & r(1).Line))
                End If
                s &= " | Windows: " & String.Join(", ", m_Windows.Where(Function(w) w.Visible).Select(Function(w) w.Caption))
                s &= " | Status: " & m_StatusBar.Text
                If m_Windows.Item(Constants.vsWindowKindFind).Visible Then
                    s &= " | Find what: """ & m_Find.FindWhat & """" & If(m_Find.MatchCase, " MatchCase", "") & If(m_Find.MatchWholeWord, " WholeWord", "") & If(m_Find.Backwards, " Backwards", "")
                End If
                Return s
            End Get
        End Property
    End Class

    Public Class Window
        Private ReadOnly m_DTE As _DTE
        Private ReadOnly m_Object As Object
        Private ReadOnly m_Document As Document
        Friend ReadOnly Kind As String

        Friend Sub New(ByVal dte As _DTE, ByVal kind As String, ByVal caption As String, ByVal obj As Object, Optional ByVal doc As Document = Nothing)
            m_DTE = dte
            Me.Kind = kind
            Me.Caption = caption
            m_Object = obj
            m_Document = doc
        End Sub

        Public Property Caption As String
        Public Property Visible As Boolean

        Public ReadOnly Property [Object]() As Object
            Get
                Return m_Object
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return m_Document
            End Get
        End Property

        Public ReadOnly Property Selection() As Object
            Get
                Return If(m_Document Is Nothing, Nothing, m_Document.Selection)
            End Get
        End Property

        ''' <summary>The window's handle: none here, the main window has the stand-in's own number.</summary>
        Public ReadOnly Property HWnd() As Integer
            Get
                Return If(m_Object Is Nothing, 1, 0)
            End Get
        End Property

        Public Sub Activate()
            Visible = True
            m_DTE.Activate(Me)
        End Sub
    End Class

    Public Class Windows
        Inherits OneBased(Of Window)

        Protected Overrides Function Named(ByVal name As String) As Window
            Return Find(Function(w) w.Kind = name OrElse w.Caption = name)
        End Function
    End Class

    ''' <summary>The IDE's collections: Item takes a 1-based index or a name.</summary>
    Public MustInherit Class OneBased(Of T)
        Inherits List(Of T)

        Default Public Shadows ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String Then Return Named(CStr(index))
                Return MyBase.Item(CInt(index) - 1)
            End Get
        End Property

        Protected MustOverride Function Named(ByVal name As String) As T
    End Class

    ''' <summary>
    ''' Documents inherits List's indexer, which counts from 0, whereas the IDE's Documents.Item
    ''' counts from 1 and also takes a name.
    ''' </summary>
    Public Class Documents
        Inherits List(Of Document)
    End Class

    Public Class Document
        Private ReadOnly m_DTE As _DTE
        Private ReadOnly m_Window As Window
        Friend ReadOnly TextDoc As TextDocument
        Friend m_Saved As Boolean = True
        Friend m_Untitled As Boolean
        Private m_FullName As String

        Friend Sub New(ByVal dte As _DTE, ByVal fullName As String, ByVal text As String)
            m_DTE = dte
            m_FullName = fullName
            TextDoc = New TextDocument(text)
            TextDoc.Owner = Me
            m_Window = New Window(dte, "Document", Path.GetFileName(fullName), New TextWindow(TextDoc), Me)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileName(m_FullName)
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return m_FullName
            End Get
        End Property

        Public ReadOnly Property Saved() As Boolean
            Get
                Return m_Saved
            End Get
        End Property

        Public ReadOnly Property Selection() As TextSelection
            Get
                Return TextDoc.Selection
            End Get
        End Property

        Public ReadOnly Property ActiveWindow() As Window
            Get
                Return m_Window
            End Get
        End Property

        ''' <summary>
        ''' ModelKind is ignored: the TextDocument comes back for any kind, while the IDE returns
        ''' the object of the model asked for.
        ''' </summary>
        Public ReadOnly Property [Object](Optional ByVal ModelKind As String = "TextDocument") As Object
            Get
                Return TextDoc
            End Get
        End Property

        Public ReadOnly Property ProjectItem() As ProjectItem
            Get
                Return m_DTE.Solution.FindItem(m_FullName)
            End Get
        End Property

        Public Function Save(Optional ByVal FileName As String = "") As vsSaveChanges
            If FileName <> "" Then m_FullName = Path.GetFullPath(FileName)
            File.WriteAllText(m_FullName, TextDoc.Text.Replace(vbLf, TextDoc.Eol))
            m_Saved = True
            m_Untitled = False
            m_Window.Caption = Name
            Return vsSaveChanges.vsSaveChangesYes
        End Function

        Public Sub Close(Optional ByVal Save As vsSaveChanges = vsSaveChanges.vsSaveChangesNo)
            If Save = vsSaveChanges.vsSaveChangesYes Then Me.Save()
            m_DTE.Closed(Me)
        End Sub

        ''' <summary>Prints the document: its lines go to standard output.</summary>
        Public Sub PrintOut()
            Echo.Write("Print", TextDoc.Text & If(TextDoc.Text.EndsWith(vbLf), "", vbLf))
        End Sub
    End Class

    Public Class OutputWindow
        Private ReadOnly m_Panes As New OutputWindowPanes()

        Public ReadOnly Property OutputWindowPanes() As OutputWindowPanes
            Get
                Return m_Panes
            End Get
        End Property
    End Class

    Public Class OutputWindowPanes
        Inherits List(Of OutputWindowPane)

        ''' <summary>
        ''' This Item takes only a name; an Integer index reaches List's indexer, which counts from
        ''' 0, while the IDE's panes count from 1.
        ''' </summary>
        Public Overloads ReadOnly Property Item(ByVal Name As String) As OutputWindowPane
            Get
                Dim pane As OutputWindowPane = Find(Function(p) p.Name = Name)
                If pane Is Nothing Then Throw New ArgumentException("No Output window pane named " & Name)
                Return pane
            End Get
        End Property

        Public Overloads Function Add(ByVal Name As String) As OutputWindowPane
            Dim pane As New OutputWindowPane(Name)
            MyBase.Add(pane)
            Return pane
        End Function
    End Class

    Public Class OutputWindowPane
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub OutputString(ByVal Text As String)
            Echo.Write(Name, Text)
        End Sub

        ''' <summary>
        ''' Only ends any open echoed line; text already written stays, whereas the IDE's Clear
        ''' empties the pane.
        ''' </summary>
        Public Sub Clear()
            Echo.EndLine()
        End Sub

        ''' <summary>
        ''' Does nothing here, while the IDE brings this pane to the front of the Output window.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class CommandWindow
        Public Sub OutputString(ByVal Text As String)
            Echo.Write("Command Window", Text)
        End Sub
    End Class

    Public Class StatusBar
        Public Property Text As String = ""
    End Class

    Public Class Globals
        Private ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Function VariableExists(ByVal Name As String) As Boolean
            Return m_Values.ContainsKey(Name)
        End Function

        Public Property VariableValue(ByVal Name As String) As Object
            Get
                Return m_Values(Name)
            End Get
            Set(ByVal value As Object)
                m_Values(Name) = value
            End Set
        End Property
    End Class

    Public Class UndoContext
        Private m_Open As Boolean

        ''' <summary>
        ''' Name and Strict are ignored, and no edits are grouped; the IDE gathers the edits made
        ''' while the context is open into one undo unit.
        ''' </summary>
        Public Sub Open(ByVal Name As String, Optional ByVal Strict As Boolean = False)
            If m_Open Then Throw New InvalidOperationException("An undo context is already open.")
            m_Open = True
        End Sub

        Public Sub Close()
            If Not m_Open Then Throw New InvalidOperationException("No undo context is open.")
            m_Open = False
        End Sub
    End Class

    Public Class Properties
        Private ReadOnly m_Page As String

        Friend Sub New(ByVal page As String)
            m_Page = page
        End Sub

        Public ReadOnly Property Item(ByVal Name As String) As [Property]
            Get
                If Name <> "ShowLineNumbers" AndAlso Name <> "WordWrap" Then Throw New ArgumentException("No option " & Name)
                Return New [Property](m_Page & "." & Name)
            End Get
        End Property
    End Class

    Public Class [Property]
        Private ReadOnly m_Key As String

        Friend Sub New(ByVal key As String)
            m_Key = key
        End Sub

        Public Property Value() As Object
            Get
                ' An option never stored reads as False here, while the IDE reports its current
                ' setting.
                Return Settings.Values().ContainsKey(m_Key) AndAlso CBool(Settings.Values()(m_Key))
            End Get
            Set(ByVal value As Object)
                Settings.Store(m_Key, CBool(value).ToString())
            End Set
        End Property
    End Class

    ''' <summary>Named window layouts: the visible tool windows, kept in the settings file.</summary>
    Public Class WindowConfigurations
        Private ReadOnly m_DTE As _DTE

        Friend Sub New(ByVal dte As _DTE)
            m_DTE = dte
        End Sub

        Public Function Add(ByVal Name As String) As WindowConfiguration
            Settings.Store("Layout." & Name, String.Join(",", m_DTE.Windows.Where(Function(w) w.Visible).Select(Function(w) w.Caption)))
            Return Item(Name)
        End Function

        Public ReadOnly Property Item(ByVal Name As String) As WindowConfiguration
            Get
                If Not Settings.Values().ContainsKey("Layout." & Name) Then Throw New ArgumentException("No window layout named " & Name)
                Return New WindowConfiguration(m_DTE, Settings.Values()("Layout." & Name).Split(","c))
            End Get
        End Property
    End Class

    Public Class WindowConfiguration
        Private ReadOnly m_DTE As _DTE
        Private ReadOnly m_Visible As String()

        Friend Sub New(ByVal dte As _DTE, ByVal visible As String())
            m_DTE = dte
            m_Visible = visible
        End Sub

        ''' <summary>
        ''' FromCustomViews is ignored, and only which windows are visible is restored, matched by
        ''' caption; the IDE's Apply also restores window positions and docking.
        ''' </summary>
        Public Sub Apply(Optional ByVal FromCustomViews As Boolean = True)
            For Each w As Window In m_DTE.Windows
                w.Visible = m_Visible.Contains(w.Caption)
            Next
        End Sub
    End Class

    Public Class ItemOperations
        Private ReadOnly m_DTE As _DTE

        Friend Sub New(ByVal dte As _DTE)
            m_DTE = dte
        End Sub

        ''' <summary>
        ''' Item, Name and ViewKind are ignored: every call gives an empty untitled TextFileN.txt,
        ''' while the IDE uses the named template and name.
        ''' </summary>
        Public Function NewFile(Optional ByVal Item As String = "General\Text File", Optional ByVal Name As String = "", Optional ByVal ViewKind As String = "") As Window
            Return m_DTE.NewUntitled().ActiveWindow
        End Function

        ''' <summary>Writes an empty class or module of that name into the active project, adds and opens it.</summary>
        Public Function AddNewItem(ByVal Item As String, ByVal Name As String) As ProjectItem
            Dim project As Project = CType(m_DTE.ActiveSolutionProjects(0), Project)
            Dim kind As String = If(Item.EndsWith("\Module"), "Module", "Class")
            Dim file As String = Path.Combine(project.Folder, Name)
            IO.File.WriteAllText(file, "Public " & kind & " " & Path.GetFileNameWithoutExtension(Name) & vbCrLf & "End " & kind & vbCrLf)
            Dim pi As New ProjectItem(project, project.ProjectItems, file, Name)
            project.ProjectItems.Add(pi)
            m_DTE.Open(file)
            Return pi
        End Function
    End Class

    ''' <summary>Find in the active document: forward from the caret, on past the end from the start.</summary>
    Public Class Find
        Private ReadOnly m_DTE As _DTE

        Friend Sub New(ByVal dte As _DTE)
            m_DTE = dte
        End Sub

        Public Property FindWhat As String = ""
        Public Property MatchCase As Boolean
        Public Property MatchWholeWord As Boolean
        Public Property Backwards As Boolean
        Public Property MatchInHiddenText As Boolean
        Public Property PatternSyntax As vsFindPatternSyntax
        Public Property Action As vsFindAction = vsFindAction.vsFindActionFind
        Public Property Target As vsFindTarget = vsFindTarget.vsFindTargetCurrentDocument

        ''' <summary>
        ''' Action and PatternSyntax are ignored, so every call is a literal find that selects its
        ''' hit, while the IDE can also replace and takes regular-expression and wildcard patterns.
        ''' </summary>
        Public Function Execute() As vsFindResult
            Dim sel As TextSelection = m_DTE.ActiveDocument.Selection
            Dim doc As TextDocument = sel.Parent
            Dim inSelection As Boolean = Target = vsFindTarget.vsFindTargetCurrentDocumentSelection
            Dim a As Integer = If(inSelection, sel.TopPoint.Pos, 0), b As Integer = If(inSelection, sel.BottomPoint.Pos, doc.Text.Length)
            Dim from As Integer = sel.ActivePoint.Pos
            Dim hits As New List(Of Integer)
            Dim cmp As StringComparison = If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim i As Integer = If(FindWhat = "", -1, doc.Text.IndexOf(FindWhat, a, cmp))
            While i >= 0 AndAlso i + FindWhat.Length <= b
                If (Not MatchWholeWord OrElse Not (IsWord(doc, i - 1) OrElse IsWord(doc, i + FindWhat.Length))) AndAlso
                   (MatchInHiddenText OrElse Not doc.Collapsed.Any(Function(r) r(0).Line < doc.LineOf(i) AndAlso doc.LineOf(i) <= r(1).Line)) Then hits.Add(i)
                i = doc.Text.IndexOf(FindWhat, i + 1, cmp)
            End While
            If hits.Count = 0 Then
                m_DTE.StatusBar.Text = "The following specified text was not found: " & FindWhat
                Return vsFindResult.vsFindResultNotFound
            End If
            Dim ahead As List(Of Integer) = If(Backwards, hits.Where(Function(h) h + FindWhat.Length < from).Reverse().ToList(), hits.Where(Function(h) h >= from).ToList())
            Dim passed As Boolean = ahead.Count = 0
            Dim hit As Integer = If(passed, If(Backwards, hits.Last(), hits.First()), ahead.First())
            m_DTE.StatusBar.Text = If(passed, "Passed the " & If(Backwards, "start", "end") & " of the " & If(inSelection, "selection", "document"), "")
            sel.Select2(hit, hit + FindWhat.Length)
            Return vsFindResult.vsFindResultFound
        End Function

        Private Shared Function IsWord(ByVal doc As TextDocument, ByVal i As Integer) As Boolean
            Return i >= 0 AndAlso i < doc.Text.Length AndAlso (Char.IsLetterOrDigit(doc.Text(i)) OrElse doc.Text(i) = "_"c)
        End Function
    End Class

End Namespace
