Module Programa

    ''' <summary>
    ''' Rellena la plantilla ODT del directorio plantilla con dos clientes y escribe ejemplo.pdf,
    ''' una página por cliente.
    ''' </summary>
    Sub Main()
        Dim Valores As New DataTable("Clientes")
        Valores.Columns.Add("Empresa")
        Valores.Columns.Add("Cliente")
        Valores.Columns.Add("Importe")
        Valores.Rows.Add("Ejemplo S.L.", "Ana García", "120,50 €")
        Valores.Rows.Add("Ejemplo S.L.", "Pérez & Hijos", "75,00 €")
        Dim Fichero As String = Path.GetFullPath("ejemplo.pdf")
        Using Pdf As MemoryStream = tsUtilidadesInformes.Informes.CCODTaPDF(Path.GetFullPath("plantilla"), Valores)
            File.WriteAllBytes(Fichero, Pdf.ToArray())
        End Using
        Console.WriteLine("PDF escrito en " & Fichero)
    End Sub

End Module
