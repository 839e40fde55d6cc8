' Sustituto de tsZIP, librería del fabricante que no se puede obtener: sólo los miembros que
' llama Informes, que pasan el trabajo a System.IO.Compression del framework.
Namespace tsZIP
    Public Class zip

        ''' <summary>
        ''' Extrae todas las entradas del zip contenido en Fichero dentro de Directorio. Lee el
        ''' stream desde el principio y lo deja abierto, pues se extrae una vez por registro.
        ''' </summary>
        Public Shared Sub ExtraeTodoDeZip(ByVal Fichero As Stream, ByVal Directorio As String, ByVal Opcion As Boolean)
            Fichero.Seek(0, SeekOrigin.Begin)
            Using Zip As New ZipArchive(Fichero, ZipArchiveMode.Read, True)
                Zip.ExtractToDirectory(Directorio)
            End Using
        End Sub

        ''' <summary>
        ''' Comprime el contenido de Directorio, con entradas relativas a él, en FicheroZip,
        ''' sustituyendo el fichero si ya existe.
        ''' </summary>
        Public Shared Sub ComprimeDirectorio(ByVal Directorio As String, ByVal FicheroZip As String, ByVal Opcion As Boolean)
            If File.Exists(FicheroZip) Then File.Delete(FicheroZip)
            ZipFile.CreateFromDirectory(Directorio, FicheroZip)
        End Sub

        ''' <summary>
        ''' Escribe la entrada Entrada de FicheroZip en FicheroDestino, sustituyéndolo.
        ''' </summary>
        Public Shared Sub ExtraeDeZip(ByVal FicheroZip As String, ByVal Entrada As String, ByVal FicheroDestino As String)
            Using Zip As ZipArchive = ZipFile.OpenRead(FicheroZip)
                Zip.GetEntry(Entrada).ExtractToFile(FicheroDestino, True)
            End Using
        End Sub

        ''' <summary>
        ''' Guarda Fichero en FicheroZip como Entrada, sustituyendo la entrada de ese nombre.
        ''' </summary>
        Public Shared Sub AñadeAZip(ByVal FicheroZip As String, ByVal Fichero As String, ByVal Entrada As String, ByVal Opcion As Object)
            Using Zip As ZipArchive = ZipFile.Open(FicheroZip, ZipArchiveMode.Update)
                Dim Anterior As ZipArchiveEntry = Zip.GetEntry(Entrada)
                If Anterior IsNot Nothing Then Anterior.Delete()
                Zip.CreateEntryFromFile(Fichero, Entrada)
            End Using
        End Sub

    End Class
End Namespace
