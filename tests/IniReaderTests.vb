''' <summary>
''' Checks IniReader against real files: NuevoIni writes the given lines to a fresh temporary file
''' and returns its path, and a GUID-named path in the temp folder serves as a file that does not
''' exist. The read tests cover the default for a missing file, section or key, the empty default,
''' case-blind matching of section and key, and trimming of the value. The write test chains three
''' calls on one file and compares every line: a replaced key takes the caller's spelling, a new key
''' goes after its section's last non-blank line, and a new section goes at the end of the file.
''' </summary>
Public Class IniReaderTests

    Private Function NuevoIni(ByVal ParamArray lineas As String()) As String
        Dim ruta As String = Path.GetTempFileName()
        File.WriteAllLines(ruta, lineas)
        Return ruta
    End Function

    <Fact>
    Public Sub ReadStringGivesTheDefaultForAMissingFileSectionOrKey()
        Dim ini As New Reporteador.IniReader(NuevoIni("[REPORTE]", "Titulo=Ventas"))
        Assert.Equal("d", New Reporteador.IniReader(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).ReadString("REPORTE", "Titulo", "d"))
        Assert.Equal("d", ini.ReadString("FM3MSS", "Titulo", "d"))
        Assert.Equal("d", ini.ReadString("REPORTE", "Archivo", "d"))
        Assert.Equal("", ini.ReadString("REPORTE", "Archivo"))
    End Sub

    <Fact>
    Public Sub ReadStringMatchesWithoutCaseAndTrimsTheValue()
        Dim ini As New Reporteador.IniReader(NuevoIni("[Otra]", "Titulo=No", "[reporte]", " TITULO =  Ventas  "))
        Assert.Equal("Ventas", ini.ReadString("REPORTE", "Titulo", "d"))
    End Sub

    <Fact>
    Public Sub WriteReplacesAValueAndAddsAMissingKeyAndSectionKeepingTheOtherLines()
        Dim ruta As String = NuevoIni("; nota", "[REPORTE]", "titulo=", "Archivo=xls", "", "[FM3MSS]", "Server=(local)")
        Dim ini As New Reporteador.IniReader(ruta)
        ini.Write("REPORTE", "Titulo", "Reporte Scaii")
        ini.Write("reporte", "Consulta", "select 1")
        ini.Write("NUEVA", "Clave", "v")
        Assert.Equal({"; nota", "[REPORTE]", "Titulo=Reporte Scaii", "Archivo=xls", "Consulta=select 1", "", "[FM3MSS]", "Server=(local)", "[NUEVA]", "Clave=v"}, File.ReadAllLines(ruta))
    End Sub
End Class
