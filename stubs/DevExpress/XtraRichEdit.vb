' Stand-in for DevExpress, written for this project: the RichEditDocumentServer document model that its
' SupportingTableReporter fills and saves as a .docx.
Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit.API.Native

Namespace DevExpress.XtraRichEdit

    Public Enum DocumentFormat
        OpenXml
    End Enum

    Public Class RichEditDocumentServer
        Implements IDisposable

        Public ReadOnly Property Document As New Document()

        ''' <summary>Writes the document as a Word .docx (the one format here).</summary>
        Public Sub SaveDocument(fileName As String, format As DocumentFormat)
            OpenXmlExport.Save(Document, fileName)
        End Sub

        ' The server holds no files or handles.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit.API.Native

    ''' <summary>
    ''' An offset in the document: every character counts one, and so does the mark ending each
    ''' paragraph, table-cell paragraphs included, in reading order.
    ''' </summary>
    Public Class DocumentPosition
        Friend ReadOnly Offset As Integer

        Friend Sub New(offset As Integer)
            Me.Offset = offset
        End Sub
    End Class

    Public Class DocumentRange
        Friend Sub New(start As Integer, [end] As Integer)
            Me.Start = New DocumentPosition(start)
            Me.End = New DocumentPosition([end])
        End Sub

        Public ReadOnly Property Start As DocumentPosition
        Public ReadOnly Property [End] As DocumentPosition
    End Class

    ''' <summary>Formatting to give a range; only the values set are applied, at EndUpdateCharacters.</summary>
    Public Class CharacterProperties
        Friend ReadOnly Range As DocumentRange

        Friend Sub New(range As DocumentRange)
            Me.Range = range
        End Sub

        Public Property FontSize As Single?
        Public Property ForeColor As Color?
        Public Property Bold As Boolean?
    End Class

    Public Class ParagraphStyle
        Friend Sub New()
        End Sub

        Public Property Name As String
        Public Property FontSize As Single?
        Public Property ForeColor As Color?
        ''' <summary>0 is body text; 1 to 9 are heading levels, which a TOC field collects.</summary>
        Public Property OutlineLevel As Integer?
    End Class

    Public Class ParagraphStyleCollection
        Friend ReadOnly Styles As New List(Of ParagraphStyle)

        ''' <summary>The style of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As ParagraphStyle
            Get
                Return Styles.FirstOrDefault(Function(s) s.Name = name)
            End Get
        End Property

        Public Function CreateNew() As ParagraphStyle
            Return New ParagraphStyle()
        End Function

        Public Sub Add(style As ParagraphStyle)
            Styles.Add(style)
        End Sub
    End Class

    Friend Class DocChar
        Friend Ch As Char
        Friend FontSize As Single?
        Friend ForeColor As Color?
        Friend Bold As Boolean?
        ''' <summary>Set on the one character that stands for a field.</summary>
        Friend Field As Field

        Friend Function SameLook(other As DocChar) As Boolean
            Return Nullable.Equals(FontSize, other.FontSize) AndAlso Nullable.Equals(ForeColor, other.ForeColor) AndAlso Nullable.Equals(Bold, other.Bold)
        End Function
    End Class

    Public Class Paragraph
        Friend ReadOnly Chars As New List(Of DocChar)
        ''' <summary>The body or table cell that holds it.</summary>
        Friend Owner As List(Of Object)
        ''' <summary>Its place among all paragraphs; kept by the Document.</summary>
        Friend Index As Integer
        Friend DirectOutlineLevel As Integer?

        Public Property Style As ParagraphStyle

        ''' <summary>Its own level if one was set, else its style's.</summary>
        Public Property OutlineLevel As Integer
            Get
                Return If(DirectOutlineLevel, If(Style?.OutlineLevel, 0))
            End Get
            Set(level As Integer)
                DirectOutlineLevel = level
            End Set
        End Property

        Friend ReadOnly Property Length As Integer
            Get
                Return Chars.Count + 1
            End Get
        End Property
    End Class

    Public Class ParagraphCollection
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Paragraph
            Get
                Return _doc.AllParagraphs()(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _doc.AllParagraphs().Count
            End Get
        End Property

        Public Function [Get](position As DocumentPosition) As Paragraph
            Dim para As Paragraph = Nothing
            _doc.Locate(position.Offset, para, 0)
            Return para
        End Function
    End Class

    Public Class TableCell
        Private ReadOnly _doc As Document
        Friend ReadOnly Paragraphs As New List(Of Object)

        Friend Sub New(doc As Document)
            _doc = doc
            doc.NewParagraph(Paragraphs)
        End Sub

        Public ReadOnly Property Range As DocumentRange
            Get
                Dim first = CType(Paragraphs(0), Paragraph), last = CType(Paragraphs(Paragraphs.Count - 1), Paragraph)
                Return New DocumentRange(_doc.StartOf(first), _doc.StartOf(last) + last.Chars.Count)
            End Get
        End Property
    End Class

    Public Class TableRow
        Public ReadOnly Property Cells As New List(Of TableCell)
    End Class

    Public Class Table
        Friend Sub New(doc As Document, rowCount As Integer, columnCount As Integer)
            For r = 1 To rowCount
                Dim row As New TableRow()
                For c = 1 To columnCount
                    row.Cells.Add(New TableCell(doc))
                Next
                Rows.Add(row)
            Next
        End Sub

        Public ReadOnly Property Rows As New List(Of TableRow)
    End Class

    Public Class TableCollection
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        ''' <summary>A table of empty cells, put before the paragraph at the position (split there if mid-paragraph).</summary>
        Public Function Create(position As DocumentPosition, rowCount As Integer, columnCount As Integer) As Table
            Return _doc.InsertTable(position.Offset, rowCount, columnCount)
        End Function
    End Class

    Public Class FieldCollection
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        ''' <summary>A field with that code (e.g. TOC \o "1-2" \h); its result is made by UpdateAllFields.</summary>
        Public Sub Create(position As DocumentPosition, code As String)
            _doc.InsertField(position.Offset, code)
        End Sub
    End Class

    Friend Class TocEntry
        Friend Text As String
        Friend Level As Integer
        Friend Page As Integer
        Friend Target As Paragraph
    End Class

    Friend Class Field
        Friend Code As String
        ''' <summary>A table of contents' lines after UpdateAllFields; Nothing for other fields.</summary>
        Friend Entries As List(Of TocEntry)

        Friend ReadOnly Property Hyperlinks As Boolean
            Get
                Return Regex.IsMatch(Code, "\\h\b")
            End Get
        End Property

        ' A TOC lists the paragraphs with text whose outline level lies in its \o range (1-9 without
        ' one). A paragraph's page counts the page breaks before its first character: there is no
        ' layout here, so a page that overflows on its own is not seen.
        Friend Sub Update(paragraphs As List(Of Paragraph))
            If Not Regex.IsMatch(Code, "^\s*TOC\b", RegexOptions.IgnoreCase) Then Return
            Dim levels = Regex.Match(Code, "\\o\s+""(\d)-(\d)""")
            Dim low = If(levels.Success, CInt(levels.Groups(1).Value), 1), high = If(levels.Success, CInt(levels.Groups(2).Value), 9)
            Entries = New List(Of TocEntry)
            Dim page = 1
            For Each para In paragraphs
                Dim text As New StringBuilder()
                Dim firstPage = page
                For Each c In para.Chars
                    If c.Ch = ControlChars.FormFeed Then
                        page += 1
                    ElseIf c.Field Is Nothing Then
                        If text.Length = 0 Then firstPage = page
                        text.Append(c.Ch)
                    End If
                Next
                Dim title = text.ToString().Trim()
                If title <> "" AndAlso para.OutlineLevel >= low AndAlso para.OutlineLevel <= high Then
                    Entries.Add(New TocEntry With {.Text = title, .Level = para.OutlineLevel, .Page = firstPage, .Target = para})
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Paragraphs and tables in reading order. The document always ends with a paragraph, and
    ''' Range.End is the end of its text, where AppendText writes. A line break in inserted text
    ''' ends the paragraph; Chr(12) is a page break.
    ''' </summary>
    Public Class Document
        Private Const FieldMark As Char = ChrW(&HFFFC)
        Friend ReadOnly Body As New List(Of Object)
        Private _all As List(Of Paragraph)
        ' Start positions of the first _known paragraphs; the rest are worked out when asked for.
        Private ReadOnly _starts As New List(Of Integer)
        Private _known As Integer

        Friend Sub New()
            ParagraphStyles.Add(New ParagraphStyle With {.Name = "Normal"})
            NewParagraph(Body)
            Paragraphs = New ParagraphCollection(Me)
            Tables = New TableCollection(Me)
            Fields = New FieldCollection(Me)
        End Sub

        Public ReadOnly Property ParagraphStyles As New ParagraphStyleCollection()
        Public ReadOnly Property Paragraphs As ParagraphCollection
        Public ReadOnly Property Tables As TableCollection
        Public ReadOnly Property Fields As FieldCollection
        Public Property CaretPosition As DocumentPosition

        Public ReadOnly Property Range As DocumentRange
            Get
                Dim all = AllParagraphs(), last = all(all.Count - 1)
                Return New DocumentRange(0, StartOf(last) + last.Chars.Count)
            End Get
        End Property

        ' No view or layout here to hold back while the document is filled.
        Public Sub BeginUpdate()
        End Sub

        Public Sub EndUpdate()
        End Sub

        Public Function AppendText(text As String) As DocumentRange
            Return InsertText(Range.End, text)
        End Function

        Public Function InsertText(position As DocumentPosition, text As String) As DocumentRange
            Dim para As Paragraph = Nothing, offset As Integer
            Locate(position.Offset, para, offset)
            Dim normalized = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            For Each ch In normalized
                If ch = ControlChars.Lf Then
                    para = Split(para, offset)
                    offset = 0
                Else
                    para.Chars.Insert(offset, New DocChar With {.Ch = ch})
                    offset += 1
                End If
            Next
            Edited(para)
            Return New DocumentRange(position.Offset, position.Offset + normalized.Length)
        End Function

        Public Function BeginUpdateCharacters(range As DocumentRange) As CharacterProperties
            Return New CharacterProperties(range)
        End Function

        Public Sub EndUpdateCharacters(properties As CharacterProperties)
            Dim all = AllParagraphs()
            Dim para As Paragraph = Nothing, offset As Integer
            Locate(properties.Range.Start.Offset, para, offset)
            For n = 1 To properties.Range.End.Offset - properties.Range.Start.Offset
                If offset < para.Chars.Count Then
                    Dim c = para.Chars(offset)
                    If properties.FontSize.HasValue Then c.FontSize = properties.FontSize
                    If properties.ForeColor.HasValue Then c.ForeColor = properties.ForeColor
                    If properties.Bold.HasValue Then c.Bold = properties.Bold
                    offset += 1
                ElseIf para.Index + 1 < all.Count Then
                    para = all(para.Index + 1)
                    offset = 0
                End If
            Next
        End Sub

        Public Sub UpdateAllFields()
            Dim all = AllParagraphs()
            For Each c In all.SelectMany(Function(p) p.Chars).Where(Function(ch) ch.Field IsNot Nothing).ToList()
                c.Field.Update(all)
            Next
        End Sub

        Friend Function AllParagraphs() As List(Of Paragraph)
            If _all Is Nothing Then
                _all = New List(Of Paragraph)
                Collect(Body)
                _known = 0
            End If
            Return _all
        End Function

        Private Sub Collect(blocks As List(Of Object))
            For Each block In blocks
                Dim para = TryCast(block, Paragraph)
                If para IsNot Nothing Then
                    para.Index = _all.Count
                    _all.Add(para)
                Else
                    For Each row In CType(block, Table).Rows
                        For Each cell In row.Cells
                            Collect(cell.Paragraphs)
                        Next
                    Next
                End If
            Next
        End Sub

        Private Sub LearnNextStart(all As List(Of Paragraph))
            Dim start = If(_known = 0, 0, _starts(_known - 1) + all(_known - 1).Length)
            If _starts.Count > _known Then _starts(_known) = start Else _starts.Add(start)
            _known += 1
        End Sub

        Friend Function StartOf(para As Paragraph) As Integer
            Dim all = AllParagraphs()
            Do While _known <= para.Index
                LearnNextStart(all)
            Loop
            Return _starts(para.Index)
        End Function

        ''' <summary>The paragraph holding the position (its end mark included) and the offset in it.</summary>
        Friend Sub Locate(position As Integer, ByRef para As Paragraph, ByRef offset As Integer)
            Dim all = AllParagraphs()
            Do While _known < all.Count AndAlso (_known = 0 OrElse _starts(_known - 1) + all(_known - 1).Length <= position)
                LearnNextStart(all)
            Loop
            Dim low = 0, high = _known - 1
            Do While low < high
                Dim middle = (low + high + 1) \ 2
                If _starts(middle) <= position Then low = middle Else high = middle - 1
            Loop
            para = all(low)
            offset = Math.Max(0, Math.Min(position - _starts(low), para.Chars.Count))
        End Sub

        ' Text changed inside one paragraph: the starts after it move.
        Private Sub Edited(para As Paragraph)
            If _all IsNot Nothing Then _known = Math.Min(_known, para.Index + 1)
        End Sub

        Friend Function NewParagraph(owner As List(Of Object)) As Paragraph
            Dim para As New Paragraph With {.Owner = owner, .Style = ParagraphStyles.Styles(0)}
            owner.Add(para)
            Return para
        End Function

        ' The paragraph goes on after the offset as a new one. Broken at the end of a heading, the
        ' new paragraph is body text (Normal).
        Private Function Split(para As Paragraph, offset As Integer) As Paragraph
            Dim heading = offset = para.Chars.Count AndAlso If(para.Style?.OutlineLevel, 0) > 0
            Dim rest As New Paragraph With {.Owner = para.Owner, .Style = If(heading, ParagraphStyles.Styles(0), para.Style)}
            rest.Chars.AddRange(para.Chars.Skip(offset))
            para.Chars.RemoveRange(offset, para.Chars.Count - offset)
            para.Owner.Insert(para.Owner.IndexOf(para) + 1, rest)
            _all = Nothing
            Return rest
        End Function

        Friend Function InsertTable(position As Integer, rowCount As Integer, columnCount As Integer) As Table
            Dim para As Paragraph = Nothing, offset As Integer
            Locate(position, para, offset)
            If offset > 0 Then para = Split(para, offset)
            Dim table As New Table(Me, rowCount, columnCount)
            para.Owner.Insert(para.Owner.IndexOf(para), table)
            _all = Nothing
            Return table
        End Function

        Friend Sub InsertField(position As Integer, code As String)
            Dim para As Paragraph = Nothing, offset As Integer
            Locate(position, para, offset)
            para.Chars.Insert(offset, New DocChar With {.Ch = FieldMark, .Field = New Field With {.Code = code}})
            Edited(para)
        End Sub
    End Class

End Namespace
