' Stand-in for the IDE's text editor (EnvDTE): not the IDE itself, only a plain text buffer with the
' points, selection and find that the macros in src/ call.
Imports System.Text

Namespace EnvDTE

    Public Enum vsPaneShowHow
        vsPaneShowCentered = 0
        vsPaneShowTop = 1
        vsPaneShowAsIs = 2
    End Enum

    Public Enum vsStartOfLineOptions
        vsStartOfLineOptionsFirstColumn = 0
        vsStartOfLineOptionsFirstText = 1
    End Enum

    ''' <summary>
    ''' A document's text. Lines end in one character (LF) inside; GetText reads them back with the
    ''' document's own line break. Every point made on it moves with the edits before it.
    ''' </summary>
    Public Class TextDocument
        Friend Text As String
        Friend Eol As String
        Friend Owner As Document
        Friend TopLine As Integer = 1
        Friend Collapsed As New List(Of TextPoint())
        Private ReadOnly m_Points As New List(Of WeakReference)
        Private m_Selection As TextSelection

        Friend Sub New(ByVal content As String)
            Eol = If(content.Contains(vbCrLf), vbCrLf, If(content.Contains(vbLf), vbLf, vbCrLf))
            Text = content.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        End Sub

        Public ReadOnly Property Selection() As TextSelection
            Get
                If m_Selection Is Nothing Then m_Selection = New TextSelection(Me)
                Return m_Selection
            End Get
        End Property

        Public ReadOnly Property StartPoint() As TextPoint
            Get
                Return New TextPoint(Me, 0)
            End Get
        End Property

        Public ReadOnly Property EndPoint() As TextPoint
            Get
                Return New TextPoint(Me, Text.Length)
            End Get
        End Property

        Public Function CreateEditPoint(Optional ByVal point As TextPoint = Nothing) As EditPoint
            Return New EditPoint(Me, If(point Is Nothing, 0, point.Pos))
        End Function

        Friend Sub Track(ByVal point As TextPoint)
            m_Points.Add(New WeakReference(point))
        End Sub

        Friend ReadOnly Property LineCount() As Integer
            Get
                Return Text.Split(ChrW(10)).Length
            End Get
        End Property

        Friend Function LineOf(ByVal pos As Integer) As Integer
            Dim line As Integer = 1
            For i As Integer = 0 To pos - 1
                If Text(i) = ChrW(10) Then line += 1
            Next
            Return line
        End Function

        Friend Function LineStart(ByVal line As Integer) As Integer
            Dim pos As Integer = 0
            For i As Integer = 2 To Math.Min(line, LineCount)
                pos = Text.IndexOf(ChrW(10), pos) + 1
            Next
            Return pos
        End Function

        Friend Function LineEnd(ByVal pos As Integer) As Integer
            Dim i As Integer = Text.IndexOf(ChrW(10), pos)
            Return If(i < 0, Text.Length, i)
        End Function

        Friend Function LineText(ByVal line As Integer) As String
            Dim s As Integer = LineStart(line)
            Return Text.Substring(s, LineEnd(s) - s)
        End Function

        Friend Function Clamp(ByVal pos As Integer) As Integer
            Return Math.Max(0, Math.Min(pos, Text.Length))
        End Function

        ''' <summary>Whether there is a blank or a tab at pos.</summary>
        Friend Function IsBlank(ByVal pos As Integer) As Boolean
            Return pos >= 0 AndAlso pos < Text.Length AndAlso (Text(pos) = " "c OrElse Text(pos) = vbTab)
        End Function

        Friend Function Read(ByVal a As Integer, ByVal b As Integer) As String
            Return Text.Substring(Math.Min(a, b), Math.Abs(b - a)).Replace(vbLf, Eol)
        End Function

        ''' <summary>Replaces the text between a and b; points after it move with the text. Returns where the new text ends.</summary>
        Friend Function Replace(ByVal a As Integer, ByVal b As Integer, ByVal newText As String) As Integer
            If a > b Then
                Dim t As Integer = a : a = b : b = t
            End If
            newText = newText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Text = Text.Substring(0, a) & newText & Text.Substring(b)
            Dim delta As Integer = newText.Length - (b - a)
            For Each w As WeakReference In m_Points.ToArray()
                Dim p As TextPoint = CType(w.Target, TextPoint)
                If p Is Nothing Then
                    m_Points.Remove(w)
                ElseIf p.Pos >= b AndAlso (p.Pos > a OrElse newText.Length > 0) Then
                    p.Pos += delta
                ElseIf p.Pos > a AndAlso newText.Length <> b - a Then
                    p.Pos = a
                End If
            Next
            If Owner IsNot Nothing Then Owner.m_Saved = False
            Return a + newText.Length
        End Function
    End Class

    ''' <summary>A position in a document: 1-based line and offset; a line break is one position.</summary>
    Public Class TextPoint
        Friend Doc As TextDocument
        Friend Pos As Integer

        Friend Sub New(ByVal doc As TextDocument, ByVal pos As Integer)
            Me.Doc = doc
            Me.Pos = doc.Clamp(pos)
            doc.Track(Me)
        End Sub

        Public ReadOnly Property Line() As Integer
            Get
                Return Doc.LineOf(Pos)
            End Get
        End Property

        Public ReadOnly Property LineCharOffset() As Integer
            Get
                Return Pos - Doc.LineStart(Line) + 1
            End Get
        End Property

        Public ReadOnly Property LineLength() As Integer
            Get
                Return Doc.LineText(Line).Length
            End Get
        End Property

        ''' <summary>The screen column, with tabs expanded to the next multiple of 4.</summary>
        Public ReadOnly Property DisplayColumn() As Integer
            Get
                Dim col As Integer = 1
                For Each c As Char In Doc.LineText(Line).Substring(0, LineCharOffset - 1)
                    ' Tab stops here are fixed at every 4 columns, while the IDE takes the tab
                    ' size from the editor settings for the document's language.
                    col = If(c = vbTab, ((col - 1) \ 4 + 1) * 4 + 1, col + 1)
                Next
                Return col
            End Get
        End Property

        Public Function CreateEditPoint() As EditPoint
            Return New EditPoint(Doc, Pos)
        End Function

        Public Function LessThan(ByVal point As TextPoint) As Boolean
            Return Pos < point.Pos
        End Function

        Public Function TryToShow(Optional ByVal how As vsPaneShowHow = vsPaneShowHow.vsPaneShowAsIs, Optional ByVal PointOrCount As Object = Nothing) As Boolean
            Select Case how
                Case vsPaneShowHow.vsPaneShowTop
                    Doc.TopLine = Line
                Case vsPaneShowHow.vsPaneShowCentered
                    Doc.TopLine = Math.Max(1, Line - TextPane.Height \ 2)
                Case Else
                    If Line < Doc.TopLine OrElse Line >= Doc.TopLine + TextPane.Height Then Doc.TopLine = Math.Max(1, Line - TextPane.Height + 1)
            End Select
            Return True
        End Function

        ''' <summary>The innermost code element of that kind around this point, read from the current text.</summary>
        Public ReadOnly Property CodeElement(ByVal Scope As vsCMElement) As CodeElement
            Get
                Return FileCodeModel.Around(New FileCodeModel(Doc).CodeElements, Me, Scope)
            End Get
        End Property

        ''' <summary>The point given, or the position that many characters on, kept within the text.</summary>
        Friend Function PosOf(ByVal PointOrCount As Object) As Integer
            Return Doc.Clamp(If(TypeOf PointOrCount Is TextPoint, CType(PointOrCount, TextPoint).Pos, Pos + CInt(PointOrCount)))
        End Function
    End Class

    Public Class VirtualPoint
        Inherits TextPoint

        Friend Sub New(ByVal doc As TextDocument, ByVal pos As Integer)
            MyBase.New(doc, pos)
        End Sub
    End Class

    ''' <summary>A point that moves and edits.</summary>
    Public Class EditPoint
        Inherits TextPoint

        Friend Sub New(ByVal doc As TextDocument, ByVal pos As Integer)
            MyBase.New(doc, pos)
        End Sub

        Friend Sub MoveTo(ByVal p As Integer)
            Pos = Doc.Clamp(p)
        End Sub

        Friend Sub MoveLines(ByVal count As Integer)
            Dim target As Integer = Math.Max(1, Math.Min(Doc.LineCount, Line + count))
            Dim s As Integer = Doc.LineStart(target)
            Pos = Math.Min(s + LineCharOffset - 1, Doc.LineEnd(s))
        End Sub

        Public Sub CharRight(Optional ByVal Count As Integer = 1)
            MoveTo(Pos + Count)
        End Sub

        Public Sub CharLeft(Optional ByVal Count As Integer = 1)
            MoveTo(Pos - Count)
        End Sub

        Public Sub LineDown(Optional ByVal Count As Integer = 1)
            MoveLines(Count)
        End Sub

        Public Sub LineUp(Optional ByVal Count As Integer = 1)
            MoveLines(-Count)
        End Sub

        Public Sub StartOfLine()
            Pos = Doc.LineStart(Line)
        End Sub

        Public Sub EndOfLine()
            Pos = Doc.LineEnd(Pos)
        End Sub

        Public Sub MoveToPoint(ByVal Point As TextPoint)
            MoveTo(Point.Pos)
        End Sub

        Public Sub MoveToLineAndOffset(ByVal Line As Integer, ByVal Offset As Integer)
            Dim s As Integer = Doc.LineStart(Line)
            MoveTo(Math.Min(s + Offset - 1, Doc.LineEnd(s)))
        End Sub

        Public Function GetText(ByVal PointOrCount As Object) As String
            Return Doc.Read(Pos, PosOf(PointOrCount))
        End Function

        Public Sub Insert(ByVal Text As String)
            Pos = Doc.Replace(Pos, Pos, Text)
        End Sub

        Public Sub Delete(ByVal PointOrCount As Object)
            Doc.Replace(Pos, PosOf(PointOrCount), "")
        End Sub

        ''' <summary>Removes the blanks and tabs on both sides of the point on its line.</summary>
        Public Sub DeleteWhitespace(Optional ByVal Direction As Integer = 0)
            ' Direction is ignored, so blanks and tabs on both sides within the line are always
            ' removed; in EnvDTE, vsWhitespaceOptionsVertical removes blank lines instead.
            Dim a As Integer = Pos, b As Integer = Pos
            While Doc.IsBlank(a - 1)
                a -= 1
            End While
            While Doc.IsBlank(b)
                b += 1
            End While
            Doc.Replace(a, b, "")
            Pos = a
        End Sub

        Public Sub PadToColumn(ByVal Column As Integer)
            If DisplayColumn < Column Then Insert(New String(" "c, Column - DisplayColumn))
        End Sub

        Public Sub OutlineSection(ByVal PointOrCount As Object)
            ' Outlining here only records the two edit points in Collapsed, and they move with
            ' later edits; nothing is folded, unlike the IDE, which hides the range in the editor.
            Doc.Collapsed.Add({CreateEditPoint(), New EditPoint(Doc, PosOf(PointOrCount))})
        End Sub
    End Class

    ''' <summary>The caret and the selection of a document: an anchor and an active point.</summary>
    Public Class TextSelection
        Private ReadOnly m_Doc As TextDocument
        Private ReadOnly m_Anchor As EditPoint
        Private ReadOnly m_Active As EditPoint
        ''' <summary>
        ''' Copy and Paste share this one string across all documents instead of the system
        ''' clipboard that the IDE uses.
        ''' </summary>
        Friend Shared Clipboard As String = ""

        Friend Sub New(ByVal doc As TextDocument)
            m_Doc = doc
            m_Anchor = New EditPoint(doc, 0)
            m_Active = New EditPoint(doc, 0)
        End Sub

        Public ReadOnly Property Parent() As TextDocument
            Get
                Return m_Doc
            End Get
        End Property

        Public ReadOnly Property ActivePoint() As VirtualPoint
            Get
                Return New VirtualPoint(m_Doc, m_Active.Pos)
            End Get
        End Property

        Public ReadOnly Property AnchorPoint() As VirtualPoint
            Get
                Return New VirtualPoint(m_Doc, m_Anchor.Pos)
            End Get
        End Property

        Public ReadOnly Property TopPoint() As VirtualPoint
            Get
                Return New VirtualPoint(m_Doc, Math.Min(m_Anchor.Pos, m_Active.Pos))
            End Get
        End Property

        Public ReadOnly Property BottomPoint() As VirtualPoint
            Get
                Return New VirtualPoint(m_Doc, Math.Max(m_Anchor.Pos, m_Active.Pos))
            End Get
        End Property

        Public ReadOnly Property BottomLine() As Integer
            Get
                Return BottomPoint.Line
            End Get
        End Property

        Friend ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Anchor.Pos = m_Active.Pos
            End Get
        End Property

        Friend Sub Select2(ByVal anchor As Integer, ByVal active As Integer)
            m_Anchor.MoveTo(anchor)
            m_Active.MoveTo(active)
        End Sub

        Private Sub Moved(ByVal extend As Boolean)
            If Not extend Then m_Anchor.Pos = m_Active.Pos
        End Sub

        Public Property Text() As String
            Get
                Return m_Doc.Read(m_Anchor.Pos, m_Active.Pos)
            End Get
            Set(ByVal value As String)
                Insert(value)
            End Set
        End Property

        ''' <summary>Replaces the selection with the text and puts the caret after it.</summary>
        Public Sub Insert(ByVal Text As String, Optional ByVal Flags As Integer = 1)
            ' Flags is ignored, so the caret always ends after the new text; the IDE honours
            ' vsInsertFlags, for example keeping the new text selected.
            Dim e As Integer = m_Doc.Replace(TopPoint.Pos, BottomPoint.Pos, Text)
            Select2(e, e)
        End Sub

        Public Sub Delete(Optional ByVal Count As Integer = 1)
            If IsEmpty Then m_Active.CharRight(Count)
            Insert("")
        End Sub

        Public Sub NewLine(Optional ByVal Count As Integer = 1)
            Dim line As String = m_Doc.LineText(m_Active.Line)
            ' Count is ignored, so one line break is inserted, copying the line's leading blanks
            ' and tabs up to the caret; the IDE inserts Count line breaks.
            Insert(vbLf & line.Substring(0, Math.Min(m_Active.LineCharOffset - 1, line.Length - line.TrimStart(" "c, vbTab(0)).Length)))
        End Sub

        Public Sub SelectAll()
            Select2(0, m_Doc.Text.Length)
        End Sub

        Public Sub SelectLine()
            Dim s As Integer = m_Doc.LineStart(m_Active.Line)
            Select2(s, Math.Min(m_Doc.LineEnd(s) + 1, m_Doc.Text.Length))
        End Sub

        Public Sub Collapse()
            Moved(False)
        End Sub

        Public Sub CharLeft(Optional ByVal Extend As Boolean = False, Optional ByVal Count As Integer = 1)
            m_Active.CharLeft(Count)
            Moved(Extend)
        End Sub

        Public Sub CharRight(Optional ByVal Extend As Boolean = False, Optional ByVal Count As Integer = 1)
            m_Active.CharRight(Count)
            Moved(Extend)
        End Sub

        Public Sub LineDown(Optional ByVal Extend As Boolean = False, Optional ByVal Count As Integer = 1)
            m_Active.LineDown(Count)
            Moved(Extend)
        End Sub

        Public Sub StartOfLine(Optional ByVal Where As vsStartOfLineOptions = vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn, Optional ByVal Extend As Boolean = False)
            m_Active.StartOfLine()
            If Where = vsStartOfLineOptions.vsStartOfLineOptionsFirstText Then
                While m_Doc.IsBlank(m_Active.Pos)
                    m_Active.Pos += 1
                End While
            End If
            Moved(Extend)
        End Sub

        Public Sub EndOfLine(Optional ByVal Extend As Boolean = False)
            m_Active.EndOfLine()
            Moved(Extend)
        End Sub

        Public Sub StartOfDocument(Optional ByVal Extend As Boolean = False)
            m_Active.Pos = 0
            Moved(Extend)
        End Sub

        Public Sub EndOfDocument(Optional ByVal Extend As Boolean = False)
            m_Active.Pos = m_Doc.Text.Length
            Moved(Extend)
        End Sub

        Public Sub MoveToPoint(ByVal Point As TextPoint, Optional ByVal Extend As Boolean = False)
            m_Active.MoveTo(Point.Pos)
            Moved(Extend)
        End Sub

        Public Sub MoveToLineAndOffset(ByVal Line As Integer, ByVal Offset As Integer, Optional ByVal Extend As Boolean = False)
            m_Active.MoveToLineAndOffset(Line, Offset)
            Moved(Extend)
        End Sub

        Public Sub GotoLine(ByVal Line As Integer, Optional ByVal [Select] As Boolean = False)
            MoveToLineAndOffset(Line, 1)
            If [Select] Then SelectLine()
        End Sub

        Public Sub Copy()
            Clipboard = Text
        End Sub

        Public Sub Paste()
            Insert(Clipboard)
        End Sub

        Public Sub OutlineSection()
            m_Doc.Collapsed.Add({TopPoint.CreateEditPoint(), BottomPoint.CreateEditPoint()})
        End Sub

        ''' <summary>Re-indents the selected lines by their VB block depth, 4 blanks a level.</summary>
        Public Sub SmartFormat()
            ' Formatting here knows only VB blocks, through FileCodeModel.BlockMove, and indents 4
            ' blanks per level; the IDE uses the language service's formatter and the user's
            ' indent settings.
            Dim depth As Integer = 0, top As Integer = TopPoint.Line
            Dim last As Integer = BottomPoint.Line - If(BottomPoint.LineCharOffset = 1 AndAlso BottomPoint.Line > top, 1, 0)
            For line As Integer = 1 To last
                Dim s As String = m_Doc.LineText(line).Trim()
                Dim move As Integer() = FileCodeModel.BlockMove(s, If(line < m_Doc.LineCount, m_Doc.LineText(line + 1), ""))
                Dim own As Integer = Math.Max(0, depth + move(0))
                If line >= top AndAlso s <> "" Then
                    Dim a As Integer = m_Doc.LineStart(line)
                    Dim indent As Integer = m_Doc.LineText(line).Length - m_Doc.LineText(line).TrimStart().Length
                    m_Doc.Replace(a, a + indent, New String(" "c, 4 * own))
                End If
                depth = Math.Max(0, depth + move(1))
            Next
        End Sub
    End Class

    Public Class TextPane
        ''' <summary>
        ''' Fixed at 30 lines, while in the IDE a pane's height depends on the window size.
        ''' </summary>
        Friend Const Height As Integer = 30
        Private ReadOnly m_Doc As TextDocument

        Friend Sub New(ByVal doc As TextDocument)
            m_Doc = doc
        End Sub

        Public ReadOnly Property StartPoint() As TextPoint
            Get
                Return New TextPoint(m_Doc, m_Doc.LineStart(m_Doc.TopLine))
            End Get
        End Property

        Public Function TryToShow(ByVal Point As TextPoint, Optional ByVal How As vsPaneShowHow = vsPaneShowHow.vsPaneShowAsIs, Optional ByVal PointOrCount As Object = Nothing) As Boolean
            ' PointOrCount is ignored here, while the IDE can use it to try to show a whole range.
            Return Point.TryToShow(How)
        End Function
    End Class

    Public Class TextWindow
        Private ReadOnly m_Doc As TextDocument

        Friend Sub New(ByVal doc As TextDocument)
            m_Doc = doc
        End Sub

        Public ReadOnly Property ActivePane() As TextPane
            Get
                Return New TextPane(m_Doc)
            End Get
        End Property
    End Class

End Namespace
