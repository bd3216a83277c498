' Stand-in for DevExpress, written for this project: writes the stand-in rich-edit document as a Word
' .docx through the Open XML SDK.
Imports System.Drawing
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DevExpress.XtraRichEdit.API.Native
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace DevExpress.XtraRichEdit

    Friend Module OpenXmlExport

        ' Twips between 1-inch margins on a Letter page.
        Private Const TextWidth As Integer = 9360

        Friend Sub Save(doc As Document, path As String)
            Dim entries = doc.AllParagraphs().SelectMany(Function(p) p.Chars).
                Where(Function(c) c.Field?.Entries IsNot Nothing).SelectMany(Function(c) c.Field.Entries).ToList()
            ' Each heading a table of contents points at gets a bookmark, _Toc1, _Toc2, ...
            Dim bookmarks As New Dictionary(Of Paragraph, Integer)
            For Each entry In entries
                If Not bookmarks.ContainsKey(entry.Target) Then bookmarks(entry.Target) = bookmarks.Count + 1
            Next
            Using package = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
                Dim main = package.AddMainDocumentPart()
                main.AddNewPart(Of StyleDefinitionsPart)().Styles = StylesOf(doc, entries.Select(Function(e) e.Level).Distinct())
                Dim body As New W.Body()
                Write(body, doc.Body, bookmarks)
                ' The whole document is written as one section with a fixed US Letter page (12240
                ' by 15840 twips) and 1-inch margins, whatever the document holds; DevExpress
                ' writes the document's own page size and margins for each section.
                body.Append(New W.SectionProperties(
                    New W.PageSize With {.Width = 12240UI, .Height = 15840UI},
                    New W.PageMargin With {.Top = 1440, .Bottom = 1440, .Left = 1440UI, .Right = 1440UI}))
                main.Document = New W.Document(body)
            End Using
        End Sub

        Private Sub Write(parent As OpenXmlElement, blocks As List(Of Object), bookmarks As Dictionary(Of Paragraph, Integer))
            For Each block In blocks
                Dim para = TryCast(block, Paragraph)
                If para IsNot Nothing Then
                    parent.Append(ParagraphElements(para, bookmarks))
                Else
                    parent.Append(TableElement(CType(block, Table), bookmarks))
                End If
            Next
        End Sub

        Private Function TableElement(table As Table, bookmarks As Dictionary(Of Paragraph, Integer)) As W.Table
            Dim columns = table.Rows(0).Cells.Count
            ' Every column gets the same width, the usable 9360 twips split evenly (9360 \ 4 =
            ' 2340 for four columns), with the count taken from the first row's cells, and every
            ' border is a thin single line; DevExpress writes the table's own column widths and
            ' borders.
            Dim width = (TextWidth \ columns).ToString()
            Dim result As New W.Table(New W.TableProperties(
                New W.TableWidth With {.Width = "5000", .Type = W.TableWidthUnitValues.Pct},
                New W.TableBorders(
                    New W.TopBorder With {.Val = W.BorderValues.[Single], .Size = 4UI},
                    New W.LeftBorder With {.Val = W.BorderValues.[Single], .Size = 4UI},
                    New W.BottomBorder With {.Val = W.BorderValues.[Single], .Size = 4UI},
                    New W.RightBorder With {.Val = W.BorderValues.[Single], .Size = 4UI},
                    New W.InsideHorizontalBorder With {.Val = W.BorderValues.[Single], .Size = 4UI},
                    New W.InsideVerticalBorder With {.Val = W.BorderValues.[Single], .Size = 4UI})))
            Dim grid As New W.TableGrid()
            For i = 1 To columns
                grid.Append(New W.GridColumn With {.Width = width})
            Next
            result.Append(grid)
            For Each row In table.Rows
                Dim tr As New W.TableRow()
                For Each cell In row.Cells
                    Dim tc As New W.TableCell(New W.TableCellProperties(New W.TableCellWidth With {.Width = width, .Type = W.TableWidthUnitValues.Dxa}))
                    Write(tc, cell.Paragraphs, bookmarks)
                    tr.Append(tc)
                Next
                result.Append(tr)
            Next
            Return result
        End Function

        ' One paragraph, or several when it holds a table of contents: the TOC field opens in the
        ' paragraph, its lines follow as paragraphs of their own, and it closes in the next one.
        Private Function ParagraphElements(para As Paragraph, bookmarks As Dictionary(Of Paragraph, Integer)) As List(Of OpenXmlElement)
            Dim result As New List(Of OpenXmlElement)
            Dim current = NewParagraph(para)
            Dim mark As Integer
            Dim marked = bookmarks.TryGetValue(para, mark)
            If marked Then current.Append(New W.BookmarkStart With {.Id = mark.ToString(), .Name = $"_Toc{mark}"})
            Dim i = 0
            Do While i < para.Chars.Count
                Dim c = para.Chars(i)
                If c.Field IsNot Nothing Then
                    current.Append(FieldChar(W.FieldCharValues.Begin), Instruction(c.Field.Code), FieldChar(W.FieldCharValues.Separate))
                    If c.Field.Entries?.Count > 0 Then
                        result.Add(current)
                        For Each entry In c.Field.Entries
                            result.Add(TocLine(entry, c.Field.Hyperlinks, bookmarks))
                        Next
                        current = NewParagraph(para)
                    End If
                    current.Append(FieldChar(W.FieldCharValues.End))
                    i += 1
                Else
                    ' A run takes the following characters that look the same.
                    Dim j = i + 1
                    Do While j < para.Chars.Count AndAlso para.Chars(j).Field Is Nothing AndAlso para.Chars(j).SameLook(c)
                        j += 1
                    Loop
                    current.Append(TextRun(para.Chars.GetRange(i, j - i), c))
                    i = j
                End If
            Loop
            If marked Then current.Append(New W.BookmarkEnd With {.Id = mark.ToString()})
            result.Add(current)
            Return result
        End Function

        Private Function NewParagraph(para As Paragraph) As W.Paragraph
            Dim props As New W.ParagraphProperties()
            If para.Style IsNot Nothing Then props.Append(New W.ParagraphStyleId With {.Val = StyleId(para.Style)})
            If para.DirectOutlineLevel.HasValue Then props.Append(New W.OutlineLevel With {.Val = WordLevel(para.DirectOutlineLevel.Value)})
            Return New W.Paragraph(props)
        End Function

        Private Function TextRun(chars As List(Of DocChar), look As DocChar) As W.Run
            Dim run As New W.Run()
            Dim format = LookOf(look.Bold, look.FontSize, look.ForeColor)
            If format.Count > 0 Then run.Append(New W.RunProperties(format))
            Dim text As New StringBuilder()
            Dim flush = Sub()
                            If text.Length > 0 Then run.Append(New W.Text(text.ToString()) With {.Space = SpaceProcessingModeValues.Preserve})
                            text.Clear()
                        End Sub
            For Each c In chars
                If c.Ch = ControlChars.FormFeed Then
                    flush()
                    run.Append(New W.Break With {.Type = W.BreakValues.Page})
                ElseIf c.Ch = ControlChars.Tab Then
                    flush()
                    run.Append(New W.TabChar())
                ElseIf c.Ch >= " "c Then
                    text.Append(c.Ch) ' other control characters cannot be written in XML
                End If
            Next
            flush()
            Return run
        End Function

        Private Function TocLine(entry As TocEntry, hyperlink As Boolean, bookmarks As Dictionary(Of Paragraph, Integer)) As W.Paragraph
            Dim mark = $"_Toc{bookmarks(entry.Target)}"
            Dim runs As OpenXmlElement() = {
                New W.Run(New W.Text(entry.Text) With {.Space = SpaceProcessingModeValues.Preserve}),
                New W.Run(New W.TabChar()),
                FieldChar(W.FieldCharValues.Begin), Instruction($"PAGEREF {mark} \h"), FieldChar(W.FieldCharValues.Separate),
                New W.Run(New W.Text(entry.Page.ToString())),
                FieldChar(W.FieldCharValues.End)}
            Dim line As New W.Paragraph(New W.ParagraphProperties(New W.ParagraphStyleId With {.Val = $"TOC{entry.Level}"}))
            If hyperlink Then
                line.Append(New W.Hyperlink(runs) With {.Anchor = mark, .History = OnOffValue.FromBoolean(True)})
            Else
                line.Append(runs)
            End If
            Return line
        End Function

        Private Function FieldChar(kind As W.FieldCharValues) As W.Run
            Return New W.Run(New W.FieldChar With {.FieldCharType = kind})
        End Function

        Private Function Instruction(code As String) As W.Run
            Return New W.Run(New W.FieldCode($" {code} ") With {.Space = SpaceProcessingModeValues.Preserve})
        End Function

        ' In schema order: bold, colour, size (in half-points).
        Private Function LookOf(bold As Boolean?, size As Single?, color As Color?) As List(Of OpenXmlElement)
            Dim result As New List(Of OpenXmlElement)
            If bold.HasValue Then result.Add(New W.Bold With {.Val = OnOffValue.FromBoolean(bold.Value)})
            If color.HasValue Then result.Add(New W.Color With {.Val = $"{color.Value.R:X2}{color.Value.G:X2}{color.Value.B:X2}"})
            If size.HasValue Then result.Add(New W.FontSize With {.Val = CInt(size.Value * 2).ToString()})
            Return result
        End Function

        Private Function StyleId(style As ParagraphStyle) As String
            Return style.Name.Replace(" ", "")
        End Function

        ' Word counts outline levels from 0, with 9 for body text.
        Private Function WordLevel(level As Integer) As Integer
            Return If(level >= 1 AndAlso level <= 9, level - 1, 9)
        End Function

        Private Function StylesOf(doc As Document, tocLevels As IEnumerable(Of Integer)) As W.Styles
            Dim styles As New W.Styles(New W.DocDefaults(
                New W.RunPropertiesDefault(New W.RunPropertiesBaseStyle(
                    New W.RunFonts With {.Ascii = "Calibri", .HighAnsi = "Calibri", .ComplexScript = "Calibri"},
                    New W.FontSize With {.Val = "22"})),
                New W.ParagraphPropertiesDefault(New W.ParagraphPropertiesBaseStyle(New W.SpacingBetweenLines With {.After = "120"}))))
            For Each style In doc.ParagraphStyles.Styles
                Dim id = StyleId(style)
                Dim level = style.OutlineLevel.GetValueOrDefault()
                Dim element As New W.Style(New W.StyleName With {.Val = style.Name}) With {.Type = W.StyleValues.Paragraph, .StyleId = id}
                If id = "Normal" Then
                    element.Default = OnOffValue.FromBoolean(True)
                Else
                    element.Append(New W.BasedOn With {.Val = "Normal"}, New W.NextParagraphStyle With {.Val = If(level > 0, "Normal", id)})
                End If
                element.Append(New W.PrimaryStyle())
                If level > 0 Then element.Append(New W.StyleParagraphProperties(New W.OutlineLevel With {.Val = WordLevel(level)}))
                Dim format = LookOf(Nothing, style.FontSize, style.ForeColor)
                If format.Count > 0 Then element.Append(New W.StyleRunProperties(format))
                styles.Append(element)
            Next
            For Each level In tocLevels
                styles.Append(New W.Style(
                    New W.StyleName With {.Val = $"toc {level}"},
                    New W.BasedOn With {.Val = "Normal"},
                    New W.NextParagraphStyle With {.Val = "Normal"},
                    New W.StyleParagraphProperties(
                        New W.Tabs(New W.TabStop With {.Val = W.TabStopValues.Right, .Leader = W.TabStopLeaderCharValues.Dot, .Position = TextWidth}),
                        New W.Indentation With {.Left = ((level - 1) * 220).ToString()})) With {.Type = W.StyleValues.Paragraph, .StyleId = $"TOC{level}"})
            Next
            Return styles
        End Function

    End Module

End Namespace
