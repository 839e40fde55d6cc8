''' <summary>
''' Ayudas de las pruebas: plantillas ODT en ficheros temporales y lectura de los resultados.
''' </summary>
Module Ayudas

    ''' <summary>
    ''' Directorio plantilla del ejemplo, copiado junto a las pruebas.
    ''' </summary>
    Public ReadOnly Plantilla As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plantilla")

    Public Function DirectorioTemporal() As String
        Dim Retorno As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Retorno)
        Return Retorno
    End Function

    ''' <summary>
    ''' Crea un ODT con las partes dadas, por parejas de nombre y contenido.
    ''' </summary>
    Public Function CreaODT(ByVal ParamArray Partes As String()) As String
        Dim Fichero As String = Path.Combine(DirectorioTemporal(), "plantilla.odt")
        Using Zip As ZipArchive = ZipFile.Open(Fichero, ZipArchiveMode.Create)
            For i As Integer = 0 To Partes.Length - 1 Step 2
                Using Escritor As New StreamWriter(Zip.CreateEntry(Partes(i)).Open())
                    Escritor.Write(Partes(i + 1))
                End Using
            Next
        End Using
        Return Fichero
    End Function

    Public Function LeeParte(ByVal FicheroODT As String, ByVal Parte As String) As String
        Using Zip As ZipArchive = ZipFile.OpenRead(FicheroODT), Lector As New StreamReader(Zip.GetEntry(Parte).Open())
            Return Lector.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Texto de cada página del PDF, según pdftotext.
    ''' </summary>
    Public Function PaginasPdf(ByVal Pdf As Byte()) As String()
        Dim Fichero As String = Path.Combine(DirectorioTemporal(), "informe.pdf")
        File.WriteAllBytes(Fichero, Pdf)
        Using Proceso As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & Fichero & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim Texto As String = Proceso.StandardOutput.ReadToEnd()
            Proceso.WaitForExit()
            Return Texto.TrimEnd(ChrW(12)).Split(ChrW(12))
        End Using
    End Function

    Public Function Clientes(ByVal ParamArray Nombres As String()) As DataTable
        Dim Retorno As New DataTable("cabecera")
        Retorno.Columns.Add("Empresa")
        Retorno.Columns.Add("Cliente")
        Retorno.Columns.Add("Importe")
        For Each Nombre As String In Nombres
            Retorno.Rows.Add("Empresa de " & Nombre, Nombre, "10")
        Next
        Return Retorno
    End Function

End Module
