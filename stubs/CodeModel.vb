' Stand-in for the IDE's code model (EnvDTE): not the IDE itself, only a plain reader of VB source that
' finds the namespaces, types and Sub/Function/Property blocks of a document's current text.
Imports System.Text.RegularExpressions

Namespace EnvDTE

    Public Enum vsCMElement
        vsCMElementOther = 0
        vsCMElementClass = 1
        vsCMElementFunction = 2
        vsCMElementProperty = 4
        vsCMElementNamespace = 5
        vsCMElementParameter = 6
        vsCMElementInterface = 8
        vsCMElementDelegate = 9
        vsCMElementEnum = 10
        vsCMElementStruct = 11
        vsCMElementModule = 16
    End Enum

    Public Enum vsCMPart
        vsCMPartName = 1
        vsCMPartAttributes = 2
        vsCMPartHeader = 4
        vsCMPartWhole = 8
        vsCMPartBody = 16
        vsCMPartWholeWithAttributes = 32
    End Enum

    Public Enum vsCMAccess
        vsCMAccessPublic = 1
        vsCMAccessPrivate = 2
        vsCMAccessProject = 4
        vsCMAccessProtected = 8
        vsCMAccessProjectOrProtected = 12
    End Enum

    Public Enum vsCMTypeRef
        vsCMTypeRefOther = 0
        vsCMTypeRefString = 3
    End Enum

    ''' <summary>
    ''' Declarations are found by matching each logical line against regular expressions, so fields,
    ''' events, delegates and operators never appear here, whereas the IDE's code model lists fields
    ''' as CodeVariable elements.
    ''' </summary>
    Public Class FileCodeModel
        Private Shared ReadOnly Decl As New Regex(
            "^\s*(?:<[^>]*>\s*)*(?<mods>(?:(?:Public|Private|Friend|Protected|Shared|Overrides|Overridable|MustOverride|NotOverridable|Overloads|Shadows|ReadOnly|WriteOnly|Default|Partial|MustInherit|NotInheritable|Static|Async|Iterator)\s+)*)(?<kw>Namespace|Module|Class|Structure|Interface|Enum|Sub|Function|Property)\s+(?<name>[\w.\[\]]+)(?<rest>.*)$",
            RegexOptions.IgnoreCase)
        Private Shared ReadOnly Accessor As New Regex("^((Public|Private|Friend|Protected)\s+)*(Get|Set)\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Opener As New Regex("^(For|Do|While|Select|Try|With|SyncLock|Using)\b|^If\b.*\bThen$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Closer As New Regex("^(End\s+\w+|Next|Loop|Wend)\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Middle As New Regex("^(Else|ElseIf|Catch|Finally|Case)\b", RegexOptions.IgnoreCase)
        Private ReadOnly m_Doc As TextDocument

        Friend Sub New(ByVal doc As TextDocument)
            m_Doc = doc
        End Sub

        ''' <summary>The file's elements, read afresh from the current text.</summary>
        Public ReadOnly Property CodeElements() As CodeElements
            Get
                Dim top As New CodeElements()
                Dim open As New Stack(Of CodeElement)
                Dim line As Integer = 1
                While line <= m_Doc.LineCount
                    Dim first As Integer = line
                    Dim code As String = "", offs As New List(Of Integer)
                    Do
                        Dim t As String = StripComment(m_Doc.LineText(line))
                        Dim more As Boolean = t.TrimEnd().EndsWith(" _") OrElse t.Trim() = "_"
                        If more Then t = t.Substring(0, t.LastIndexOf("_"c))
                        Dim start As Integer = m_Doc.LineStart(line)
                        code &= t
                        offs.AddRange(Enumerable.Range(start, t.Length))
                        line += 1
                        If Not more OrElse line > m_Doc.LineCount Then Exit Do
                    Loop
                    Dim inner As CodeElement = If(open.Count > 0, open.Peek(), Nothing)
                    ' Lines inside an Enum are never read as declarations, so an enum's Members
                    ' stays empty here, while the IDE lists each enum member as a CodeVariable.
                    Dim m As Match = Decl.Match(code)
                    If inner IsNot Nothing AndAlso Regex.IsMatch(code.Trim(), "^End\s+" & inner.Keyword & "$", RegexOptions.IgnoreCase) Then
                        inner.m_End = New TextPoint(m_Doc, m_Doc.LineEnd(m_Doc.LineStart(first)))
                        inner.m_BodyEnd = New TextPoint(m_Doc, m_Doc.LineStart(first))
                        open.Pop()
                    ElseIf m.Success AndAlso (inner Is Nothing OrElse inner.IsCodeType AndAlso inner.Kind <> vsCMElement.vsCMElementEnum OrElse inner.Kind = vsCMElement.vsCMElementNamespace) Then
                        Dim e As CodeElement = NewElement(m, code, offs, first, line, inner)
                        If inner Is Nothing Then top.Add(e) Else inner.m_Members.Add(e)
                        If e.m_End Is Nothing Then open.Push(e)
                    End If
                End While
                For Each e As CodeElement In open
                    e.m_End = New TextPoint(m_Doc, m_Doc.Text.Length)
                    e.m_BodyEnd = e.m_End
                Next
                Return top
            End Get
        End Property

        Private Function NewElement(ByVal m As Match, ByVal code As String, ByVal offs As List(Of Integer), ByVal first As Integer, ByVal after As Integer, ByVal inner As CodeElement) As CodeElement
            Dim kw As String = m.Groups("kw").Value, mods As String = m.Groups("mods").Value.ToLower()
            Dim kind As vsCMElement = CType([Enum].Parse(GetType(vsCMElement), "vsCMElement" & If(kw.ToLower() = "sub", "Function", If(kw.ToLower() = "structure", "Struct", kw)), True), vsCMElement)
            Dim e As CodeElement
            Select Case kind
                Case vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementProperty
                    e = New CodeFunction()
                Case vsCMElement.vsCMElementNamespace
                    e = New CodeNamespace()
                Case Else
                    e = New CodeType()
            End Select
            e.Kind = kind
            e.Keyword = kw
            e.Name = m.Groups("name").Value
            e.IsSub = kw.ToLower() = "sub"
            e.Access = If(mods.Contains("private"), vsCMAccess.vsCMAccessPrivate, If(mods.Contains("protected friend"), vsCMAccess.vsCMAccessProjectOrProtected,
                       If(mods.Contains("protected"), vsCMAccess.vsCMAccessProtected, If(mods.Contains("friend") OrElse (e.IsCodeType AndAlso Not mods.Contains("public")), vsCMAccess.vsCMAccessProject, vsCMAccess.vsCMAccessPublic))))
            e.m_WithAttributes = New TextPoint(m_Doc, m_Doc.LineStart(first))
            Dim headerLine As Integer = m_Doc.LineOf(offs(If(m.Groups("mods").Length > 0, m.Groups("mods").Index, m.Groups("kw").Index)))
            e.m_Header = New TextPoint(m_Doc, m_Doc.LineStart(headerLine))
            e.m_HeaderEnd = New TextPoint(m_Doc, m_Doc.LineEnd(offs(offs.Count - 1)))
            e.m_Body = New TextPoint(m_Doc, m_Doc.LineStart(after))
            If e.Kind = vsCMElement.vsCMElementFunction OrElse e.Kind = vsCMElement.vsCMElementProperty Then
                Dim rest As Group = m.Groups("rest")
                Dim i As Integer = rest.Index + rest.Value.IndexOf("(")
                If rest.Value.TrimStart().StartsWith("(") Then
                    If Regex.IsMatch(rest.Value, "^\s*\(\s*Of\s", RegexOptions.IgnoreCase) Then i = code.IndexOf("(", Close(code, i) + 1)
                    AddParameters(e, code, offs, i + 1, Close(code, i))
                End If
                Dim isBlock As Boolean = Not mods.Contains("mustoverride") AndAlso (inner Is Nothing OrElse inner.Kind <> vsCMElement.vsCMElementInterface)
                If isBlock AndAlso e.Kind = vsCMElement.vsCMElementProperty Then
                    Dim n As Integer = after
                    While n < m_Doc.LineCount AndAlso m_Doc.LineText(n).Trim() = ""
                        n += 1
                    End While
                    isBlock = Not IsAutoProperty(kw, mods, If(n <= m_Doc.LineCount, m_Doc.LineText(n), ""))
                End If
                If Not isBlock Then
                    e.m_End = e.m_HeaderEnd
                    e.m_BodyEnd = e.m_HeaderEnd
                End If
            End If
            Return e
        End Function

        ''' <summary>Follows one character of code: in or out of a string, in or out of brackets.</summary>
        Private Shared Sub Track(ByVal c As Char, ByRef depth As Integer, ByRef quoted As Boolean)
            If c = """"c Then quoted = Not quoted
            If Not quoted AndAlso (c = "("c OrElse c = "{"c) Then depth += 1
            If Not quoted AndAlso (c = ")"c OrElse c = "}"c) Then depth -= 1
        End Sub

        Private Function Close(ByVal code As String, ByVal open As Integer) As Integer
            Dim depth As Integer = 0, quoted As Boolean = False
            For i As Integer = open To code.Length - 1
                Track(code(i), depth, quoted)
                If depth = 0 Then Return i
            Next
            Return code.Length
        End Function

        Private Sub AddParameters(ByVal e As CodeElement, ByVal code As String, ByVal offs As List(Of Integer), ByVal a As Integer, ByVal b As Integer)
            Dim start As Integer = a, depth As Integer = 0, quoted As Boolean = False
            For i As Integer = a To b
                Dim c As Char = If(i < b, code(i), ","c)
                Track(c, depth, quoted)
                If c = ","c AndAlso depth = 0 AndAlso Not quoted Then
                    Dim text As String = code.Substring(start, i - start)
                    If text.Trim() <> "" Then
                        Dim s As Integer = start + text.Length - text.TrimStart().Length
                        Dim p As New CodeParameter()
                        p.Kind = vsCMElement.vsCMElementParameter
                        p.Name = Regex.Match(text, "^\s*((Optional|ByVal|ByRef|ParamArray)\s+)*\[?(?<n>\w+)", RegexOptions.IgnoreCase).Groups("n").Value
                        p.Type = New CodeTypeRef()
                        ' Only String is told apart here: every other type gives vsCMTypeRefOther,
                        ' while the IDE gives Integer, Boolean and the other base types their own
                        ' kinds.
                        Dim t As String = Regex.Match(text, "\bAs\s+(?:New\s+)?([\w.]+)", RegexOptions.IgnoreCase).Groups(1).Value.ToLower()
                        p.Type.TypeKind = If(t = "string" OrElse t = "system.string", vsCMTypeRef.vsCMTypeRefString, vsCMTypeRef.vsCMTypeRefOther)
                        p.m_Header = New TextPoint(m_Doc, offs(s))
                        p.m_WithAttributes = p.m_Header
                        p.m_End = New TextPoint(m_Doc, offs(s + text.Trim().Length - 1) + 1)
                        e.m_Parameters.Add(p)
                    End If
                    start = i + 1
                End If
            Next
        End Sub

        Friend Shared Function StripComment(ByVal line As String) As String
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                If line(i) = """"c Then quoted = Not quoted
                If Not quoted AndAlso (line(i) = "'"c OrElse Regex.IsMatch(line.Substring(i), "^REM\b", RegexOptions.IgnoreCase) AndAlso line.Substring(0, i).Trim() = "") Then Return line.Substring(0, i)
            Next
            Return line
        End Function

        ''' <summary>How a line moves the block depth: {for the line itself, for the lines after it}.</summary>
        Friend Shared Function BlockMove(ByVal line As String, ByVal nextLine As String) As Integer()
            Dim s As String = StripComment(line).Trim()
            If Closer.IsMatch(s) Then Return {-1, -1}
            If Middle.IsMatch(s) Then Return {-1, 0}
            Dim m As Match = Decl.Match(s)
            If m.Success Then
                Dim mods As String = m.Groups("mods").Value.ToLower()
                If mods.Contains("mustoverride") OrElse IsAutoProperty(m.Groups("kw").Value, mods, nextLine) Then Return {0, 0}
                Return {0, 1}
            End If
            If Opener.IsMatch(s) OrElse Accessor.IsMatch(s) AndAlso Not s.Contains("=") Then Return {0, 1}
            Return {0, 0}
        End Function

        ''' <summary>A Property line with no Get or Set on the line after it, and not ReadOnly or WriteOnly, has no block.</summary>
        Private Shared Function IsAutoProperty(ByVal kw As String, ByVal mods As String, ByVal nextLine As String) As Boolean
            Return kw.ToLower() = "property" AndAlso Not mods.Contains("readonly") AndAlso Not mods.Contains("writeonly") AndAlso Not Accessor.IsMatch(nextLine.Trim())
        End Function

        Friend Shared Function Around(ByVal elts As CodeElements, ByVal point As TextPoint, ByVal kind As vsCMElement) As CodeElement
            For Each e As CodeElement In elts
                If e.m_WithAttributes.Pos <= point.Pos AndAlso point.Pos <= e.m_End.Pos Then
                    Dim found As CodeElement = Around(e.m_Members, point, kind)
                    If found Is Nothing AndAlso e.Kind = kind Then found = e
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>Code model elements: 1-based, and also found by name.</summary>
    Public Class CodeElements
        Inherits OneBased(Of CodeElement)

        Protected Overrides Function Named(ByVal name As String) As CodeElement
            Dim e As CodeElement = Find(Function(x) x.Name = name)
            If e Is Nothing Then Throw New ArgumentException("No code element named " & name)
            Return e
        End Function
    End Class

    Public Class CodeTypeRef
        Public Property TypeKind As vsCMTypeRef
    End Class

    Public Class CodeElement
        Friend Keyword As String
        Friend IsSub As Boolean
        Friend m_WithAttributes, m_Header, m_HeaderEnd, m_Body, m_BodyEnd, m_End As TextPoint
        Friend ReadOnly m_Members As New CodeElements()
        Friend ReadOnly m_Parameters As New CodeElements()

        Public Property Name As String
        Public Property Kind As vsCMElement
        Public Property Access As vsCMAccess
        ''' <summary>
        ''' Only parameters get a Type here; on functions and properties it stays Nothing, while the
        ''' IDE's CodeFunction.Type is the return type.
        ''' </summary>
        Public Property Type As CodeTypeRef

        Public ReadOnly Property IsCodeType() As Boolean
            Get
                Return TypeOf Me Is CodeType
            End Get
        End Property

        Public ReadOnly Property Members() As CodeElements
            Get
                Return m_Members
            End Get
        End Property

        Public ReadOnly Property Parameters() As CodeElements
            Get
                Return m_Parameters
            End Get
        End Property

        ''' <summary>
        ''' vsCMPartName, vsCMPartAttributes, vsCMPartHeader and vsCMPartWhole all give the start of
        ''' the header's first line here, while the IDE's vsCMPartName start point lies at the name
        ''' itself.
        ''' </summary>
        Public Function GetStartPoint(Optional ByVal Part As vsCMPart = vsCMPart.vsCMPartWholeWithAttributes) As TextPoint
            Select Case Part
                Case vsCMPart.vsCMPartWholeWithAttributes
                    Return m_WithAttributes
                Case vsCMPart.vsCMPartBody
                    Return m_Body
                Case Else
                    Return m_Header
            End Select
        End Function

        ''' <summary>
        ''' Every part other than Header and Body gives the end of the whole element here, so
        ''' vsCMPartName ends after the End line rather than after the name, as it does in the IDE.
        ''' </summary>
        Public Function GetEndPoint(Optional ByVal Part As vsCMPart = vsCMPart.vsCMPartWholeWithAttributes) As TextPoint
            Select Case Part
                Case vsCMPart.vsCMPartHeader
                    Return m_HeaderEnd
                Case vsCMPart.vsCMPartBody
                    Return m_BodyEnd
                Case Else
                    Return m_End
            End Select
        End Function
    End Class

    Public Class CodeType
        Inherits CodeElement
    End Class

    Public Class CodeNamespace
        Inherits CodeElement
    End Class

    Public Class CodeFunction
        Inherits CodeElement
    End Class

    Public Class CodeParameter
        Inherits CodeElement
    End Class

End Namespace
