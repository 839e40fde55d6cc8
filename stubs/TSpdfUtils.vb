' Sustituto de TSpdfUtils, librería del fabricante que no se puede obtener: sólo el miembro que
' llama Informes, que pasa el trabajo al paquete PDFsharp.
Namespace TSpdfUtils
    Public Class pdf

        ''' <summary>
        ''' Une en orden los PDF de Pdfs en uno solo y devuelve sus bytes. Los demás parámetros se
        ''' aceptan como los pasa Informes; este sustituto no los usa.
        ''' </summary>
        Public Shared Function UnePdfs(ByVal Pdfs As MemoryStream(), ByVal Opcion1 As Boolean, ByVal Opcion2 As Boolean, ByVal Opcion3 As Object, ByVal Opcion4 As Boolean) As Byte()
            Using Retorno As New PdfSharp.Pdf.PdfDocument()
                For Each Pdf As MemoryStream In Pdfs
                    Pdf.Seek(0, SeekOrigin.Begin)
                    Using Origen As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(Pdf, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                        For Each Pagina As PdfSharp.Pdf.PdfPage In Origen.Pages
                            Retorno.AddPage(Pagina)
                        Next
                    End Using
                Next
                Using Salida As New MemoryStream()
                    Retorno.Save(Salida)
                    Return Salida.ToArray()
                End Using
            End Using
        End Function

    End Class
End Namespace
