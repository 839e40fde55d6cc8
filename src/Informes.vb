' Fills ODT templates with values from a DataRow or DataSet and can turn the results into PDF. It
' does this by unpacking the ODT zip, replacing markers in content.xml and styles.xml, and packing
' it again. There are two marker schemes. $Column$ markers are handled by ReemplazaXMLODT, which
' the CCODTaPDF overloads use to fill one copy per DataTable row, export each copy to PDF and
' merge them into one MemoryStream. #C#, #F# and #E# markers are expanded line by line by the
' RellenaXML overloads, which repeat table rows per detail record and, in the indexed overload,
' repeat the whole document body per header record. ValorXML formats and escapes each value for
' XML, CorrigeMeta scales meta.xml statistics by the record count, and ODTAPDF drives an office
' suite over COM to store a document as PDF. CCODTaPDF holds an exclusive FileStream on a numbered
' .tmp file for the whole conversion so that concurrent calls pick different temporary names.
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' All members are Shared and the class keeps no fields, so each call's state lives in locals,
''' temporary files and the caller's DataSet.
''' </summary>
Public Class Informes
    ''' <summary>
    ''' Crea un fichero PDF rellenando una plantilla ODT con los datos contenidos en un datatable
    ''' </summary>
    ''' <param name="PlantillaODT">Fichero de plantilla ODT</param>
    ''' <param name="Valores">Datatable con los registros a rellenar</param>
    ''' <param name="DirectorioTemporal">Directorio temporal a usar, opcional.</param>
    ''' <returns>StreamPDF</returns>
    ''' <remarks></remarks>
    Public Shared Function CCODTaPDF(ByVal PlantillaODT As String, ByVal Valores As DataTable, Optional ByVal DirectorioTemporal As String = "") As MemoryStream
        ' fs holds the exclusive lock on the chosen .tmp file from the moment it is acquired until
        ' the Finally block, and every temporary name used below is derived from that file's name.
        Dim fs As FileStream = Nothing

        'Directorio temporal. Bloqueo si no existe
        If DirectorioTemporal = "" Then DirectorioTemporal = Application.StartupPath + "\CCO_TMP\"
        If Not Directory.Exists(DirectorioTemporal) Then Directory.CreateDirectory(DirectorioTemporal)

        ' FicheroTMP is the lock file; the .odt, .dir and .pdf names hang off it, so two calls
        ' holding different locks never share work files.
        Dim FicheroTMP, FicheroTMPODT, DirectorioTMP, FichePDFTMP As String
        Dim Intento As Integer
        Try
            'Obtiene ficheros temporales 
            While 1 = 1
                ' Bloquea el primer fichero temporal
                Do
                    ' Intento is not reset when the outer loop repeats, so after a failed cleanup
                    ' the search resumes at the next number: if ODTaPDF-1.tmp is locked elsewhere
                    ' and cleanup of ODTaPDF-2 fails, the next candidate is ODTaPDF-3.tmp.
                    Intento = Intento + 1
                    FicheroTMP = DirectorioTemporal + "ODTaPDF-" + Intento.ToString + ".tmp"
                Loop While Not BloqueaFicheroProceso(FicheroTMP, fs)
                ' For a lock file named ODTaPDF-2.tmp, the work files are ODTaPDF-2.tmp.odt,
                ' ODTaPDF-2.tmp.dir and ODTaPDF-2.tmp.pdf.
                FicheroTMPODT = FicheroTMP + ".odt"
                DirectorioTMP = FicheroTMP + ".dir"
                FichePDFTMP = FicheroTMP + ".pdf"
                ' Borra fichero y directorio si existen
                Try
                    ' Leftovers from an earlier run under the same number are removed first; if
                    ' any removal throws, the Catch closes the lock and the outer loop tries
                    ' another number.
                    If File.Exists(FicheroTMPODT) Then File.Delete(FicheroTMPODT)
                    If Directory.Exists(DirectorioTMP) Then Directory.Delete(DirectorioTMP, True)
                    If File.Exists(FichePDFTMP) Then File.Delete(FichePDFTMP)
                    ' The loop is left only once all three deletions have succeeded, with fs still
                    ' holding the lock.
                    Exit While
                Catch ex As Exception
                    ' No ha podido borrar. Usamos otro nombre de fichero
                    fs.Close()
                End Try
            End While
            'Creamos un múltiple pdf
            Dim pdfs(Valores.Rows.Count - 1) As MemoryStream
            ' Intento is reused as the row index because the lock number is no longer needed once
            ' FicheroTMP is built; with zero rows the pdfs array is empty and the loop body never
            ' runs.
            For Intento = 0 To Valores.Rows.Count - 1
                ' Appends a diagnostic line per row to a fixed log path; Anadelogtxt swallows its
                ' own errors, so logging cannot stop the conversion.
                Anadelogtxt(FicheroTMPODT & " " & DirectorioTMP, "c:\tmp\logodt.txt")
                ' PlantillaODT is a String, so this call binds to the RellenaODT overload that
                ' copies a directory: the template must be an unpacked ODT folder holding
                ' content.xml and styles.xml.
                RellenaODT(PlantillaODT, Valores.Rows(Intento), FicheroTMPODT, DirectorioTMP)
                ' The filled ODT on disk is exported and its bytes are wrapped in a MemoryStream,
                ' so the PDF lives only in memory and the work files can be removed right away.
                pdfs(Intento) = New MemoryStream(tsWPF.Utilidades.odt.ExportarApdf(FicheroTMPODT))
                If pdfs(Intento).CanSeek Then pdfs(Intento).Seek(0, SeekOrigin.Begin)
                ' Clearing the work files after each row ensures the next row is built from a
                ' fresh copy of the template rather than from an already filled one.
                If File.Exists(FicheroTMPODT) Then File.Delete(FicheroTMPODT)
                If Directory.Exists(DirectorioTMP) Then Directory.Delete(DirectorioTMP, True)
                If File.Exists(FichePDFTMP) Then File.Delete(FichePDFTMP)
            Next
            Try
                ' All per-row PDFs are merged into one document in row order and returned as a new
                ' MemoryStream.
                Dim Retorno = New MemoryStream(TSpdfUtils.pdf.UnePdfs(pdfs, True, True, Nothing, True))
                Return Retorno
            Catch ex As Exception
                ' Re-throwing with ex as InnerException keeps the original exception and stack for
                ' the caller while giving a plain Exception type.
                Throw New Exception(ex.Message, ex)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            Try
                ' Closing releases the lock so another call can reuse this number; the .tmp file
                ' itself stays on disk and is simply reopened by later calls.
                If fs IsNot Nothing Then fs.Close()
            Catch ex As Exception
            End Try

        End Try

    End Function

    ''' <summary>
    ''' Appends a timestamped line with the process working set and private memory size, so memory
    ''' growth can be followed row by row in CCODTaPDF. Any error is swallowed.
    ''' </summary>
    Friend Shared Sub Anadelogtxt(Mensaje As String, FicheroLog As String)
        Dim sw As StreamWriter
        Try
            ' Line breaks inside the message become "---" so each log entry stays on a single
            ' line.
            Mensaje = Mensaje.Replace(vbCrLf, "---")
            If File.Exists(FicheroLog) Then
                sw = File.AppendText(FicheroLog)
            Else
                sw = File.CreateText(FicheroLog)
            End If
            ' The two memory figures are padded to 20 characters so the columns line up, giving
            ' lines of the form time|Ws: <working set> PMS: <private bytes>|message.
            Mensaje = Now.ToString & "|" & "Ws: " & Process.GetCurrentProcess.WorkingSet64.ToString.PadLeft(20) & " " &
                      "PMS: " & Process.GetCurrentProcess.PrivateMemorySize64.ToString.PadLeft(20) & "|" &
                      Mensaje
            sw.WriteLine(Mensaje)
            sw.Close()
        Catch ex As Exception
        Finally
            Try
                ' A second Close on an already closed writer is harmless; if the writer was never
                ' assigned, the resulting exception is caught here.
                sw.Close()
            Catch
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Crea un fichero PDF rellenando una plantilla ODT con los datos contenidos en un datatable
    ''' </summary>
    ''' <param name="PlantillaODT">Fichero de plantilla ODT</param>
    ''' <param name="Valores">Datatable con los registros a rellenar</param>
    ''' <param name="DirectorioTemporal">Directorio temporal a usar, opcional.</param>
    ''' <returns>StreamPDF</returns>
    ''' <remarks></remarks>
    Public Shared Function CCODTaPDF(ByVal msPlantillaODT As MemoryStream, ByVal Valores As DataTable, Optional ByVal DirectorioTemporal As String = "") As MemoryStream
        ' Same flow as the path overload, but the template is an ODT zip held in a MemoryStream
        ' and is passed to the RellenaODT overload that unzips it; this version writes no log
        ' line.
        Dim fs As FileStream = Nothing

        'Directorio temporal. Bloqueo si no existe
        If DirectorioTemporal = "" Then DirectorioTemporal = Application.StartupPath + "\CCO_TMP\"
        If Not Directory.Exists(DirectorioTemporal) Then Directory.CreateDirectory(DirectorioTemporal)

        Dim FicheroTMP, FicheroTMPODT, DirectorioTMP, FichePDFTMP As String
        Dim Intento As Integer
        Try
            'Obtiene ficheros temporales 
            While 1 = 1
                ' Bloquea el primer fichero temporal
                Do
                    Intento = Intento + 1
                    FicheroTMP = DirectorioTemporal + "ODTaPDF-" + Intento.ToString + ".tmp"
                Loop While Not BloqueaFicheroProceso(FicheroTMP, fs)
                FicheroTMPODT = FicheroTMP + ".odt"
                DirectorioTMP = FicheroTMP + ".dir"
                FichePDFTMP = FicheroTMP + ".pdf"
                ' Borra fichero y directorio si existen
                Try
                    If File.Exists(FicheroTMPODT) Then File.Delete(FicheroTMPODT)
                    If Directory.Exists(DirectorioTMP) Then Directory.Delete(DirectorioTMP, True)
                    If File.Exists(FichePDFTMP) Then File.Delete(FichePDFTMP)
                    Exit While
                Catch ex As Exception
                    ' No ha podido borrar. Usamos otro nombre de fichero
                    fs.Close()
                End Try
            End While
            'Creamos un múltiple pdf
            Dim pdfs(Valores.Rows.Count - 1) As MemoryStream
            For Intento = 0 To Valores.Rows.Count - 1
                ' The same template stream is handed over for every row, and each call unpacks it
                ' again into DirectorioTMP after deleting that directory.
                RellenaODT(msPlantillaODT, Valores.Rows(Intento), FicheroTMPODT, DirectorioTMP)
                pdfs(Intento) = New MemoryStream(tsWPF.Utilidades.odt.ExportarApdf(FicheroTMPODT))
                If File.Exists(FicheroTMPODT) Then File.Delete(FicheroTMPODT)
                If Directory.Exists(DirectorioTMP) Then Directory.Delete(DirectorioTMP, True)
                If File.Exists(FichePDFTMP) Then File.Delete(FichePDFTMP)
            Next
            ' Here the merge has no inner Try; a failure is wrapped once by the outer Catch.
            Dim Retorno = New MemoryStream(TSpdfUtils.pdf.UnePdfs(pdfs, True, True, Nothing, True))
            Return Retorno
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            Try
                If fs IsNot Nothing Then fs.Close()
            Catch ex As Exception
            End Try

        End Try

    End Function
    ''' <summary>
    ''' Tries to take exclusive ownership of a file, creating it if needed. On success it returns
    ''' True and leaves the open stream in fs, which the caller must close to release the lock.
    ''' </summary>
    Friend Shared Function BloqueaFicheroProceso(ByVal NombreFichero As String, ByRef fs As FileStream) As Boolean
        Try
            ' FileShare.None makes any other open of the same file fail until this stream is
            ' closed, which is what lets callers use the file as a cross-process lock.
            fs = File.Open(NombreFichero, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read, System.IO.FileShare.None)
            Return True
        Catch ex As Exception
            ' Any failure, such as the file being held by another caller, returns False and leaves
            ' fs unchanged.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rellena una plantilla ODT con los valores contenidos en un datarow.
    ''' La plantilla ODT tienen marcas que se sustituyen por el nombre de columnas entre dos signos $, por ejemplo "El cliente $Cliente$ tiene la ref. $referencia$"
    ''' </summary>
    ''' <param name="PlantillaOdt"></param>
    ''' <param name="Valores"></param>
    ''' <param name="FicheroODTRelleno"></param>
    ''' <param name="DirectorioTemporal"></param>
    ''' <remarks></remarks>
    Public Shared Sub RellenaODT(ByVal PlantillaOdt As MemoryStream, ByVal Valores As DataRow, ByVal FicheroODTRelleno As String, Optional ByVal DirectorioTemporal As String = "")
        ' Unpacks the template zip from the stream into a work directory, replaces $Column$
        ' markers in content.xml and styles.xml with the row's values, and zips the directory into
        ' FicheroODTRelleno.
        Try
            ' Without DirectorioTemporal the work directory is the output name plus ".dir.tmp",
            ' for example out.odt.dir.tmp.
            Dim Directorio As String = FicheroODTRelleno + ".dir.tmp"
            If DirectorioTemporal <> "" Then Directorio = DirectorioTemporal
            ' The directory is wiped first so files left from a previous row or run cannot end up
            ' in the new package.
            If Directory.Exists(Directorio) Then Directory.Delete(Directorio, True)
            tsZIP.zip.ExtraeTodoDeZip(PlantillaOdt, Directorio, True)

            'Rellenamos XML content.xml
            Dim FicheroContentOriginal As String = Directorio + "\content.xml"
            Dim FicheroStylesOriginal As String = Directorio + "\styles.xml"
            ' Both parts are filled because in ODF, page headers and footers live in styles.xml
            ' while the body lives in content.xml. Each XML text is re-indented before
            ' replacement; if it does not parse, IndentaXML hands it back unchanged.
            Dim ContenidoRelleno As String = ReemplazaXMLODT(IndentaXML(My.Computer.FileSystem.ReadAllText(FicheroContentOriginal)), Valores)
            Dim StylesRelleno As String = ReemplazaXMLODT(IndentaXML(My.Computer.FileSystem.ReadAllText(FicheroStylesOriginal)), Valores)
            My.Computer.FileSystem.WriteAllText(FicheroContentOriginal, ContenidoRelleno, False)
            My.Computer.FileSystem.WriteAllText(FicheroStylesOriginal, StylesRelleno, False)
            ' The filled directory is packed back into an ODT at FicheroODTRelleno.
            tsZIP.zip.ComprimeDirectorio(Directorio, FicheroODTRelleno, False)
        Catch ex As Exception
            ' The message is prefixed with "Error en RellenaODT" and the original exception is
            ' kept as InnerException.
            Throw New Exception("Error en RellenaODT " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Re-serialises XML text through XDocument, which reformats it with indentation.
    ''' </summary>
    Public Shared Function IndentaXML(ByVal xml As String) As String
        Try
            ' XDocument.ToString does not emit the XML declaration, so the returned text starts at
            ' the root element.
            Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xml)
            Return doc.ToString()
        Catch ex As Exception
            ' Text that is not well-formed XML is returned as it came in, so callers never get an
            ' exception from this method.
            Return xml
        End Try
    End Function


    ''' <summary>
    ''' Rellena una plantilla ODT con los valores contenidos en un datarow.
    ''' La plantilla ODT tienen marcas que se sustituyen por el nombre de columnas entre dos signos $, por ejemplo "El cliente $Cliente$ tiene la ref. $referencia$"
    ''' </summary>
    ''' <param name="DirectorioPlantilla"></param>
    ''' <param name="Valores"></param>
    ''' <param name="FicheroODTRelleno"></param>
    ''' <param name="DirectorioTemporal"></param>
    ''' <remarks></remarks>
    Public Shared Sub RellenaODT(ByVal DirectorioPlantilla As String, ByVal Valores As DataRow, ByVal FicheroODTRelleno As String, Optional ByVal DirectorioTemporal As String = "")
        ' Same as the stream overload, except the template is an already unpacked ODT directory
        ' that is copied into the work directory instead of being extracted from a zip.
        Try
            Dim Directorio As String = FicheroODTRelleno & ".dir.tmp"
            If DirectorioTemporal <> "" Then Directorio = DirectorioTemporal
            If System.IO.Directory.Exists(Directorio) Then System.IO.Directory.Delete(Directorio, True)
            ' The copy lands in a directory that was just deleted, so the work directory holds
            ' only the template's files.
            tsl5.Utilidades.CopiaDirectorio(DirectorioPlantilla, Directorio, True, True, Nothing, Nothing, 0, False, False)

            'Rellenamos XML content.xml
            Dim FicheroContentOriginal As String = Directorio & "\content.xml"
            Dim FicheroStylesOriginal As String = Directorio & "\styles.xml"
            ' Unlike the stream overload, the XML is not re-indented before replacement here.
            Dim ContenidoRelleno As String = ReemplazaXMLODT(My.Computer.FileSystem.ReadAllText(FicheroContentOriginal), Valores)
            Dim StylesRelleno As String = ReemplazaXMLODT(My.Computer.FileSystem.ReadAllText(FicheroStylesOriginal), Valores)
            My.Computer.FileSystem.WriteAllText(FicheroContentOriginal, ContenidoRelleno, False)
            My.Computer.FileSystem.WriteAllText(FicheroStylesOriginal, StylesRelleno, False)
            tsZIP.zip.ComprimeDirectorio(Directorio, FicheroODTRelleno, False)
        Catch ex As Exception
            Throw New Exception("Error en RellenaODT " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sustituye dentro del texto las marcas por el contenido en valores.
    ''' Las marcas de ODT se componen del nombre de columna entre $ (dolares)
    ''' </summary>
    ''' <param name="Texto"></param>
    ''' <param name="Valores"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReemplazaXMLODT(ByVal Texto As String, ByVal Valores As DataRow) As String
        ' Replaces every $ColumnName$ marker in Texto with the row's value for that column,
        ' escaped for XML. Columns are processed in table order, so a substituted value that
        ' itself contains the marker of a later column is replaced again.
        Try
            Dim Retorno As String = Texto
            ' A column that has no marker in the text costs a pass but changes nothing.
            For Columnas As Integer = 0 To Valores.Table.Columns.Count - 1
                ' A DBNull value converts to an empty string, so a null column empties its marker.
                Dim Valor As String = Valores(Columnas).ToString
                ' & is escaped first; doing it later would turn the ampersands of the entities
                ' produced below into &amp;amp;.
                Valor = Valor.Replace("&", "&amp;")
                Valor = Valor.Replace("""", "&quot;")
                Valor = Valor.Replace("'", "&apos;")
                Valor = Valor.Replace("<", "&lt;")
                Valor = Valor.Replace(">", "&gt;")
                ' A value that already contains the literal "<text:line-break/>" has that tag
                ' restored after escaping, so it still becomes a line break in the document.
                Valor = Valor.Replace("&lt;text:line-break/&gt;", "<text:line-break/>")
                ' For a column named Cliente with value "A&B", every "$Cliente$" becomes
                ' "A&amp;B"; matching is case-sensitive on the column name.
                Retorno = Retorno.Replace("$" & Valores.Table.Columns(Columnas).ColumnName & "$", Valor)
            Next
            Return Retorno
        Catch ex As Exception
            Throw New Exception("Error en RellenaODT " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Devuele un string con el valor para ser insertado en un documento XML
    ''' </summary>
    ''' <param name="Valor"></param>
    ''' <param name="tipo"></param>
    ''' <param name="SiNoComoX">Indica si los booleanos se tratan como Si/No, o como X/(Vacio)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValorXML(ByVal Valor As Object, ByVal tipo As System.Type, Optional ByVal SiNoComoX As Boolean = False) As String
        ' Converts one DataTable cell to text for insertion into ODT XML, choosing the format by
        ' the column's DataType rather than by the value's runtime type. Strings and byte arrays
        ' are escaped; dates, flags and numbers are formatted.
        If tipo Is GetType(String) Or tipo Is GetType(Byte()) Then
            If tipo Is GetType(Byte()) Then
                ' Byte arrays shorter than 5 bytes become an empty string; longer ones are decoded
                ' as UTF-16 (Encoding.Unicode). The Length call is late-bound through Object.
                If Valor.length < 5 Then
                    Valor = ""
                Else
                    Valor = System.Text.Encoding.Unicode.GetString(Valor)
                End If
            Else
                Valor = Valor.ToString()
            End If

            ' Line breaks are turned into the ODF tag before escaping and restored after it.
            ' Example: "a<b" CRLF "c" becomes "a<b<text:line-break/>c", then
            ' "a&lt;b&lt;text:line-break/&gt;c", then finally "a&lt;b<text:line-break/>c".
            If Valor.Contains(vbCrLf) Then Valor = Valor.Replace(vbCrLf, "<text:line-break/>")

            Valor = Valor.Replace("&", "&amp;")
            Valor = Valor.Replace("""", "&quot;")
            Valor = Valor.Replace("'", "&apos;")
            Valor = Valor.Replace("<", "&lt;")
            Valor = Valor.Replace(">", "&gt;")
            Valor = Valor.Replace("&lt;text:line-break/&gt;", "<text:line-break/>")
        ElseIf tipo Is GetType(Date) Then
            ' A DBNull date becomes empty; any other value uses the current culture's short date
            ' format.
            If Valor Is DBNull.Value Then
                Valor = ""
            Else
                Valor = CDate(Valor).ToShortDateString()
            End If
        ElseIf tipo Is GetType(ULong) Then
            ' ULong columns are treated as flags: 1 gives "Si", or "X" when SiNoComoX is set; any
            ' other value, Nothing or DBNull gives "No", or an empty string with SiNoComoX.
            If Valor Is Nothing Or Valor Is DBNull.Value Then
                If SiNoComoX Then
                    Valor = ""
                Else
                    Valor = "No"
                End If
            Else
                If SiNoComoX Then
                    If Valor = 1 Then
                        Valor = "X"
                    Else
                        Valor = ""
                    End If
                Else
                    If Valor = 1 Then
                        Valor = "Si"
                    Else
                        Valor = "No"
                    End If
                End If
            End If
        ElseIf tipo Is GetType(Boolean) Then
            ' DBNull counts as False, as in the ULong branch.
            If Valor Is DBNull.Value Then Valor = False
            ' Same Si/No versus X/empty mapping as the ULong branch, driven by the Boolean value.
            If SiNoComoX Then
                If Valor Then
                    Valor = "X"
                Else
                    Valor = ""
                End If
            Else
                If Valor Then
                    Valor = "Si"
                Else
                    Valor = "No"
                End If
            End If
        Else
            ' Integer, Short and Long get thousands grouping with no decimals, and every other
            ' type gets two decimals, both in the current culture: in en-US, 1234 gives "1,234"
            ' and 1234.5 gives "1,234.50".
            If (tipo Is GetType(Integer) Or tipo Is GetType(Short) Or tipo Is GetType(Long)) Then
                Valor = String.Format("{0:n0}", Valor)
            Else
                Valor = String.Format("{0:n2}", Valor)
            End If


        End If

        ' Valor is an Object by now holding a String, which the late-bound return converts to the
        ' declared String type.
        Return Valor

    End Function

    ''' <summary>
    ''' Fills #C# and #F# markers in an ODT file in place, using a single header row. The row is
    ''' wrapped in a one-table DataSet named "cabecera" so it can go through the DataSet-based
    ''' RellenaXML.
    ''' </summary>
    Public Shared Sub RellenaODT(ByVal drCabecera As DataRow, ByVal FicheroODT As String, Optional ByVal SiNoComoX As Boolean = False)
        Try
            ' Four separate temporary files keep the original and filled versions of each part
            ' apart, since RellenaXML reads one file while writing the other.
            Dim FicheroTemporalContentOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
            Dim FicheroTemporalContentDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
            Dim FicheroTemporalStylesOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
            Dim FicheroTemporalStylesDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
            'Sacamos los ficheros XML del ODT y los RELLENAMOS
            tsZIP.zip.ExtraeDeZip(FicheroODT, "content.xml", FicheroTemporalContentOrigen)
            tsZIP.zip.ExtraeDeZip(FicheroODT, "styles.xml", FicheroTemporalStylesOrigen)
            Dim ds As New DataSet
            ' Clone copies only the schema, so the new table starts empty and receives just this
            ' row.
            Dim CabeceraClonado As DataTable = drCabecera.Table.Clone()
            ds.Tables.Add(CabeceraClonado)
            ' EnforceConstraints is turned off so that importing a row the cloned schema's
            ' constraints would reject does not throw.
            ds.EnforceConstraints = False
            CabeceraClonado.ImportRow(drCabecera)
            ' RellenaXML reads header values from Rows(0) of a table looked up as "Cabecera";
            ' DataTableCollection falls back to a case-insensitive match, so this name is found.
            CabeceraClonado.TableName = "cabecera"
            ' content.xml carries the body and styles.xml the page headers and footers, so both
            ' are filled with the same data.
            RellenaXML(ds, FicheroTemporalContentOrigen, FicheroTemporalContentDestino, SiNoComoX)
            RellenaXML(ds, FicheroTemporalStylesOrigen, FicheroTemporalStylesDestino, SiNoComoX)


            ' The filled parts are written back into the same ODT under their original entry
            ' names, so FicheroODT is modified in place.
            tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalContentDestino, "content.xml", Nothing)
            tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalStylesDestino, "styles.xml", Nothing)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the DataRow overload, but the caller supplies the DataSet. It must hold a table
    ''' named cabecera, in any letter case, with at least one row whenever the template uses #C#
    ''' markers, plus one table per name used in #F# markers.
    ''' </summary>
    Public Shared Sub RellenaODT(ByVal ds As System.Data.DataSet, ByVal FicheroODT As String, Optional ByVal SiNoComoX As Boolean = False)
        Dim FicheroTemporalContentOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalContentDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalStylesOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalStylesDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        'Sacamos los ficheros XML del ODT y los RELLENAMOS
        tsZIP.zip.ExtraeDeZip(FicheroODT, "content.xml", FicheroTemporalContentOrigen)
        tsZIP.zip.ExtraeDeZip(FicheroODT, "styles.xml", FicheroTemporalStylesOrigen)

        ' Only the first cabecera row is used for #C# markers; every row of a referenced detail
        ' table is repeated.
        RellenaXML(ds, FicheroTemporalContentOrigen, FicheroTemporalContentDestino, SiNoComoX)
        RellenaXML(ds, FicheroTemporalStylesOrigen, FicheroTemporalStylesDestino, SiNoComoX)

        tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalContentDestino, "content.xml", Nothing)
        tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalStylesDestino, "styles.xml", Nothing)
    End Sub

    ''' <summary>
    ''' Builds a multi-record document: the body of content.xml is repeated once per cabecera row,
    ''' with detail rows filtered by the CampoIndice column. styles.xml is filled from the first
    ''' cabecera row only, and meta.xml statistics are scaled to the record count.
    ''' </summary>
    Public Shared Sub RellenaODT(ByVal ds As System.Data.DataSet, ByVal CampoIndice As String, ByVal FicheroODT As String, Optional ByVal TipoInforme As Boolean = False, Optional ByVal SiNoComoX As Boolean = False)
        Dim FicheroTemporalContentOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalContentDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalStylesOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalStylesDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalMetaOrigen As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        Dim FicheroTemporalMetaDestino As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xml")
        'Sacamos los ficheros XML del ODT y los RELLENAMOS
        tsZIP.zip.ExtraeDeZip(FicheroODT, "content.xml", FicheroTemporalContentOrigen)
        tsZIP.zip.ExtraeDeZip(FicheroODT, "styles.xml", FicheroTemporalStylesOrigen)
        ' meta.xml is extracted as well, because its document statistics no longer match once the
        ' body is repeated.
        tsZIP.zip.ExtraeDeZip(FicheroODT, "meta.xml", FicheroTemporalMetaOrigen)
        ' Only content.xml goes through the indexed overload; styles.xml uses the single-header
        ' overload, so page headers and footers show the first record's values.
        RellenaXML(ds, FicheroTemporalContentOrigen, FicheroTemporalContentDestino, CampoIndice, TipoInforme, SiNoComoX)
        RellenaXML(ds, FicheroTemporalStylesOrigen, FicheroTemporalStylesDestino, SiNoComoX)
        ' The multiplier is the number of cabecera rows, matching the number of body copies
        ' written in the non-column case.
        CorrigeMeta(FicheroTemporalMetaOrigen, FicheroTemporalMetaDestino, ds.Tables("cabecera").Rows.Count)
        ' All three filled parts replace their originals inside FicheroODT.
        tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalMetaDestino, "meta.xml", Nothing)
        tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalContentDestino, "content.xml", Nothing)
        tsZIP.zip.AñadeAZip(FicheroODT, FicheroTemporalStylesDestino, "styles.xml", Nothing)
    End Sub

    ''' <summary>
    ''' Copies an XML file line by line, replacing #C#Campo# markers with fields from the first
    ''' Cabecera row. A table row containing #F#Tabla#Campo# markers is repeated once per row of
    ''' that table, with the markers filled from each detail row.
    ''' </summary>
    Public Shared Sub RellenaXML(ByVal ds As DataSet, ByVal FicheroOrigenXML As String, ByVal FicheroDestinoXML As String, Optional ByVal SiNoComoX As Boolean = False)
        Dim FicheroOrigen As TextReader = Nothing
        Dim FicheroDestino As TextWriter = Nothing
        Try
            FicheroOrigen = File.OpenText(FicheroOrigenXML)
            FicheroDestino = File.CreateText(FicheroDestinoXML)
            Dim Definicion As String = ""
            ' The loop reads one line ahead: the line that starts an iteration is only added to
            ' Definicion, and the line read next is the one processed and written.
            Dim Actual As String = FicheroOrigen.ReadLine
            While Actual IsNot Nothing
                Definicion = Definicion & Actual & vbCrLf
                Actual = FicheroOrigen.ReadLine
                If Actual IsNot Nothing Then
                    ' A table row is gathered up to the line containing its closing tag. The
                    ' search starts on the following line, so the row must span more than one
                    ' line, and a missing closing tag makes ReadLine return Nothing and the
                    ' Contains call throw.
                    If Actual.Contains("<table:table-row") Then
                        Dim Seccion As String = Actual
                        Do
                            Actual = FicheroOrigen.ReadLine
                            Seccion = Seccion & Actual & vbCrLf
                        Loop While Not Actual.Contains("</table:table-row>")
                        ' The first #F# marker in the row names the table that drives the
                        ' repetition, and every #F# marker in the row must use that same table
                        ' name.
                        If Seccion.Contains("#F#") Then
                            ' Tenemos una fila que depende de un detalle o tabla. Recuperamos la tabla
                            Dim pos As Integer = Seccion.IndexOf("#F#") + 3
                            Dim pos2 As Integer = Seccion.IndexOf("#", pos) - pos
                            Dim Tabla As String = Seccion.Substring(pos, pos2)
                            ' With zero rows in the detail table, the template row is written zero
                            ' times and disappears from the output.
                            For Each dr As DataRow In ds.Tables(Tabla).Rows
                                Dim r As String = Seccion
                                Dim pos_aux As Integer
                                ' Tenemos una tabla
                                ' Procesamos los campos de la tabla
                                While r.IndexOf("#F#") > 0
                                    ' Skipping 4 plus the table name length jumps over
                                    ' "#F#Lineas#" to the start of the field name; Replace then
                                    ' fills every occurrence of that exact marker at once, so the
                                    ' loop ends when none remain.
                                    pos_aux = r.IndexOf("#F#") + 4 + Tabla.Length
                                    Dim pos2_aux As Integer = r.IndexOf("#", pos_aux + 1) - pos_aux
                                    Dim Campo As String = r.Substring(pos_aux, pos2_aux)
                                    r = r.Replace("#F#" & Tabla & "#" & Campo & "#", ValorXML(dr(Campo), ds.Tables(Tabla).Columns(Campo).DataType, SiNoComoX))
                                End While

                                ' Procesamos los campos de la cabecera
                                While r.Contains("#C#")
                                    pos_aux = r.IndexOf("#C#") + 3
                                    Dim pos2_aux As Integer = r.IndexOf("#", pos_aux + 1) - pos_aux
                                    Dim Campo As String = r.Substring(pos_aux, pos2_aux)
                                    ' Header values always come from Rows(0), and the column's
                                    ' declared type picks the formatting in ValorXML; a marker
                                    ' naming a missing column throws.
                                    r = r.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(0).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                                End While

                                FicheroDestino.Write(r)
                            Next
                        Else
                            Dim pos_aux As Integer
                            ' Procesamos los campos de la cabecera
                            While Seccion.Contains("#C#")
                                pos_aux = Seccion.IndexOf("#C#") + 3
                                Dim pos2_aux As Integer = Seccion.IndexOf("#", pos_aux + 1) - pos_aux
                                Dim Campo As String = Seccion.Substring(pos_aux, pos2_aux)
                                Seccion = Seccion.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(0).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                            End While

                            FicheroDestino.Write(Seccion)
                        End If
                    Else
                        Dim pos_aux As Integer = 0
                        ' Procesamos los campos de la cabecera
                        While Actual.Contains("#C#")
                            pos_aux = Actual.IndexOf("#C#") + 3
                            Dim pos2_aux As Integer = Actual.IndexOf("#", pos_aux + 1) - pos_aux
                            Dim Campo As String = Actual.Substring(pos_aux, pos2_aux)
                            Actual = Actual.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(0).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                        End While
                        FicheroDestino.Write(Actual)
                    End If
                End If
            End While
            FicheroOrigen.Close()
            FicheroDestino.Close()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            ' The Finally closes both files again; closing an already closed reader or writer has
            ' no effect.
            If FicheroOrigen IsNot Nothing Then FicheroOrigen.Close()
            If FicheroDestino IsNot Nothing Then FicheroDestino.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the body of content.xml once per cabecera row, or fills #E#n#Campo# slots across
    ''' pages. The lines up to and including the one with &lt;office:body&gt; form the header
    ''' written once; the lines after it, up to the line with &lt;/office:body&gt;, are the template
    ''' copied per record.
    ''' </summary>
    Public Shared Sub RellenaXML(ByVal ds As DataSet, ByVal FicheroOrigenXML As String, ByVal FicheroDestinoXML As String, ByVal CampoIndice As String, Optional ByVal TipoInforme As Boolean = False, Optional ByVal SiNoComoX As Boolean = False)
        Dim FicheroOrigen As TextReader = Nothing
        Dim FicheroDestino As TextWriter = Nothing
        Try
            FicheroOrigen = File.OpenText(FicheroOrigenXML)
            FicheroDestino = File.CreateText(FicheroDestinoXML)
            Dim Definicion As String = ""
            Dim Actual As String
            Dim drCabecera As DataRow
            Dim ValorIndice As String


            'Detectamos secciones
            Dim SeccionTemplate As String()
            ' ColumnasPagina is the number of #E# slots per page and is learned from the highest
            ' slot number met while writing; Columnas counts pages written; Fila ends up as the
            ' number of captured template lines; Seguir turns true once the body has started.
            Dim ColumnasPagina As Integer
            Dim Fila = 0
            Dim Filas As Integer
            Dim Columnas As Integer
            Dim Seguir As Boolean
            Dim ODTPorPaginas As Boolean = False
            ''''''''''''''''''
            Actual = FicheroOrigen.ReadLine
            ' The file must contain a line with </office:body>; otherwise ReadLine eventually
            ' returns Nothing and the Contains call throws. That line and everything after it are
            ' never copied, and the closing tags are written explicitly at the end.
            While Not Actual.Contains("</office:body>")
                ' Any #E# marker anywhere in the file switches the output to the slot-per-page
                ' layout.
                If Actual.Contains("#E#") Then ODTPorPaginas = True
                If Not Seguir Then
                    ' With TipoInforme set, the automatic-styles closing line is copied as it is
                    ' and no page-break style is added.
                    If Not Actual.Contains("</office:automatic-styles>") Or TipoInforme Then
                        'Incluimos linea en la definición de la plantilla
                        Definicion = Definicion & Actual & vbCrLf
                    Else
                        ' If no style in the header already sets a page break, a paragraph style
                        ' TSL4PB with fo:break-before="page" is added, so an empty TSL4PB
                        ' paragraph can start each record on a new page.
                        If Not Definicion.Contains("fo:break-before=""page""") Then
                            Definicion = Definicion & "<style:style style:name=""TSL4PB"" style:family=""paragraph"" style:parent-style-name=""Standard"">" & vbCrLf
                            Definicion = Definicion & "<style:paragraph-properties fo:text-align=""center"" style:justify-single-word=""false"" fo:break-before=""page""/>" & vbCrLf
                            Definicion = Definicion & "<style:text-properties style:font-name=""Arial"" fo:language=""es"" fo:country=""ES""/>" & vbCrLf
                            Definicion = Definicion & "</style:style>" & vbCrLf
                        End If
                        Definicion = Definicion & "</office:automatic-styles>" & vbCrLf
                    End If
                    ' The line holding <office:body> still went into Definicion above; only lines
                    ' after it become template lines.
                    If Actual.Contains("<office:body>") Then Seguir = True
                Else
                    ' The template array grows one slot per line, so SeccionTemplate(k) is the
                    ' k-th line after <office:body>, counting from 0.
                    ReDim Preserve SeccionTemplate(Fila)
                    SeccionTemplate(Fila) = Actual & vbCrLf
                    Fila += 1
                End If

                Actual = FicheroOrigen.ReadLine
            End While
            ' Slot layout: each page is one copy of the template, and #E#n#Campo# takes Campo from
            ' record (page - 1) × slots per page + n, counting records from 1.
            If ODTPorPaginas Then
                'Tenemos columnas y páginas
                Fila -= 1
                FicheroDestino.Write(Definicion)
                ' Writes one copy of the body per page and stops once pages times slots reach the
                ' header row count: 7 rows with 3 slots stop after 3 pages (9 >= 7), 6 rows after 2.
                While Not (((Columnas * ColumnasPagina) - 1) >= ds.Tables("cabecera").Rows.Count - 1)
                    'Primero rellenamos verticalmente
                    Columnas += 1
                    ' On the first page ColumnasPagina is still 0, so this picks row 0; from the
                    ' second page on, it is the first record of the page.
                    drCabecera = ds.Tables("cabecera").Rows((Columnas - 1) * ColumnasPagina)
                    ValorIndice = drCabecera(CampoIndice).ToString
                    If drCabecera(CampoIndice).GetType Is GetType(String) Then ValorIndice = "'" & ValorIndice & "'"
                    ' The first body line, usually the opening of the text element, is written
                    ' once per page copy.
                    Actual = SeccionTemplate(0)
                    FicheroDestino.Write(Actual)
                    Dim Cont As Integer = 0
                    While Cont < Fila
                        Cont += 1
                        Actual = SeccionTemplate(Cont)
                        If Not (Filas = ds.Tables("cabecera").Rows.Count - 1 And Actual.Contains("<text:p text:style-name=""TSL4PB""/>")) Then
                            If Actual IsNot Nothing Then
                                Dim pos_aux As Integer
                                ' Procesamos los campos de la cabecera
                                While Actual.Contains("#E#")
                                    ' For "#E#2#Nombre#", the first search gives n = "2"; pos_aux
                                    ' then moves past that "#", and the second search gives Campo
                                    ' = "Nombre".
                                    pos_aux = Actual.IndexOf("#E#") + 3
                                    Dim pos2_aux As Integer = Actual.IndexOf("#", pos_aux) - pos_aux
                                    Dim n As String = Actual.Substring(pos_aux, pos2_aux)
                                    pos_aux = pos_aux + pos2_aux + 1
                                    pos2_aux = Actual.IndexOf("#", pos_aux + 1) - pos_aux
                                    Dim Campo As String = Actual.Substring(pos_aux, pos2_aux)
                                    ' A slot number that is not an integer makes Integer.Parse
                                    ' throw.
                                    Dim NumeroColumna As Integer = Integer.Parse(n)
                                    'Actualizamos el número de columnas
                                    ColumnasPagina = Math.Max(ColumnasPagina, NumeroColumna)
                                    'Obtenermos la fila actual a rellenar
                                    Filas = ((Columnas - 1) * ColumnasPagina) + NumeroColumna
                                    ' With 7 records and 3 slots per page, page 3 maps slot 1 to
                                    ' record 7 and fills it, while slots 2 and 3 map to 8 and 9,
                                    ' which are past the end, so they are blanked.
                                    If Filas <= ds.Tables("cabecera").Rows.Count Then
                                        Actual = Actual.Replace("#E#" & n & "#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(Filas - 1).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                                        Filas += 1
                                    Else
                                        Actual = Actual.Replace("#E#" & n & "#" & Campo & "#", "")
                                    End If
                                End While
                                FicheroDestino.Write(Actual)
                            End If
                        End If
                    End While
                End While
            Else
                'No hay columnas. Sólo páginas
                If Not TipoInforme Then
                    ' Adds one slot to the template array. The last captured line is overwritten
                    ' with an empty TSL4PB paragraph, and a closing </office:text> is placed after
                    ' it, so each record's copy ends with a page break.
                    ReDim Preserve SeccionTemplate(Fila)
                    'Sobreescribimos el párrafo anterior y añadimos un nuevo párrafo con salto
                    SeccionTemplate(Fila - 1) = "<text:p text:style-name=""TSL4PB""/>"
                    SeccionTemplate(Fila) = "</office:text>"
                Else
                    ' With TipoInforme, the template is used as captured, and Fila is lowered so
                    ' the loop stops at the last captured line.
                    Fila -= 1
                End If
                FicheroDestino.Write(Definicion)
                ' One full copy of the template is written per cabecera row, in row order.
                For Filas = 0 To ds.Tables("cabecera").Rows.Count - 1
                    drCabecera = ds.Tables("cabecera").Rows(Filas)
                    ValorIndice = drCabecera(CampoIndice).ToString
                    ' String keys are quoted and inner apostrophes doubled for DataTable.Select;
                    ' for example, O'Neil becomes 'O''Neil'. Other types are used as their
                    ' ToString text.
                    If drCabecera(CampoIndice).GetType Is GetType(String) Then ValorIndice = "'" & ValorIndice.Replace("'", "''") & "'"
                    Actual = SeccionTemplate(0)
                    FicheroDestino.Write(Actual)
                    Dim Cont As Integer = 0
                    While Cont < Fila
                        Cont += 1
                        Actual = SeccionTemplate(Cont)
                        ' The TSL4PB page-break paragraph is left out for the last record, so the
                        ' document does not end with an empty page.
                        If Not (Filas = ds.Tables("cabecera").Rows.Count - 1 And Actual.Contains("<text:p text:style-name=""TSL4PB""/>")) Then
                            If Actual IsNot Nothing Then
                                ' A table row inside the template is collected by advancing Cont
                                ' through the following lines up to the row's closing tag, so
                                ' those lines are consumed here and not written twice.
                                If Actual.Contains("<table:table-row") Then
                                    Dim Seccion As String = Actual
                                    Do
                                        Cont += 1
                                        Actual = SeccionTemplate(Cont)
                                        Seccion = Seccion & Actual & vbCrLf
                                    Loop While Not Actual.Contains("</table:table-row>")
                                    If Seccion.Contains("#F#") Then
                                        ' Tenemos una fila que depende de un detalle o tabla. Recuperamos la tabla
                                        Dim pos As Integer = Seccion.IndexOf("#F#") + 3
                                        Dim pos2 As Integer = Seccion.IndexOf("#", pos) - pos
                                        Dim Tabla As String = Seccion.Substring(pos, pos2)
                                        ' Only detail rows whose CampoIndice column equals the
                                        ' current header's key are repeated, so every detail table
                                        ' named in #F# markers needs a column with that same name.
                                        For Each dr As DataRow In ds.Tables(Tabla).Select(CampoIndice & "=" & ValorIndice)
                                            Dim r As String = Seccion
                                            Dim pos_aux As Integer
                                            ' Tenemos una tabla
                                            ' Procesamos los campos de la tabla
                                            While r.IndexOf("#F#") > 0
                                                pos_aux = r.IndexOf("#F#") + 4 + Tabla.Length
                                                Dim pos2_aux As Integer = r.IndexOf("#", pos_aux + 1) - pos_aux
                                                Dim Campo As String = r.Substring(pos_aux, pos2_aux)
                                                r = r.Replace("#F#" & Tabla & "#" & Campo & "#", ValorXML(dr(Campo), ds.Tables(Tabla).Columns(Campo).DataType, SiNoComoX))
                                            End While

                                            ' Procesamos los campos de la cabecera
                                            While r.Contains("#C#")
                                                pos_aux = r.IndexOf("#C#") + 3
                                                Dim pos2_aux As Integer = r.IndexOf("#", pos_aux + 1) - pos_aux
                                                Dim Campo As String = r.Substring(pos_aux, pos2_aux)
                                                ' Unlike the single-header overload, header markers
                                                ' here take their values from the current record,
                                                ' Rows(Filas).
                                                r = r.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(Filas).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                                            End While

                                            FicheroDestino.Write(r)
                                        Next
                                    Else
                                        Dim pos_aux As Integer
                                        ' Procesamos los campos de la cabecera
                                        While Seccion.Contains("#C#")
                                            pos_aux = Seccion.IndexOf("#C#") + 3
                                            Dim pos2_aux As Integer = Seccion.IndexOf("#", pos_aux + 1) - pos_aux
                                            Dim Campo As String = Seccion.Substring(pos_aux, pos2_aux)
                                            Seccion = Seccion.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(Filas).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                                        End While
                                        FicheroDestino.Write(Seccion)
                                    End If
                                Else
                                    Dim pos_aux As Integer
                                    ' Procesamos los campos de la cabecera
                                    While Actual.Contains("#C#")
                                        pos_aux = Actual.IndexOf("#C#") + 3
                                        Dim pos2_aux As Integer = Actual.IndexOf("#", pos_aux + 1) - pos_aux
                                        Dim Campo As String = Actual.Substring(pos_aux, pos2_aux)
                                        Actual = Actual.Replace("#C#" & Campo & "#", ValorXML(ds.Tables("Cabecera").Rows(Filas).Item(Campo), ds.Tables("Cabecera").Columns(Campo).DataType, SiNoComoX))
                                    End While
                                    FicheroDestino.Write(Actual)
                                End If
                            End If
                        End If
                    End While
                Next
            End If
            ' The closing body and document tags are written by hand because the source lines from
            ' </office:body> onward were never copied.
            FicheroOrigen.Close()
            FicheroDestino.Write("</office:body>" & vbCrLf)
            FicheroDestino.Write("</office:document-content>")

            FicheroDestino.Close()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If FicheroOrigen IsNot Nothing Then FicheroOrigen.Close()
            If FicheroDestino IsNot Nothing Then FicheroDestino.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Appends the paths of all files under Ruta, searching depth-first, to Ficheros, which may
    ''' start as Nothing. Files of a directory come before those of its subdirectories.
    ''' </summary>
    Public Shared Sub ObtieneFicherosRecursivo(ByVal Ruta As String, ByRef Ficheros As String())
        Dim Directorios As String()
        Dim Cont As Integer
        Dim Ficherostmp = Directory.GetFiles(Ruta)
        If Not IsNothing(Ficheros) Then
            Cont = Ficheros.Length
        End If
        ' If Ficheros already holds 3 paths and Ruta has 2 files, the array grows to 5 elements
        ' and the new paths are copied in at index 3.
        ReDim Preserve Ficheros(Ficherostmp.Length - 1 + Cont)
        Ficherostmp.CopyTo(Ficheros, Cont)
        Dim d As String
        Directorios = Directory.GetDirectories(Ruta)
        For Each d In Directorios
            ' Recursion passes the same ByRef array down, so each level appends to what the levels
            ' before it collected.
            ObtieneFicherosRecursivo(d, Ficheros)
        Next

    End Sub

    'Llamada a openoffice en serio
    Public Shared Sub ODTAPDF(ByVal FicheroODT As String, ByVal FicheroPDF As String, Optional ByVal FicheroRecoveryxcu As String = "")
        ' Opens an ODT in a hidden office suite instance through COM late binding and stores it as
        ' PDF. The document is disposed and the desktop terminated in the Finally block, even
        ' after a failure.
        Dim oServiceManager As Object = Nothing
        Dim oDesktop As Object = Nothing
        Dim oDoc As Object = Nothing


        Dim oArgs(0) As Object
        Dim Props(0) As Object
        Try
            ' The default path points at the current user's application data. The recovery file is
            ' deleted before the office service manager is created, and a failed deletion is
            ' ignored.
            If FicheroRecoveryxcu = "" Then FicheroRecoveryxcu = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\OpenOffice.org\3\user\registry\data\org\openoffice\Office\Recovery.xcu"
            If File.Exists(FicheroRecoveryxcu) Then
                Try
                    File.Delete(FicheroRecoveryxcu)
                Catch ex As Exception
                End Try
            End If

            ' the office component context

            ' In OOo >= 2.0 one always uses a service manager,
            ' see http://api.openoffice.org/docs/DevelopersGuide/ofa/ofa.html#1_2_3_1_The_Service_Manager

            oServiceManager = CreateObject("com.sun.star.ServiceManager")
            ' CreateObject and the calls that follow are late-bound, so member names are resolved
            ' only at run time and a missing office installation surfaces as an exception here.
            oDesktop = oServiceManager.createInstance("com.sun.star.frame.Desktop")

            ' necessary parameters for Writer can be passed as argument
            ' e.g. Hidden
            oArgs(0) = MakePropertyValue("Hidden", True)

            oDoc = oDesktop.loadComponentFromURL("file:///" + FicheroODT.Replace("\", "/"), "_blank", 0, oArgs)

            ' Store it as PDF

            Props(0) = MakePropertyValue("FilterName", "writer_pdf_Export")

            ' storeToURL with the writer_pdf_Export filter writes the PDF and leaves the loaded
            ' ODT unchanged.
            oDoc.storeToURL("file:///" + FicheroPDF.Replace("\", "/"), Props)

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            Try
                ' Each cleanup call has its own Try, so if loading failed and oDoc is Nothing, the
                ' error here is swallowed and the original exception still reaches the caller.
                oDoc.dispose()
            Catch
            End Try
            Try
                ' Terminating the desktop shuts down the office instance used for this conversion.
                oDesktop.terminate()
                oServiceManager = Nothing
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Builds a PropertyValue struct for the office COM API, holding a name and a value; it creates
    ''' its own service manager on each call.
    ''' </summary>
    Public Shared Function MakePropertyValue(ByVal cName, ByVal uValue) As Object
        Dim oServiceManager As Object
        Dim oPropiedad As Object = Nothing
        oServiceManager = CreateObject("com.sun.star.ServiceManager")
        ' Bridge_GetStruct creates the struct through the COM bridge, so it can be passed in the
        ' argument arrays of loadComponentFromURL and storeToURL.
        oPropiedad = oServiceManager.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oPropiedad.Name = cName
        oPropiedad.Value = uValue
        Return oPropiedad
    End Function

    ''' <summary>
    ''' Copies meta.xml line by line, multiplying each document statistic it finds by the number of
    ''' records so that the totals roughly match the repeated body.
    ''' </summary>
    Private Shared Sub CorrigeMeta(ByVal FicheroMetaOriginal As String, ByVal FicheroMetaDestino As String, ByVal NumeroRegistros As Integer)
        Dim OriMeta As TextReader = File.OpenText(FicheroMetaOriginal)
        Dim DestinoMeta As TextWriter = File.CreateText(FicheroMetaDestino)
        Dim Actual As String = OriMeta.ReadLine
        While Actual IsNot Nothing
            If Actual.Contains("meta:page-count=") Then
                ' The value is the text between the first pair of quotes after the attribute name:
                ' with page-count="2" and 5 records, the line is rewritten with page-count="10".
                Dim Paginas = CInt(Actual.Substring(Actual.IndexOf("meta:page-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:page-count=""" & Paginas.ToString() & """"
                Dim Sustituto = "meta:page-count=""" & (Paginas * NumeroRegistros).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:image-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:image-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:image-count=""" & Cantidad.ToString() & """"
                Dim Sustituto = "meta:image-count=""" & (Cantidad * NumeroRegistros).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:paragraph-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:paragraph-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:paragraph-count=""" & Cantidad.ToString() & """"
                Dim Sustituto = "meta:paragraph-count=""" & (Cantidad * NumeroRegistros).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:character-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:character-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:character-count=""" & Cantidad.ToString() & """"
                ' The character count is also multiplied by 30, so with 100 characters and 5
                ' records it becomes 15000.
                Dim Sustituto = "meta:character-count=""" & (Cantidad * NumeroRegistros * 30).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:word-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:word-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:word-count=""" & Cantidad.ToString() & """"
                ' The word count is also multiplied by 15, so with 20 words and 5 records it
                ' becomes 1500.
                Dim Sustituto = "meta:word-count=""" & (Cantidad * NumeroRegistros * 15).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:object-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:object-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:object-count=""" & Cantidad.ToString() & """"
                Dim Sustituto = "meta:object-count=""" & (Cantidad * NumeroRegistros).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            If Actual.Contains("meta:table-count=") Then
                Dim Cantidad = CInt(Actual.Substring(Actual.IndexOf("meta:table-count=")).Split(New Char() {""""c})(1))
                Dim Original = "meta:table-count=""" & Cantidad.ToString() & """"
                Dim Sustituto = "meta:table-count=""" & (Cantidad * NumeroRegistros).ToString() & """"
                Actual = Actual.Replace(Original, Sustituto)
            End If
            ' Each line is written back with its own line break, so apart from the changed counts
            ' the file keeps its original line structure.
            DestinoMeta.WriteLine(Actual)
            Actual = OriMeta.ReadLine
        End While
        OriMeta.Close()
        DestinoMeta.Close()
    End Sub

End Class
