''' <summary>
''' Exercises template filling on the XML parts of an ODT package: Cabecera and Estilos build
''' minimal content.xml and styles.xml through CreaODT, Pedidos supplies a header table with a
''' Lineas detail, and each test reads the rewritten parts back with LeeParte. Markers #C#column#
''' take values from the header row, #F#table#column# repeat the enclosing table row once per detail
''' row, and #E#n#column# are numbered slots filled in record order. Passing a key column name makes
''' the body repeat per record or per group of slots.
''' </summary>
Public Class RellenaTests

    ''' <summary>
    ''' Opens office:document-content with the namespaces the markers' elements use but leaves it
    ''' unclosed; each test appends its own body and the closing tag.
    ''' </summary>
    Private Const Cabecera As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
        "<office:document-content xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"" xmlns:style=""urn:oasis:names:tc:opendocument:xmlns:style:1.0"" xmlns:fo=""urn:oasis:names:tc:opendocument:xmlns:xsl-fo-compatible:1.0"">" & vbLf

    ''' <summary>
    ''' A complete styles.xml whose single paragraph holds the header Empresa marker, so every test
    ''' can also check that styles are filled.
    ''' </summary>
    Private Const Estilos As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
        "<office:document-styles xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"">" & vbLf &
        "<text:p>#C#Empresa#</text:p>" & vbLf & "</office:document-styles>" & vbLf

    ''' <summary>
    ''' Cabecera (Id, Cliente, Empresa; Fecha y Pagado nulos) con tantos pedidos como clientes, y detalle Lineas
    ''' (Id, Articulo): Mesa en el pedido 1; Silla y Lámpara en el 2.
    ''' </summary>
    Private Shared Function Pedidos(ByVal ParamArray Nombres As String()) As DataSet
        Dim Retorno As New DataSet()
        Dim Tabla As DataTable = Retorno.Tables.Add("cabecera")
        Tabla.Columns.Add("Id", GetType(Integer))
        Tabla.Columns.Add("Cliente")
        Tabla.Columns.Add("Empresa")
        Tabla.Columns.Add("Fecha", GetType(Date))
        Tabla.Columns.Add("Pagado", GetType(Boolean))
        For i As Integer = 0 To Nombres.Length - 1
            ' Fecha and Pagado are left out of each header row, so they stay DBNull; header Ids
            ' run 1, 2, 3 and so on, but detail rows exist only for Ids 1 and 2.
            Tabla.Rows.Add(i + 1, Nombres(i), "Empresa de " & Nombres(i))
        Next
        Tabla = Retorno.Tables.Add("Lineas")
        Tabla.Columns.Add("Id", GetType(Integer))
        Tabla.Columns.Add("Articulo")
        Tabla.Rows.Add(1, "Mesa")
        Tabla.Rows.Add(2, "Silla")
        Tabla.Rows.Add(2, "Lámpara")
        Return Retorno
    End Function

    <Fact>
    Public Sub RellenaODT_DesdeODTEnMemoriaYDesdeDirectorio_RellenaContentYStyles()
        Dim Directorio As String = DirectorioTemporal()
        Dim Fila As DataRow = Clientes("Ana").Rows(0)
        Dim DesdeDirectorio As String = Path.Combine(Directorio, "directorio.odt")
        Informes.RellenaODT(Plantilla, Fila, DesdeDirectorio)
        Dim Zip As String = Path.Combine(Directorio, "plantilla.odt")
        ZipFile.CreateFromDirectory(Plantilla, Zip)
        Dim DesdeMemoria As String = Path.Combine(Directorio, "memoria.odt")
        Using Odt As New MemoryStream(File.ReadAllBytes(Zip))
            Informes.RellenaODT(Odt, Fila, DesdeMemoria)
        End Using
        ' The zip built from the same directory must fill exactly like the directory itself.
        For Each Fichero As String In {DesdeDirectorio, DesdeMemoria}
            ' The trailing < checks that the value ends the text run, with nothing of the marker
            ' left after it.
            Assert.Contains("Cliente: Ana<", LeeParte(Fichero, "content.xml"))
            Assert.Contains("Informe de Empresa de Ana<", LeeParte(Fichero, "styles.xml"))
        Next
    End Sub

    <Fact>
    Public Sub ReemplazaXMLODT_EscapaValores_DBNullVacio_YConservaSaltosDeLinea()
        Dim Tabla As New DataTable()
        Tabla.Columns.Add("Nombre")
        Tabla.Columns.Add("Nota")
        ' The value mixes every escaped character with a literal line-break element; the expected
        ' output escapes the characters yet keeps that element, and the DBNull column becomes
        ' empty.
        Tabla.Rows.Add("A & B <""c""> 'd'<text:line-break/>e", DBNull.Value)
        Assert.Equal("<p>A &amp; B &lt;&quot;c&quot;&gt; &apos;d&apos;<text:line-break/>e</p><p></p>",
                     Informes.ReemplazaXMLODT("<p>$Nombre$</p><p>$Nota$</p>", Tabla.Rows(0)))
    End Sub

    <Fact>
    Public Sub RellenaODT_DesdeFila_RellenaMarcasCEnContentYStyles()
        Dim Odt As String = CreaODT("content.xml", Cabecera & "<text:p>#C#Cliente# debe #C#Importe#</text:p>" & vbLf & "</office:document-content>" & vbLf,
                                    "styles.xml", Estilos)
        ' This overload rewrites the given package in place from a single row.
        Informes.RellenaODT(Clientes("Ana").Rows(0), Odt)
        Assert.Contains("<text:p>Ana debe 10</text:p>", LeeParte(Odt, "content.xml"))
        Assert.Contains("<text:p>Empresa de Ana</text:p>", LeeParte(Odt, "styles.xml"))
    End Sub

    <Fact>
    Public Sub RellenaODT_DesdeDataSet_RepiteLaFilaDeTablaPorCadaFilaDelDetalle()
        Dim Odt As String = CreaODT("content.xml", Cabecera & "<text:p>Pedido de #C#Cliente#</text:p>" & vbLf & "<table:table>" & vbLf &
                                    "<table:table-row>" & vbLf & "<table:table-cell><text:p>#F#Lineas#Articulo# para #C#Cliente#</text:p><text:p>#C#Fecha#|#C#Pagado#</text:p></table:table-cell>" & vbLf &
                                    "</table:table-row>" & vbLf & "</table:table>" & vbLf & "</office:document-content>" & vbLf,
                                    "styles.xml", Estilos)
        ' Without a key column all three Lineas rows repeat under the one header, including Silla
        ' and Lámpara whose Id is 2 while Ana's is 1.
        Informes.RellenaODT(Pedidos("Ana"), Odt)
        Dim Contenido As String = LeeParte(Odt, "content.xml")
        Assert.Contains("<text:p>Pedido de Ana</text:p>", Contenido)
        Dim Mesa As Integer = Contenido.IndexOf("Mesa para Ana")
        Dim Silla As Integer = Contenido.IndexOf("Silla para Ana")
        Dim Lampara As Integer = Contenido.IndexOf("Lámpara para Ana")
        Assert.True(Mesa > 0 AndAlso Silla > Mesa AndAlso Lampara > Silla, Contenido)
        ' Null Fecha renders empty and null Pagado renders No, giving |No.
        Assert.Contains("<text:p>|No</text:p>", Contenido)
        ' Splitting on the opening tag yields one more piece than occurrences: the single template
        ' row became three.
        Assert.Equal(3, Contenido.Split({"<table:table-row>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<text:p>Empresa de Ana</text:p>", LeeParte(Odt, "styles.xml"))
    End Sub

    <Fact>
    Public Sub RellenaODT_CampoCDeDosLetras_SeRellenaEnLineaYEnFilaRepetida()
        Dim Odt As String = CreaODT("content.xml", Cabecera & "<text:p>Pedido #C#Id# de #C#Cliente#</text:p>" & vbLf & "<table:table-row>" & vbLf &
                                    "<table:table-cell><text:p>#F#Lineas#Articulo# del #C#Id#</text:p></table:table-cell>" & vbLf &
                                    "</table:table-row>" & vbLf & "</office:document-content>" & vbLf,
                                    "styles.xml", Estilos)
        Informes.RellenaODT(Pedidos("Ana"), Odt)
        Dim Contenido As String = LeeParte(Odt, "content.xml")
        Assert.Contains("<text:p>Pedido 1 de Ana</text:p>", Contenido)
        ' The repeated row takes #C#Id# from the header, so Lámpara, whose own detail Id is 2,
        ' still shows 1.
        Assert.Contains("<text:p>Lámpara del 1</text:p>", Contenido)
    End Sub

    <Fact>
    Public Sub RellenaODT_PorIndiceConHuecosE_RellenaLosHuecosEnOrdenUnCuerpoPorPagina()
        Dim Rellena As Func(Of String(), String()) =
            Function(Nombres)
                Dim Odt As String = CreaODT("content.xml", Cabecera & "<office:body>" & vbLf & "<office:text>" & vbLf & "<text:p>#E#1#Cliente#</text:p>" & vbLf &
                                            "<text:p>#E#2#Cliente#</text:p>" & vbLf & "<text:p>#E#3#Cliente#</text:p>" & vbLf & "</office:text>" & vbLf &
                                            "</office:body>" & vbLf & "</office:document-content>" & vbLf,
                                            "styles.xml", Estilos, "meta.xml", "<office:document-meta/>" & vbLf)
                ' Keyed by Id, each body copy takes as many records as it has #E# slots, three
                ' here; the regex below matches only body openings and plain paragraphs.
                Informes.RellenaODT(Pedidos(Nombres), "Id", Odt)
                ' "|" marca el comienzo de cada copia del cuerpo.
                Return Text.RegularExpressions.Regex.Matches(LeeParte(Odt, "content.xml"), "<office:text>|<text:p>([^<]*)</text:p>").Cast(Of Text.RegularExpressions.Match)().
                    Select(Function(Marca) If(Marca.Groups(1).Success, Marca.Groups(1).Value, "|")).ToArray()
            End Function
        ' Seven names over three slots need three copies: A to C, D to F, then G with two slots
        ' left empty; three names fit in one copy.
        Assert.Equal({"|", "A", "B", "C", "|", "D", "E", "F", "|", "G", "", ""}, Rellena({"A", "B", "C", "D", "E", "F", "G"}))
        Assert.Equal({"|", "A", "B", "C"}, Rellena({"A", "B", "C"}))
    End Sub

    <Fact>
    Public Sub RellenaODT_PorIndice_CuerpoPorRegistro_DetalleDelRegistro_SaltoEntreRegistros_YMeta()
        Dim Odt As String = CreaODT("content.xml", Cabecera & "<office:automatic-styles>" & vbLf & "</office:automatic-styles>" & vbLf & "<office:body>" & vbLf &
                                    "<office:text>" & vbLf & "<text:p>Pedido #C#Id# de #C#Cliente#</text:p>" & vbLf & "<table:table>" & vbLf &
                                    "<table:table-row>" & vbLf & "<table:table-cell><text:p>#F#Lineas#Articulo#</text:p><text:p>#C#Fecha#|#C#Pagado#</text:p></table:table-cell>" & vbLf &
                                    "</table:table-row>" & vbLf & "</table:table>" & vbLf & "</office:text>" & vbLf & "</office:body>" & vbLf & "</office:document-content>" & vbLf,
                                    "styles.xml", Estilos,
                                    "meta.xml", "<office:document-meta><office:meta>" & vbLf & "<meta:document-statistic meta:page-count=""1"" meta:paragraph-count=""3""/>" & vbLf & "</office:meta></office:document-meta>" & vbLf)
        ' Keyed by Id, Ana and Luis each get a body copy holding only their own detail rows.
        Informes.RellenaODT(Pedidos("Ana", "Luis"), "Id", Odt)
        Dim Contenido As String = LeeParte(Odt, "content.xml")
        ' Expected sequence: Ana's header and Mesa, the empty paragraph styled TSL4PB that
        ' separates records, then Luis with Silla and Lámpara; a missing text gives -1, which the
        ' sort check catches except in first place, hence the separate > 0 test.
        Dim Orden As Integer() = {"Pedido 1 de Ana", "Mesa", "TSL4PB""/>", "Pedido 2 de Luis", "Silla", "Lámpara"}.Select(Function(Texto) Contenido.IndexOf(Texto)).ToArray()
        Assert.True(Orden(0) > 0 AndAlso Orden.SequenceEqual(Orden.OrderBy(Function(Posicion) Posicion)), Contenido)
        ' One |No per detail row across both copies: one for Ana, two for Luis.
        Assert.Equal(3, Contenido.Split({"<text:p>|No</text:p>"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(1, Contenido.Split({"Mesa"}, StringSplitOptions.None).Length - 1)
        ' Exactly one separator between two records, and its style must be declared in the
        ' automatic styles.
        Assert.Equal(1, Contenido.Split({"<text:p text:style-name=""TSL4PB""/>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<style:style style:name=""TSL4PB""", Contenido)
        ' The test expects page-count 1 and paragraph-count 3 to be doubled for two records.
        Assert.Contains("meta:page-count=""2"" meta:paragraph-count=""6""", LeeParte(Odt, "meta.xml"))
    End Sub

End Class
