' A stand-in for Spire.Doc, which no registry here serves: only the members that pelrito calls,
' handing the Word file work to DocumentFormat.OpenXml. Its PDF output is a plain text writer,
' not a renderer. See the README.
Namespace Spire.Doc

    Public Enum FileFormat
        Docx
        PDF
    End Enum

    ''' <summary>A part of a document (section, paragraph, table, row, cell, header) over its Open XML element.</summary>
    Public Class DocumentObject
        Friend Element As OpenXmlElement
        Friend Part As OpenXmlPart

        Friend Shared Function Create(Of T As {DocumentObject, New})(ByVal el As OpenXmlElement, ByVal part As OpenXmlPart) As T
            Return New T With {.Element = el, .Part = part}
        End Function

        Public ReadOnly Property DocumentObjectType As Documents.DocumentObjectType
            Get
                ' Only paragraphs and tables are recognised, and sections, rows, cells and
                ' anything else report Undefined, whereas Spire.Doc reports each object's own
                ' kind.
                If TypeOf Element Is W.Paragraph Then Return Documents.DocumentObjectType.Paragraph
                If TypeOf Element Is W.Table Then Return Documents.DocumentObjectType.Table
                Return Documents.DocumentObjectType.Undefined
            End Get
        End Property

        Friend Shared Function Wrap(ByVal el As OpenXmlElement, ByVal part As OpenXmlPart) As DocumentObject
            If TypeOf el Is W.Paragraph Then Return Create(Of Documents.Paragraph)(el, part)
            If TypeOf el Is W.Table Then Return Create(Of Table)(el, part)
            If TypeOf el Is W.TableRow Then Return Create(Of TableRow)(el, part)
            If TypeOf el Is W.TableCell Then Return Create(Of TableCell)(el, part)
            Return Create(Of DocumentObject)(el, part)
        End Function

        ''' <summary>The element's children of one kind, in order.</summary>
        Friend Function Children(Of T As DocumentObject)() As DocumentObjectCollection(Of T)
            Return New DocumentObjectCollection(Of T)(Element.ChildElements.Select(Function(c) Wrap(c, Part)).OfType(Of T).ToList)
        End Function
    End Class

    Public Class DocumentObjectCollection(Of T As DocumentObject)
        Implements IEnumerable(Of T)
        Private ReadOnly _lstItems As List(Of T)

        Friend Sub New(ByVal lstItems As List(Of T))
            _lstItems = lstItems
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return _lstItems(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _lstItems.Count
            End Get
        End Property

        Public Sub RemoveAt(ByVal index As Integer)
            Remove(_lstItems(index))
        End Sub

        Public Sub Remove(ByVal item As T)
            If item.Element.Parent IsNot Nothing Then item.Element.Remove()
            _lstItems.Remove(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _lstItems.ToList.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Document
        Implements IDisposable
        Private _wdoc As WordprocessingDocument
        Private ReadOnly _lstSections As New List(Of Section)

        Private ReadOnly Property MainPart As MainDocumentPart
            Get
                Return _wdoc.MainDocumentPart
            End Get
        End Property

        Public ReadOnly Property Sections As DocumentObjectCollection(Of Section)
            Get
                Return New DocumentObjectCollection(Of Section)(_lstSections)
            End Get
        End Property

        ''' <summary>Reads the file into memory and splits its body into sections, each keeping its own content and properties.</summary>
        Public Sub LoadFromFile(ByVal sPath As String)
            Dim ms As New MemoryStream()
            Dim bytes As Byte() = File.ReadAllBytes(sPath)
            ms.Write(bytes, 0, bytes.Length)
            _wdoc = WordprocessingDocument.Open(ms, True)
            _lstSections.Clear()
            Dim body As W.Body = MainPart.Document.Body
            Dim lastSectPr As W.SectionProperties = body.GetFirstChild(Of W.SectionProperties)()
            If lastSectPr IsNot Nothing Then lastSectPr.Remove()
            Dim container As New W.Body()
            For Each el As OpenXmlElement In body.ChildElements.ToList
                el.Remove()
                container.AppendChild(el)
                Dim sectPr As W.SectionProperties = TryCast(el, W.Paragraph)?.ParagraphProperties?.SectionProperties
                If sectPr IsNot Nothing Then
                    sectPr.Remove()
                    _lstSections.Add(New Section(container, sectPr, MainPart))
                    container = New W.Body()
                End If
            Next
            _lstSections.Add(New Section(container, If(lastSectPr, New W.SectionProperties()), MainPart))
        End Sub

        ''' <summary>Appends an empty section laid out like the last one.</summary>
        Public Function AddSection() As Section
            Dim sectPr As W.SectionProperties = If(_lstSections.Count > 0, CType(_lstSections.Last.SectPr.CloneNode(True), W.SectionProperties), New W.SectionProperties())
            Dim newSection As New Section(New W.Body(), sectPr, MainPart)
            _lstSections.Add(newSection)
            Return newSection
        End Function

        ''' <summary>Appends the other document's sections, with its pictures and links.</summary>
        Public Sub ImportContent(ByVal other As Document)
            For Each otherSection As Section In other._lstSections
                Dim container As W.Body = CType(otherSection.Element.CloneNode(True), W.Body)
                Dim sectPr As W.SectionProperties = CType(otherSection.SectPr.CloneNode(True), W.SectionProperties)
                sectPr.RemoveAllChildren(Of W.HeaderReference)()
                sectPr.RemoveAllChildren(Of W.FooterReference)()
                For Each el As OpenXmlElement In container.Descendants.ToList
                    For Each attr As OpenXmlAttribute In el.GetAttributes()
                        If attr.NamespaceUri = "http://schemas.openxmlformats.org/officeDocument/2006/relationships" Then
                            el.SetAttribute(New OpenXmlAttribute(attr.Prefix, attr.LocalName, attr.NamespaceUri, CopyRelationship(other.MainPart, attr.Value)))
                        End If
                    Next
                Next
                _lstSections.Add(New Section(container, sectPr, MainPart))
            Next
        End Sub

        Private Function CopyRelationship(ByVal source As OpenXmlPart, ByVal sId As String) As String
            Dim link As HyperlinkRelationship = source.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = sId)
            If link IsNot Nothing Then Return MainPart.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id
            Dim sourcePart As OpenXmlPart = Nothing
            If Not source.TryGetPartById(sId, sourcePart) OrElse Not TypeOf sourcePart Is ImagePart Then Return sId
            Dim image As ImagePart = MainPart.AddNewPart(Of ImagePart)(sourcePart.ContentType, Nothing)
            Using s As Stream = sourcePart.GetStream()
                image.FeedData(s)
            End Using
            Return MainPart.GetIdOfPart(image)
        End Function

        Public Sub SaveToFile(ByVal sPath As String)
            SaveToFile(sPath, FileFormat.Docx)
        End Sub

        Public Sub SaveToFile(ByVal sPath As String, ByVal format As FileFormat)
            If format = FileFormat.PDF Then
                ' The PDF holds only the plain text of paragraphs and table rows from TextLines,
                ' with no layout, pictures, headers or fonts, whereas Spire.Doc renders the
                ' document as laid out.
                File.WriteAllBytes(sPath, PlainPdf.Write(TextLines()))
                Return
            End If
            Dim body As W.Body = MainPart.Document.Body
            body.RemoveAllChildren()
            For i As Integer = 0 To _lstSections.Count - 1
                Dim sectPr As W.SectionProperties = CType(_lstSections(i).SectPr.CloneNode(True), W.SectionProperties)
                For Each el As OpenXmlElement In _lstSections(i).Element.ChildElements
                    body.AppendChild(el.CloneNode(True))
                Next
                If i = _lstSections.Count - 1 Then
                    body.AppendChild(sectPr)
                Else
                    ' Word keeps a section's properties in its last paragraph.
                    Dim lastPara As W.Paragraph = TryCast(If(_lstSections(i).Element.HasChildren, body.LastChild, Nothing), W.Paragraph)
                    If lastPara Is Nothing Then lastPara = body.AppendChild(New W.Paragraph())
                    If lastPara.ParagraphProperties Is Nothing Then lastPara.PrependChild(New W.ParagraphProperties())
                    lastPara.ParagraphProperties.SectionProperties = sectPr
                End If
            Next
            For Each cell As W.TableCell In body.Descendants(Of W.TableCell)().ToList
                If Not cell.Elements(Of W.Paragraph)().Any Then cell.AppendChild(New W.Paragraph())
            Next
            _wdoc.Save()
            _wdoc.Clone(sPath).Dispose()
        End Sub

        ''' <summary>The text of each paragraph, and of each table row with its cells split by " | ", in order.</summary>
        Private Function TextLines() As List(Of String)
            Dim lstLines As New List(Of String)
            For Each sect As Section In _lstSections
                For Each el As OpenXmlElement In sect.Element.ChildElements
                    If TypeOf el Is W.Table Then
                        For Each row As W.TableRow In el.Elements(Of W.TableRow)()
                            lstLines.Add(String.Join(" | ", row.Elements(Of W.TableCell)().Select(Function(c) String.Join(" ", c.Elements(Of W.Paragraph)().Select(Function(p) DocumentObject.Create(Of Documents.Paragraph)(p, Nothing).Text)))))
                        Next
                    ElseIf TypeOf el Is W.Paragraph Then
                        lstLines.Add(DocumentObject.Create(Of Documents.Paragraph)(el, Nothing).Text)
                    End If
                Next
            Next
            Return lstLines
        End Function

        Public Sub Close()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _wdoc IsNot Nothing Then _wdoc.Dispose()
            _wdoc = Nothing
        End Sub
    End Class

    ''' <summary>A section: its own content (held apart from the body until saved) and its properties.</summary>
    Public Class Section
        Inherits DocumentObject
        Friend ReadOnly SectPr As W.SectionProperties

        Friend Sub New(ByVal container As W.Body, ByVal sectPr As W.SectionProperties, ByVal part As OpenXmlPart)
            Element = container
            Me.Part = part
            Me.SectPr = sectPr
        End Sub

        Public ReadOnly Property Body As Body
            Get
                Return Create(Of Body)(Element, Part)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As DocumentObjectCollection(Of Documents.Paragraph)
            Get
                Return Children(Of Documents.Paragraph)()
            End Get
        End Property

        Public ReadOnly Property Tables As DocumentObjectCollection(Of Table)
            Get
                Return Children(Of Table)()
            End Get
        End Property

        ''' <summary>The headers and footers that the section refers to.</summary>
        Public ReadOnly Property HeadersFooters As List(Of HeaderFooter)
            Get
                Dim lst As New List(Of HeaderFooter)
                For Each ref As W.HeaderFooterReferenceType In SectPr.Elements(Of W.HeaderFooterReferenceType)()
                    Dim refPart As OpenXmlPart = Nothing
                    If Part.TryGetPartById(ref.Id, refPart) Then lst.Add(Create(Of HeaderFooter)(refPart.RootElement, refPart))
                Next
                Return lst
            End Get
        End Property

        Public Function AddParagraph() As Documents.Paragraph
            Return Create(Of Documents.Paragraph)(Element.AppendChild(New W.Paragraph()), Part)
        End Function
    End Class

    Public Class Body
        Inherits DocumentObject

        Public ReadOnly Property ChildObjects As DocumentObjectCollection(Of DocumentObject)
            Get
                Return Children(Of DocumentObject)()
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Inherits DocumentObject

        Public ReadOnly Property Tables As DocumentObjectCollection(Of Table)
            Get
                Return Children(Of Table)()
            End Get
        End Property
    End Class

    Public Class Table
        Inherits DocumentObject

        Public ReadOnly Property Rows As DocumentObjectCollection(Of TableRow)
            Get
                Return Children(Of TableRow)()
            End Get
        End Property

        ''' <summary>Appends a row shaped like the last one, its cells empty.</summary>
        Public Function AddRow(ByVal bCopyFormat As Boolean) As TableRow
            ' bCopyFormat is ignored, and the new row always clones the last row's row and cell
            ' properties, whereas Spire.Doc copies the format only when it is True. The cells are
            ' left with no paragraph until SaveToFile adds an empty one to each.
            Dim row As W.TableRow = CType(Element.Elements(Of W.TableRow)().Last.CloneNode(True), W.TableRow)
            For Each cell As W.TableCell In row.Elements(Of W.TableCell)()
                For Each child As OpenXmlElement In cell.ChildElements.Where(Function(c) Not TypeOf c Is W.TableCellProperties).ToList
                    child.Remove()
                Next
            Next
            Return Create(Of TableRow)(Element.AppendChild(row), Part)
        End Function

        Public Function AddRow(ByVal iCells As Integer) As TableRow
            Dim row As New W.TableRow()
            For i As Integer = 1 To iCells
                row.AppendChild(New W.TableCell())
            Next
            Return Create(Of TableRow)(Element.AppendChild(row), Part)
        End Function

        Public Sub ApplyVerticalMerge(ByVal iColumn As Integer, ByVal iStartRow As Integer, ByVal iEndRow As Integer)
            Dim lstRows As List(Of W.TableRow) = Element.Elements(Of W.TableRow)().ToList
            For i As Integer = iStartRow To iEndRow
                Dim cell As W.TableCell = lstRows(i).Elements(Of W.TableCell)().ElementAt(iColumn)
                If cell.TableCellProperties Is Nothing Then cell.PrependChild(New W.TableCellProperties())
                cell.TableCellProperties.VerticalMerge = New W.VerticalMerge With {.Val = If(i = iStartRow, W.MergedCellValues.Restart, W.MergedCellValues.Continue)}
            Next
        End Sub
    End Class

    Public Class TableRow
        Inherits DocumentObject

        Public ReadOnly Property Cells As DocumentObjectCollection(Of TableCell)
            Get
                Return Children(Of TableCell)()
            End Get
        End Property
    End Class

    Public Class TableCell
        Inherits DocumentObject

        Public ReadOnly Property Paragraphs As DocumentObjectCollection(Of Documents.Paragraph)
            Get
                Return Children(Of Documents.Paragraph)()
            End Get
        End Property

        Public Function AddParagraph() As Documents.Paragraph
            Return Create(Of Documents.Paragraph)(Element.AppendChild(New W.Paragraph()), Part)
        End Function
    End Class

    ''' <summary>Writes lines of text into a plain PDF of as many A4 pages as they take.</summary>
    Friend Module PlainPdf
        ''' <summary>
        ''' Lines are 10-point Helvetica with 14-point leading from y 806 on the 842-point page, so
        ''' 54 lines end near y 64 (806 − 53×14). Text is cut every 100 characters with no word
        ''' wrap, so 250 characters become lines of 100, 100 and 50, and empty text still takes one
        ''' line.
        ''' </summary>
        Private Const iLinesPerPage As Integer = 54
        Private Const iCharsPerLine As Integer = 100

        Friend Function Write(ByVal lstText As List(Of String)) As Byte()
            Dim lstLines As New List(Of String)
            For Each sText As String In lstText
                Do
                    lstLines.Add(sText.Substring(0, Math.Min(iCharsPerLine, sText.Length)))
                    sText = sText.Substring(Math.Min(iCharsPerLine, sText.Length))
                Loop While sText.Length > 0
            Next
            ' The minimum of one page gives an empty document one blank page, and 120 lines give
            ' ceiling(120/54) = 3 pages.
            Dim iPages As Integer = Math.Max(1, CInt(Math.Ceiling(lstLines.Count / iLinesPerPage)))
            Dim lstObjects As New List(Of String)
            lstObjects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            ' Object numbers follow list order: 1 is the catalog, 2 the page tree, 3 the font,
            ' then each page p and its content stream take 4+2p and 5+2p. Adding objects in
            ' another order would break these references.
            lstObjects.Add("<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, iPages).Select(Function(p) (4 + p * 2) & " 0 R")) & "] /Count " & iPages & " >>")
            lstObjects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For p As Integer = 0 To iPages - 1
                Dim sContent As String = "BT /F1 10 Tf 14 TL 50 806 Td" & vbLf
                For Each sLine As String In lstLines.Skip(p * iLinesPerPage).Take(iLinesPerPage)
                    sContent &= "(" & sLine.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf
                Next
                sContent &= "ET"
                lstObjects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + p * 2) & " 0 R >>")
                lstObjects.Add("<< /Length " & sContent.Length & " >>" & vbLf & "stream" & vbLf & sContent & vbLf & "endstream")
            Next
            Dim sPdf As String = "%PDF-1.4" & vbLf
            Dim lstOffsets As New List(Of Integer)
            For i As Integer = 0 To lstObjects.Count - 1
                ' The offsets and the stream /Length use string lengths as byte counts, which
                ' holds only because the final conversion writes exactly one byte for each
                ' character.
                lstOffsets.Add(sPdf.Length)
                sPdf &= (i + 1) & " 0 obj" & vbLf & lstObjects(i) & vbLf & "endobj" & vbLf
            Next
            Dim iXref As Integer = sPdf.Length
            sPdf &= "xref" & vbLf & "0 " & (lstObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf
            For Each iOffset As Integer In lstOffsets
                sPdf &= iOffset.ToString("0000000000") & " 00000 n " & vbLf
            Next
            sPdf &= "trailer" & vbLf & "<< /Size " & (lstObjects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & iXref & vbLf & "%%EOF" & vbLf
            ' One byte a character (Latin-1); what Helvetica can't show becomes "?".
            Return sPdf.Select(Function(c) If(AscW(c) < 256, CByte(AscW(c)), CByte(63))).ToArray
        End Function
    End Module
End Namespace
