' Sustituto de tsl5, librería del fabricante que no se puede obtener: sólo los miembros que llama
' Informes, sobre System.IO del framework.
Namespace tsl5
    Public Class Utilidades

        ''' <summary>
        ''' Copia el árbol de directorios Origen en Destino. Los demás parámetros se aceptan como los
        ''' pasa Informes; este sustituto no los usa.
        ''' </summary>
        Public Shared Sub CopiaDirectorio(ByVal Origen As String, ByVal Destino As String, ByVal Opcion1 As Boolean, ByVal Opcion2 As Boolean, ByVal Opcion3 As Object, ByVal Opcion4 As Object, ByVal Opcion5 As Integer, ByVal Opcion6 As Boolean, ByVal Opcion7 As Boolean)
            Directory.CreateDirectory(Destino)
            For Each Fichero As String In Directory.GetFiles(Origen)
                File.Copy(Fichero, Path.Combine(Destino, Path.GetFileName(Fichero)), True)
            Next
            For Each Directorio As String In Directory.GetDirectories(Origen)
                CopiaDirectorio(Directorio, Path.Combine(Destino, Path.GetFileName(Directorio)), Opcion1, Opcion2, Opcion3, Opcion4, Opcion5, Opcion6, Opcion7)
            Next
        End Sub

        ''' <summary>
        ''' Devuelve un nombre de fichero nuevo y único en el directorio temporal, con la extensión dada.
        ''' </summary>
        Public Shared Function ObtieneFicheroAleatorio(ByVal Extension As String) As String
            Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & "." & Extension)
        End Function

    End Class
End Namespace
