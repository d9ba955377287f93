' Stand-in for the IDE's solutions and projects (EnvDTE, VSLangProj) and its script site (Microsoft.Vsa):
' not the IDE itself, only projects read from folders, the Macro Explorer tree and the site that the
' macro host hands to _Startup.
Imports System.IO

Namespace EnvDTE

    ''' <summary>A solution: each project a folder.</summary>
    Public Class Solution
        Private ReadOnly m_Projects As New Projects()
        Friend DTE As _DTE

        ''' <summary>Each sub-folder of the folder is a project; none given: an empty solution.</summary>
        Public Sub New(Optional ByVal folder As String = Nothing)
            If folder IsNot Nothing Then
                For Each d As String In Directory.GetDirectories(folder).OrderBy(Function(x) x)
                    m_Projects.Add(New Project(Me, d))
                Next
            End If
        End Sub

        Public ReadOnly Property Projects() As Projects
            Get
                Return m_Projects
            End Get
        End Property

        Friend Function FindItem(ByVal file As String, Optional ByVal items As IEnumerable(Of ProjectItem) = Nothing) As ProjectItem
            For Each pi As ProjectItem In If(items, m_Projects.SelectMany(Function(p) p.ProjectItems))
                If pi.Path = file Then Return pi
                Dim inner As ProjectItem = If(pi.ProjectItems Is Nothing, Nothing, FindItem(file, pi.ProjectItems))
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function
    End Class

    Public Class Projects
        Inherits OneBased(Of Project)

        Protected Overrides Function Named(ByVal name As String) As Project
            Return Find(Function(p) p.Name = name)
        End Function
    End Class

    ''' <summary>A project read from a folder: its files are the items, sub-folders items with items of their own.
    ''' A macro project holds its .vb files, named without the extension. A project is its own VSProject.</summary>
    Public Class Project
        Inherits VSLangProj.VSProject
        Private ReadOnly m_Items As New ProjectItems()
        Friend ReadOnly Solution As Solution
        Friend ReadOnly Folder As String

        Public Sub New(ByVal solution As Solution, ByVal folder As String, Optional ByVal macroProject As Boolean = False, Optional ByVal name As String = Nothing)
            Me.Solution = solution
            Me.Folder = Path.GetFullPath(folder)
            Me.Name = If(name, Path.GetFileName(Me.Folder))
            If macroProject Then
                For Each f As String In Directory.GetFiles(folder, "*.vb").OrderBy(Function(x) x)
                    m_Items.Add(New ProjectItem(Me, m_Items, f, Path.GetFileNameWithoutExtension(f)))
                Next
            Else
                ProjectItem.Fill(Me, m_Items, Me.Folder)
            End If
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property ProjectItems() As ProjectItems
            Get
                Return m_Items
            End Get
        End Property

        Public ReadOnly Property [Object]() As Object
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class ProjectItems
        Inherits OneBased(Of ProjectItem)

        Protected Overrides Function Named(ByVal name As String) As ProjectItem
            Dim pi As ProjectItem = Find(Function(p) p.Name = name)
            If pi Is Nothing Then Throw New ArgumentException("No project item named " & name)
            Return pi
        End Function
    End Class

    Public Class ProjectItem
        Private ReadOnly m_Project As Project
        Private ReadOnly m_Collection As ProjectItems
        Private ReadOnly m_Items As ProjectItems
        Friend ReadOnly Path As String

        Friend Sub New(ByVal project As Project, ByVal collection As ProjectItems, ByVal file As String, ByVal name As String)
            m_Project = project
            m_Collection = collection
            Path = IO.Path.GetFullPath(file)
            Me.Name = name
            If Directory.Exists(Path) Then
                m_Items = New ProjectItems()
                Fill(project, m_Items, Path)
            End If
        End Sub

        Friend Shared Sub Fill(ByVal project As Project, ByVal items As ProjectItems, ByVal folder As String)
            For Each f As String In Directory.GetFileSystemEntries(folder).OrderBy(Function(x) x)
                items.Add(New ProjectItem(project, items, f, IO.Path.GetFileName(f)))
            Next
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>
        ''' The index argument is ignored in this stub and the item's full path always comes back,
        ''' whereas in EnvDTE the index picks one of the item's file names.
        ''' </summary>
        Public ReadOnly Property FileNames(ByVal index As Short) As String
            Get
                Return Path
            End Get
        End Property

        Public ReadOnly Property Collection() As ProjectItems
            Get
                Return m_Collection
            End Get
        End Property

        Public ReadOnly Property ProjectItems() As ProjectItems
            Get
                Return m_Items
            End Get
        End Property

        Friend ReadOnly Property ContainingProject() As Project
            Get
                Return m_Project
            End Get
        End Property

        Public ReadOnly Property Document() As Document
            Get
                Return m_Project.Solution.DTE.Documents.FirstOrDefault(Function(d) d.FullName = Path)
            End Get
        End Property

        ''' <summary>
        ''' ViewKind is ignored here and the file simply opens through the DTE, whereas in EnvDTE it
        ''' picks the kind of view the item is opened in.
        ''' </summary>
        Public Function Open(Optional ByVal ViewKind As String = "") As Window
            Return m_Project.Solution.DTE.Open(Path).ActiveWindow
        End Function

        ''' <summary>The code model of the open document's current text, else of the file.</summary>
        Public ReadOnly Property FileCodeModel() As FileCodeModel
            Get
                Return New FileCodeModel(If(Document Is Nothing, New TextDocument(File.ReadAllText(Path)), Document.TextDoc))
            End Get
        End Property
    End Class

    ''' <summary>The Macro Explorer: Macros > macro project > item > its macros.</summary>
    Public Class UIHierarchy
        Private ReadOnly m_Solution As Solution

        Friend Sub New(ByVal solution As Solution)
            m_Solution = solution
        End Sub

        Public Function GetItem(ByVal Names As String) As UIHierarchyItem
            Dim root As New UIHierarchyItem("Macros")
            For Each p As Project In m_Solution.Projects
                Dim project As New UIHierarchyItem(p.Name)
                root.UIHierarchyItems.Add(project)
                For Each pi As ProjectItem In p.ProjectItems
                    Dim item As New UIHierarchyItem(pi.Name)
                    project.UIHierarchyItems.Add(item)
                    For Each macro As CodeElement In Macros(pi.FileCodeModel.CodeElements)
                        item.UIHierarchyItems.Add(New UIHierarchyItem(macro.Name))
                    Next
                Next
            Next
            Dim found As UIHierarchyItem = root
            For Each part As String In Names.Split("\"c).Skip(1)
                found = found.UIHierarchyItems.First(Function(i) i.Name = part)
            Next
            Return found
        End Function

        ''' <summary>The public Subs whose parameters are all Optional.</summary>
        Private Shared Function Macros(ByVal elts As CodeElements) As IEnumerable(Of CodeElement)
            Return elts.SelectMany(Function(e) If(e.Kind = vsCMElement.vsCMElementFunction, If(e.IsSub AndAlso e.Access = vsCMAccess.vsCMAccessPublic AndAlso
                e.Parameters.All(Function(p) p.GetStartPoint().CreateEditPoint().GetText(p.GetEndPoint()).StartsWith("Optional ")), {e}, {}), Macros(e.Members)))
        End Function
    End Class

    Public Class UIHierarchyItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property UIHierarchyItems As New UIHierarchyItems()

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' This stub is a plain List, so it is indexed from 0, whereas the EnvDTE UIHierarchyItems
    ''' collection is indexed from 1.
    ''' </summary>
    Public Class UIHierarchyItems
        Inherits List(Of UIHierarchyItem)
    End Class

