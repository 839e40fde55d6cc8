' Sustituto del gestor de servicios de OpenOffice por COM, programa anfitrión que no se reconstruye:
' CreateObject("com.sun.star.ServiceManager") crea la clase ServiceManager por su ProgId. Sólo los
' miembros que llama Informes; storeToURL convierte con LibreOffice mediante la misma llamada a
' soffice que tsWPF.Utilidades.odt.
Namespace OpenOffice

    <System.Runtime.InteropServices.ProgId("com.sun.star.ServiceManager")>
    Public Class ServiceManager
        Public Function createInstance(ByVal Servicio As String) As Object
            Return New Desktop()
        End Function

        Public Function Bridge_GetStruct(ByVal Estructura As String) As Object
            Return New PropertyValue()
        End Function
    End Class

    Public Class PropertyValue
        Public Name As String
        Public Value As Object
    End Class

    Public Class Desktop
        ''' <summary>
        ''' Carga el fichero de la URL; lanza una excepción si no existe.
        ''' </summary>
        Public Function loadComponentFromURL(ByVal URL As String, ByVal Marco As String, ByVal Opciones As Integer, ByVal Argumentos As Object()) As Object
            Dim Fichero As String = New Uri(URL).LocalPath
            If Not File.Exists(Fichero) Then Throw New FileNotFoundException("No se puede cargar " & URL, Fichero)
            Return New Documento With {.Fichero = Fichero}
        End Function

        Public Sub terminate()
        End Sub
    End Class

    Public Class Documento
        Friend Fichero As String

        ''' <summary>
        ''' Convierte el documento al fichero de la URL con el filtro FilterName de Propiedades.
        ''' </summary>
        Public Sub storeToURL(ByVal URL As String, ByVal Propiedades As Object())
            Dim Destino As String = New Uri(URL).LocalPath
            Dim Formato As String = Path.GetExtension(Destino).TrimStart("."c)
            For Each Propiedad As PropertyValue In Propiedades
                If Propiedad.Name = "FilterName" Then Formato = Formato & ":" & Propiedad.Value.ToString()
            Next
            Dim Directorio As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
            Directory.CreateDirectory(Directorio)
            Try
                File.Copy(tsWPF.Utilidades.odt.ConvierteConLibreOffice(Fichero, Formato, Directorio), Destino, True)
            Finally
                Directory.Delete(Directorio, True)
            End Try
        End Sub

        Public Sub dispose()
        End Sub
    End Class

End Namespace
