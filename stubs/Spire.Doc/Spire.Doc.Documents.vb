' A stand-in for Spire.Doc's paragraphs and their kinds (Spire.Doc is not served here): see
' Spire.Doc.vb and the README.
Namespace Spire.Doc.Documents

    Public Enum DocumentObjectType
        Undefined
        Paragraph
        Table
    End Enum

    Public Enum BuiltinStyle
        ListBullet2
    End Enum

    Public Enum HyperlinkType
        WebLink
    End Enum

    Public Class Paragraph
        Inherits DocumentObject
        Private Shared _iPictureCount As Integer = 0

        ''' <summary>All of the paragraph's text; set, it becomes one run in the first run's format.</summary>
        Public Property Text As String
            Get
                Return String.Concat(Element.Descendants(Of W.Text)().Select(Function(t) t.Text))
            End Get
            Set(ByVal value As String)
                Dim firstRun As W.Run = Element.Descendants(Of W.Run)().FirstOrDefault
                Dim runProps As OpenXmlElement = firstRun?.RunProperties?.CloneNode(True)
                Dim paraProps As OpenXmlElement = CType(Element, W.Paragraph).ParagraphProperties?.CloneNode(True)
                Element.RemoveAllChildren()
                If paraProps IsNot Nothing Then Element.AppendChild(paraProps)
                AppendRun(runProps, value)
            End Set
        End Property

        Private Sub AppendRun(ByVal runProps As OpenXmlElement, ByVal sText As String, Optional ByVal container As OpenXmlElement = Nothing)
            Dim run As New W.Run()
            If runProps IsNot Nothing Then run.AppendChild(runProps)
            run.AppendChild(New W.Text(sText) With {.Space = SpaceProcessingModeValues.Preserve})
            If container Is Nothing Then container = Element
            container.AppendChild(run)
        End Sub

        Public Sub AppendText(ByVal sText As String)
            AppendRun(Nothing, sText)
        End Sub

        ''' <summary>Adds the picture inline at its own size (96 dots an inch).</summary>
        Public Function AppendPicture(ByVal bytes As Byte()) As Fields.DocPicture
            ' Only PNG is told apart, by its first byte; any other image is stored as image/jpeg,
            ' whereas Spire.Doc keeps the picture's own format.
            Dim image As ImagePart = Part.AddNewPart(Of ImagePart)(If(bytes(0) = &H89, "image/png", "image/jpeg"), Nothing)
            Using ms As New MemoryStream(bytes)
                image.FeedData(ms)
            End Using
            _iPictureCount += 1
            Dim run As New W.Run(String.Format(sPictureRun, Part.GetIdOfPart(image), _iPictureCount))
            Element.AppendChild(run)
            Dim picture As Fields.DocPicture = Create(Of Fields.DocPicture)(run, Part)
            Using ms As New MemoryStream(bytes), img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                picture.Width = img.Width * 0.75F
                picture.Height = img.Height * 0.75F
            End Using
            Return picture
        End Function

        Private Const sPictureRun As String = "<w:r xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><w:drawing><wp:inline><wp:extent cx=""0"" cy=""0""/><wp:docPr id=""{1}"" name=""Picture {1}""/><a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic><pic:nvPicPr><pic:cNvPr id=""{1}"" name=""Picture {1}""/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip r:embed=""{0}""/><a:stretch><a:fillRect/></a:stretch></pic:blipFill><pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""0"" cy=""0""/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing></w:r>"

        Public Sub AppendHyperlink(ByVal sUrl As String, ByVal sText As String, ByVal linkType As HyperlinkType)
            Dim link As New W.Hyperlink() With {.Id = Part.AddHyperlinkRelationship(New Uri(sUrl), True).Id}
            AppendRun(New W.RunProperties(New W.Color() With {.Val = "0563C1"}, New W.Underline() With {.Val = W.UnderlineValues.Single}), sText, link)
            Element.AppendChild(link)
        End Sub

        Public Sub ApplyStyle(ByVal style As BuiltinStyle)
            Dim para As W.Paragraph = CType(Element, W.Paragraph)
            If para.ParagraphProperties Is Nothing Then para.PrependChild(New W.ParagraphProperties())
            ' Only the style id is written, and no style definition is added, so the look depends
            ' on the document already defining it; Spire.Doc adds the built-in style to the
            ' document.
            para.ParagraphProperties.ParagraphStyleId = New W.ParagraphStyleId() With {.Val = style.ToString}
        End Sub

        ''' <summary>The next part of the same container, or Nothing.</summary>
        Public ReadOnly Property NextSibling As DocumentObject
            Get
                Dim el As OpenXmlElement = Element.NextSibling
                Return If(el Is Nothing, Nothing, Wrap(el, Part))
            End Get
        End Property
    End Class
End Namespace
