''' <summary>
''' Runs the export as the program does, through Principal.Main, with the Exportador.ini beside
''' Reporteador.exe in the test output folder and the SQL Server stand-in on a port of its own.
''' The tests share that ini, so they stay in this class.
''' </summary>
Public Class PrincipalTests

    Private Shared ReadOnly puerto As Integer = SqlServer.Servidor.Iniciar(0)
    Private ReadOnly carpeta As String = Path.GetDirectoryName(GetType(Reporteador.Principal).Assembly.Location)
    Private ReadOnly reportes As String = Path.Combine(carpeta, "ReportFiles")
    Private ReadOnly ini As New Reporteador.IniReader(Path.Combine(carpeta, "Exportador.ini"))

    Private Sub EscribirIni(ByVal titulo As String, ByVal consulta As String)
        File.WriteAllLines(Path.Combine(carpeta, "Exportador.ini"), {"[REPORTE]", "Empresa=Aceros del Norte", "Usuario=jlopez",
            "Titulo=" & titulo, "Archivo=xls", "Consulta=" & consulta, "[FM3MSS]", "Server=(local)," & puerto})
        If Directory.Exists(reportes) Then Directory.Delete(reportes, True)
    End Sub

    ' Each run ends in a message box (the settings check, a failed query, or "Access denied" for
    ' opening the report); with no display it throws this exception.
    Private Sub EjecutarMain()
        Assert.Throws(Of TypeInitializationException)(Sub() Reporteador.Principal.Main())
    End Sub

    <Fact>
    Public Sub MainWritesTheDefaultsAndNoReportWhenTituloAndConsultaAreEmpty()
        EscribirIni("", "")
        EjecutarMain()
        Assert.Equal("Reporte Scaii", ini.ReadString("REPORTE", "Titulo"))
        Assert.Equal("select * from spartes", ini.ReadString("REPORTE", "Consulta"))
        Assert.False(Directory.Exists(reportes))
    End Sub

    <Fact>
    Public Sub MainExportsTheQueryRowsReplacingAnOlderReport()
        EscribirIni("Ventas", "select 'A' as Primera, 1 as Segunda union all select 'B', 2 union all select 'C', 3")
        Directory.CreateDirectory(reportes)
        File.WriteAllText(Path.Combine(reportes, "Ventas.xls"), "reporte anterior")
        EjecutarMain()
        Dim html As String = File.ReadAllText(Path.Combine(reportes, "Ventas.xls"))
        Assert.StartsWith("<!DOCTYPE", html)
        For Each celda As String In {"<td >Aceros del Norte</td>", "<td >Ventas</td>", "<td >jlopez</td>", "<td bgcolor=""#3366cc"">Primera</td>", "<td bgcolor=""#3366cc"">Segunda</td>"}
            Assert.Contains(celda, html)
        Next
        Dim celdas As String() = Array.FindAll(html.Split({vbCrLf, vbLf}, StringSplitOptions.None), Function(l) l.Contains("&nbsp;</td>"))
        Dim valores As String() = {"A", "1", "B", "2", "C", "3"}
        Assert.Equal(valores.Length, celdas.Length)
        For i As Integer = 0 To celdas.Length - 1
            Assert.EndsWith(">" & valores(i) & "&nbsp;</td> ", celdas(i))
            Assert.Equal(i \ 2 <> 1, celdas(i).Contains("bgcolor=""#0099ff"""))
        Next
    End Sub

    <Fact>
    Public Sub MainShowsTheErrorAndWritesNoReportWhenTheQueryFails()
        EscribirIni("Ventas", "select * from noexiste")
        EjecutarMain()
        Assert.False(Directory.Exists(reportes))
    End Sub

    <Fact>
    Public Sub MainWritesTheDefaultTituloAndExportsUnderItWhenOnlyTituloIsEmpty()
        EscribirIni("", "select 1 as Uno")
        EjecutarMain()
        Assert.Equal("Reporte Scaii", ini.ReadString("REPORTE", "Titulo"))
        Assert.Contains(">1&nbsp;</td>", File.ReadAllText(Path.Combine(reportes, "Reporte Scaii.xls")))
    End Sub
End Class
