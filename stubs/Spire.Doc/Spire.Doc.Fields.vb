' A stand-in for Spire.Doc's inline picture (Spire.Doc is not served here): see Spire.Doc.vb and
' the README.
Namespace Spire.Doc.Fields

    Public Class DocPicture
        Inherits DocumentObject
        Private Const iEmuPerPoint As Integer = 12700

        ''' <summary>The width in points, as the picture is shown in the document.</summary>
        Public Property Width As Single
            Get
                Return CSng(Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First.Cx.Value / iEmuPerPoint)
            End Get
            Set(ByVal value As Single)
                Dim lEmu As Long = CLng(value * iEmuPerPoint)
                Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First.Cx = lEmu
                Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().First.Cx = lEmu
            End Set
        End Property

        ''' <summary>The height in points, as the picture is shown in the document.</summary>
        Public Property Height As Single
            Get
                Return CSng(Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First.Cy.Value / iEmuPerPoint)
            End Get
            Set(ByVal value As Single)
                Dim lEmu As Long = CLng(value * iEmuPerPoint)
                Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First.Cy = lEmu
                Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().First.Cy = lEmu
            End Set
        End Property
    End Class
End Namespace
