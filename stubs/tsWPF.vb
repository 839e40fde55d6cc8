' Sustituto de tsWPF, librería del fabricante que no se puede obtener: sólo el miembro que llama
' Informes, que pasa la conversión a LibreOffice (soffice). OpenOffice.vb usa la misma llamada.
Namespace tsWPF.Utilidades
    Public Class odt

        ''' <summary>
        ''' Convierte FicheroODT a PDF, que queda junto a él con la extensión .pdf, y devuelve sus bytes.
        ''' </summary>
        Public Shared Function ExportarApdf(ByVal FicheroODT As String) As Byte()
            FicheroODT = FicheroODT.Replace("\"c, Path.DirectorySeparatorChar)
            Return File.ReadAllBytes(ConvierteConLibreOffice(FicheroODT, "pdf", Path.GetDirectoryName(FicheroODT)))
        End Function

        ''' <summary>
        ''' Convierte Fichero con soffice al Formato dado ("pdf", o "pdf:filtro") en DirectorioSalida,
        ''' con un perfil de LibreOffice propio que se borra al terminar, de modo que varias llamadas a
        ''' la vez no chocan. Devuelve el fichero creado; lanza una excepción si no se ha creado.
        ''' </summary>
        Friend Shared Function ConvierteConLibreOffice(ByVal Fichero As String, ByVal Formato As String, ByVal DirectorioSalida As String) As String
            Dim Perfil As String = Path.Combine(Path.GetTempPath(), "perfil-lo-" & Guid.NewGuid().ToString())
            Dim Retorno As String = Path.Combine(DirectorioSalida, Path.GetFileNameWithoutExtension(Fichero) & "." & Formato.Split(":"c)(0))
            Try
                If File.Exists(Retorno) Then File.Delete(Retorno)
                Dim Argumentos As String = "-env:UserInstallation=" & New Uri(Perfil).AbsoluteUri & " --headless --convert-to """ & Formato & """ --outdir """ & DirectorioSalida & """ """ & Fichero & """"
                Using Proceso As Process = Process.Start(New ProcessStartInfo("soffice", Argumentos) With {.UseShellExecute = False})
                    Proceso.WaitForExit()
                End Using
                If Not File.Exists(Retorno) Then Throw New Exception("LibreOffice no ha convertido " & Fichero)
                Return Retorno
            Finally
                If Directory.Exists(Perfil) Then Directory.Delete(Perfil, True)
            End Try
        End Function

    End Class
End Namespace
