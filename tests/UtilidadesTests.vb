''' <summary>
''' Covers two helpers of Informes: ValorXML, which turns a typed value into escaped XML text, and
''' ObtieneFicherosRecursivo, which collects the file paths of a directory tree into an existing
''' array.
''' </summary>
Public Class UtilidadesTests

    <Fact>
    Public Sub ValorXML_FormateaCadaTipo()
        Dim Cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Dates and numbers follow the current culture, so the invariant culture fixes the
        ' expected strings; the Finally restores it for other tests on the thread.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            ' CR LF becomes a single line-break element.
            Assert.Equal("a &amp; &lt;b&gt; &quot;c&quot;<text:line-break/>d", Informes.ValorXML("a & <b> ""c""" & vbCrLf & "d", GetType(String)))
            Assert.Equal("12/31/2026", Informes.ValorXML(#12/31/2026#, GetType(Date)))
            Assert.Equal("", Informes.ValorXML(DBNull.Value, GetType(Date)))
            Assert.Equal("Si", Informes.ValorXML(True, GetType(Boolean)))
            ' The optional third argument changes rendering: False gives empty instead of No, and
            ' ULong 1 gives X.
            Assert.Equal("", Informes.ValorXML(False, GetType(Boolean), True))
            Assert.Equal("No", Informes.ValorXML(DBNull.Value, GetType(Boolean)))
            Assert.Equal("X", Informes.ValorXML(1UL, GetType(ULong), True))
            Assert.Equal("No", Informes.ValorXML(DBNull.Value, GetType(ULong)))
            Assert.Equal("1,234,567", Informes.ValorXML(1234567L, GetType(Long)))
            Assert.Equal("1,234.50", Informes.ValorXML(1234.5D, GetType(Decimal)))
            Assert.Equal("", Informes.ValorXML(New Byte() {65, 0}, GetType(Byte())))
            Assert.Equal("Hola", Informes.ValorXML(Text.Encoding.Unicode.GetBytes("Hola"), GetType(Byte())))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub ObtieneFicherosRecursivo_AnadeLosFicherosDelArbolTrasLosQueHabia()
        Dim Directorio As String = DirectorioTemporal()
        Directory.CreateDirectory(Path.Combine(Directorio, "sub"))
        File.WriteAllText(Path.Combine(Directorio, "a.txt"), "")
        File.WriteAllText(Path.Combine(Directorio, "sub", "b.txt"), "")
        Dim Ficheros As String() = {"previo"}
        ' Ficheros grows from one to three elements, so the parameter must be ByRef; top-level
        ' files come before those in subdirectories.
        Informes.ObtieneFicherosRecursivo(Directorio, Ficheros)
        Assert.Equal({"previo", Path.Combine(Directorio, "a.txt"), Path.Combine(Directorio, "sub", "b.txt")}, Ficheros)
    End Sub

End Class
