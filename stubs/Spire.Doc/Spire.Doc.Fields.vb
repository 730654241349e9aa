' A stand-in for Spire.Doc's inline picture (Spire.Doc is not served here): see Spire.Doc.vb and
' the README.
Namespace Spire.Doc.Fields

    Public Class DocPicture
        Inherits DocumentObject
        Private Const iEmuPerPoint As Integer = 12700

        ''' <summary>The width in points, as the picture is shown in the document.</summary>
        Public Property Width As Single
            Get
                Return CSng(Extent.Cx.Value / iEmuPerPoint)
            End Get
            Set(ByVal value As Single)
                Resize(CLng(value * iEmuPerPoint), Extent.Cy.Value)
            End Set
        End Property

        ''' <summary>The height in points, as the picture is shown in the document.</summary>
        Public Property Height As Single
            Get
                Return CSng(Extent.Cy.Value / iEmuPerPoint)
            End Get
            Set(ByVal value As Single)
                Resize(Extent.Cx.Value, CLng(value * iEmuPerPoint))
            End Set
        End Property

        Private ReadOnly Property Extent As DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent
            Get
                Return Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent)().First
            End Get
        End Property

        ''' <summary>Sets the size (in EMU) where the document shows it and in the picture's own shape.</summary>
        Private Sub Resize(ByVal lCx As Long, ByVal lCy As Long)
            Dim shape As DocumentFormat.OpenXml.Drawing.Extents = Element.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents)().First
            Extent.Cx = lCx
            Extent.Cy = lCy
            shape.Cx = lCx
            shape.Cy = lCy
        End Sub
    End Class
End Namespace