End Namespace

Namespace VSLangProj

    Public Class VSProject
        Public ReadOnly Property References As New References()
    End Class

    Public Class References
        Inherits List(Of Reference)

        ''' <summary>Adds a reference to an assembly file; a bare name is looked for beside the framework.</summary>
        Public Overloads Function Add(ByVal bstrPath As String) As Reference
            If Not Path.IsPathRooted(bstrPath) Then bstrPath = Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), bstrPath)
            If Not File.Exists(bstrPath) Then Throw New FileNotFoundException("No assembly at " & bstrPath)
            Dim r As New Reference() With {.Path = bstrPath}
            MyBase.Add(r)
            Return r
        End Function
    End Class

    Public Class Reference
        Public Property Path As String
    End Class

End Namespace

Namespace Microsoft.Vsa

    ''' <summary>The script site that the macro host hands to _Startup: the DTE and the ten event sources.</summary>
    Public Class IVsaSite
        Private ReadOnly m_DTE As EnvDTE._DTE
        Private ReadOnly m_Events As New Dictionary(Of String, Object) From {
            {"DebuggerEvents", New EnvDTE.DebuggerEvents()}, {"MiscFilesEvents", New EnvDTE.ProjectItemsEvents()},
            {"SolutionItemsEvents", New EnvDTE.ProjectItemsEvents()}, {"SelectionEvents", New EnvDTE.SelectionEvents()},
            {"OutputWindowEvents", New EnvDTE.OutputWindowEvents()}, {"FindEvents", New EnvDTE.FindEvents()},
            {"TaskListEvents", New EnvDTE.TaskListEvents()}, {"WindowEvents", New EnvDTE.WindowEvents()},
            {"DocumentEvents", New EnvDTE.DocumentEvents()}, {"DTEEvents", New EnvDTE.DTEEvents()}}

        Public Sub New(ByVal dte As EnvDTE._DTE)
            m_DTE = dte
        End Sub

        Public Function GetEventSourceInstance(ByVal ItemName As String, ByVal EventSourceName As String) As Object
            If ItemName <> "EnvironmentEvents" OrElse Not m_Events.ContainsKey(EventSourceName) Then Return Nothing
            Return m_Events(EventSourceName)
        End Function

        Public Function GetGlobalInstance(ByVal Name As String) As Object
            Return If(Name = "DTE", m_DTE, Nothing)
        End Function
    End Class

End Namespace
