''' <summary>
''' Checks the PDF path end to end: each test fills the shared plantilla template with rows from
''' Clientes, converts it through LibreOffice and reads the result page by page with pdftotext
''' through PaginasPdf. The tests expect one page per data row in row order, and a conversion of a
''' missing file to fail naming that file.
''' </summary>
Public Class PdfTests

    <Fact>
    Public Sub CCODTaPDF_DesdeDirectorio_UnaPaginaPorFilaEnOrden_YSaltaElTemporalBloqueado()
        ' The trailing separator lets the temporary file names be appended with & below.
        Dim Directorio As String = DirectorioTemporal() & Path.DirectorySeparatorChar
        Dim Paginas As String()
        ' Holding ODTaPDF-1.tmp open with FileShare.None makes that name unusable, and the final
        ' assertion expects ODTaPDF-2.tmp to have been written instead.
        Using Bloqueo As FileStream = File.Open(Directorio & "ODTaPDF-1.tmp", FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Paginas = PaginasPdf(Informes.CCODTaPDF(Plantilla, Clientes("Ana", "Luis"), Directorio).ToArray())
        End Using
        Assert.Equal(2, Paginas.Length)
        Assert.Contains("Informe de Empresa de Ana", Paginas(0))
        Assert.Contains("Cliente: Ana", Paginas(0))
        Assert.Contains("Cliente: Luis", Paginas(1))
        Assert.True(File.Exists(Directorio & "ODTaPDF-2.tmp"))
    End Sub

    <Fact>
    Public Sub CCODTaPDF_DesdeODTEnMemoria_EnCCO_TMPJuntoAlPrograma()
        Dim Zip As String = Path.Combine(DirectorioTemporal(), "plantilla.odt")
        ZipFile.CreateFromDirectory(Plantilla, Zip)
        Dim Paginas As String()
        Using Odt As New MemoryStream(File.ReadAllBytes(Zip))
            Paginas = PaginasPdf(Informes.CCODTaPDF(Odt, Clientes("Ana", "Luis", "Eva")).ToArray())
        End Using
        Assert.Equal(3, Paginas.Length)
        Assert.Contains("Cliente: Ana", Paginas(0))
        Assert.Contains("Cliente: Luis", Paginas(1))
        Assert.Contains("Informe de Empresa de Eva", Paginas(2))
        ' With no directory argument, the test expects a CCO_TMP work folder beside the
        ' application.
        Assert.True(Directory.Exists(Path.Combine(Windows.Forms.Application.StartupPath, "CCO_TMP")))
    End Sub

    <Fact>
    Public Sub ODTAPDF_ConvierteUnODTRelleno()
        Dim Directorio As String = DirectorioTemporal()
        Dim Odt As String = Path.Combine(Directorio, "relleno.odt")
        Dim Pdf As String = Path.Combine(Directorio, "relleno.pdf")
        Informes.RellenaODT(Plantilla, Clientes("Ana").Rows(0), Odt)
        Informes.ODTAPDF(Odt, Pdf)
        Assert.Contains("Cliente: Ana", PaginasPdf(File.ReadAllBytes(Pdf))(0))
    End Sub

    <Fact>
    Public Sub ODTAPDF_SinFichero_Lanza()
        Dim Directorio As String = DirectorioTemporal()
        ' Assert.Throws matches the exact type, so a subclass such as FileNotFoundException would
        ' fail this test.
        Dim Excepcion As Exception = Assert.Throws(Of Exception)(Sub() Informes.ODTAPDF(Path.Combine(Directorio, "no.odt"), Path.Combine(Directorio, "no.pdf")))
        Assert.Contains("no.odt", Excepcion.Message)
    End Sub

End Class
