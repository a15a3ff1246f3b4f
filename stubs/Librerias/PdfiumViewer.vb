' Stand-in for PdfiumViewer, which renders through a Windows DLL and is not served here: in place
' of the rendered pages, the viewer shows one line with the page count of the loaded document.
Namespace PdfiumViewer

    Public Class PdfDocument
        Public ReadOnly Property PageCount As Integer

        Public Shared Function Load(stream As IO.Stream) As PdfDocument
            Dim datos As New IO.MemoryStream
            stream.CopyTo(datos)

            ' Each page object is "/Type /Page"; the page tree is "/Type /Pages".
            Dim texto As String = Text.Encoding.ASCII.GetString(datos.ToArray())
            Return New PdfDocument With {._PageCount = Text.RegularExpressions.Regex.Matches(texto, "/Type\s*/Page(?!s)").Count}
        End Function
    End Class

    Public Class PdfViewer
        Inherits Label

        Private _Document As PdfDocument
        Public Property Document As PdfDocument
            Get
                Return _Document
            End Get
            Set(value As PdfDocument)
                _Document = value
                Text = String.Format("Documento PDF: {0} páginas", value.PageCount)
            End Set
        End Property
    End Class
End Namespace
