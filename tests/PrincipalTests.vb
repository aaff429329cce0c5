''' <summary>
''' Runs the export as the program does, through Principal.Main, with the Exportador.ini beside
''' Reporteador.exe in the test output folder. The tests share that ini, so they stay in this class.
''' </summary>
Public Class PrincipalTests

    Private ReadOnly carpeta As String = Path.GetDirectoryName(GetType(Reporteador.Principal).Assembly.Location)

    Private Sub EscribirIni(ByVal titulo As String, ByVal consulta As String)
        File.WriteAllLines(Path.Combine(carpeta, "Exportador.ini"), {"[REPORTE]", "Titulo=" & titulo, "Archivo=xls", "Consulta=" & consulta})
    End Sub

    ' With no display, the message box that ends each run throws this exception.
    Private Sub EjecutarMain()
        Assert.Throws(Of TypeInitializationException)(Sub() Reporteador.Principal.Main())
    End Sub

    <Fact>
    Public Sub MainWritesTheDefaultsAndNoReportWhenTituloAndConsultaAreEmpty()
        EscribirIni("", "")
        If Directory.Exists(Path.Combine(carpeta, "ReportFiles")) Then Directory.Delete(Path.Combine(carpeta, "ReportFiles"), True)
        EjecutarMain()
        Dim ini As New Reporteador.IniReader(Path.Combine(carpeta, "Exportador.ini"))
        Assert.Equal("Reporte Scaii", ini.ReadString("REPORTE", "Titulo"))
        Assert.Equal("select * from spartes", ini.ReadString("REPORTE", "Consulta"))
        Assert.False(Directory.Exists(Path.Combine(carpeta, "ReportFiles")))
    End Sub
End Class
