' Reads settings from an .ini file next to the executable, runs the configured SQL query and
' writes the result as an HTML report in a ReportFiles folder, then opens it. Control runs from
' form Load, which clicks the export button, to Main, which calls Checkdata, then ConnectToData,
' then BuildReport, after which the form closes. The shared ini reader serves every step. All
' output goes through the shared writeFile writer, so htmlInsert works only while BuildReport has
' it open.
Imports System.IO
Imports System.Text
Imports System.Data.sqlclient

Public Class Principal

    'Archivo .ini
    Dim Shared ini As New IniReader(Getpathini)
    'Archivo html
    Public Shared writeFile As TextWriter
    'Variable que almanecera el html
    Shared html As StringBuilder

#Region "Metodos privados del programa"

    ''' <summary>
    ''' Writes a header table with the date and the company, title and user from the REPORTE
    ''' section, then a data table with the column names and one row per record of the
    ''' "sConfiguracion" table. The file name is Titulo plus "." plus Archivo, e.g. "Ventas" and
    ''' "htm" give ReportFiles\Ventas.htm. Errors are shown in a message box, not rethrown.
    ''' </summary>
    Private Shared Sub BuildReport(ByVal ds As DataSet)
        Dim Estilo As String = String.Empty
        Dim Archivos As String = "\ReportFiles\"
        Dim Cabecera As DataTable
        Dim NombreArchivo As String
        Dim Estilo1 As String = String.Empty
        Dim Estilo2 As String = String.Empty
        Try
            Cabecera = ds.Tables("sConfiguracion")
            If Directory.Exists(Get_APath() & Archivos) = False Then
                Directory.CreateDirectory(Get_APath() & Archivos)
            End If
            NombreArchivo = Get_APath() & Archivos & ini.ReadString("REPORTE", "Titulo", "") & "." & ini.ReadString("REPORTE", "Archivo", "")
            ' The writer below opens in append mode, so without this delete a second run would add
            ' a second document to the same file.
            If File.Exists(NombreArchivo) = True Then
                File.Delete(NombreArchivo)
            End If

            ' htmlInsert writes through this shared field, so it must be set before the first
            ' htmlInsert call.
            writeFile = New StreamWriter(NombreArchivo, True)
            'Creando la instancia al objeto StringBuilder 
            html = New StringBuilder

            htmlInsert("<!DOCTYPE HTML PUBLIC -//W3C//DTD HTML 4.0 Transitional//EN\>")

            htmlInsert("<html>")

            htmlInsert("<head>")
            htmlInsert(String.Format("  <title>{0}(Export Report)</title>", ini.ReadString("REPORTE", "Sistema", "")))
            htmlInsert(String.Format("  <meta http-equiv={0}Content-Type{0} content={0}text/html; charset=UTF-8{0} />", Chr(34)))
            htmlInsert("</head>")

            htmlInsert("<body>")
            htmlInsert("<p>")

            htmlInsert(String.Format("  <table border={0}1{0}>", Chr(34)))

            htmlInsert("    <tr>")
            htmlInsert(String.Format("       <td bgcolor={0}#3366cc{0} style={0}font-size: 12px;color: white;{0}>Date:</td> ", Chr(34)))
            htmlInsert(String.Format("       <td >{0}</td>", Date.Now.ToString()))
            htmlInsert("    </tr>")

            htmlInsert("    <tr>")
            htmlInsert(String.Format("       <td bgcolor={0}#3366cc{0} style={0}font-size: 12px;color: white;{0}>Company:</td> ", Chr(34)))
            htmlInsert(String.Format("       <td >{0}</td>", ini.ReadString("REPORTE", "Empresa", "")))
            htmlInsert("    </tr>")

            htmlInsert("    <tr>")
            htmlInsert(String.Format("       <td bgcolor={0}#3366cc{0} style={0}font-size: 12px;color: white;{0}>Export:</td> ", Chr(34)))
            htmlInsert(String.Format("       <td >{0}</td>", ini.ReadString("REPORTE", "Titulo", "")))
            htmlInsert("    </tr>")

            htmlInsert("    <tr>")
            htmlInsert(String.Format("       <td bgcolor={0}#3366cc{0} style={0}font-size: 12px;color: white;{0}>User:</td> ", Chr(34)))
            htmlInsert(String.Format("       <td >{0}</td>", ini.ReadString("REPORTE", "Usuario", "")))
            htmlInsert("    </tr>")

            htmlInsert("  </table><br/><br/>")

            htmlInsert(String.Format("  <table border={0}1{0}>", Chr(34)))

            htmlInsert(String.Format("    <tr style={0}font-weight:bold;font-size: 12px;color: white;{0}>", Chr(34)))
            ' This empty leading cell matches the empty first cell of every body row, which keeps
            ' the columns aligned.
            htmlInsert("      <td></td> ")
            'fila descriptiva
            For Each pm As DataColumn In Cabecera.Columns
                htmlInsert(String.Format("      <td bgcolor={0}#3366cc{0}>{1}</td>", Chr(34), pm.ColumnName))
            Next

            htmlInsert("    </tr>")

            'Cuerpo del archivo
            Dim count As Integer = 0
            For Each fila As DataRow In Cabecera.Rows
                Estilo = ""
                Estilo1 = ""
                Estilo2 = String.Format("valign={0}top{0}", Chr(34))
                ' count starts at 0, so records 0, 2, 4 and so on get a blue background and white
                ' text, while the others get only top alignment.
                If count Mod 2 = 0 Then
                    Estilo = String.Format(" bgcolor={0}#0099ff{0} ", Chr(34))
                    Estilo1 = String.Format(" style={0}font-size: 12px;color: white;{0}", Chr(34))
                End If

                htmlInsert("  <tr >")
                htmlInsert("    <td ></td>")
                For Each pm As DataColumn In Cabecera.Columns
                    ' Values are HTML-encoded so characters such as < or & in the data do not
                    ' break the markup. The trailing &nbsp; keeps empty values from leaving a
                    ' blank cell.
                    htmlInsert(String.Format("   <td {1} {2} {3}>{0}&nbsp;</td> ", Net.WebUtility.HtmlEncode(fila(pm.ColumnName).ToString()), Estilo, Estilo1, Estilo2))
                Next
                htmlInsert("      </tr> ")
                count += 1
            Next

            htmlInsert("  </table>")
            htmlInsert("</p>")
            htmlInsert(" </body>")

            htmlInsert("</html>")
            ' Closing before Process.Start puts all content on disk before the default program
            ' opens the file.
            writeFile.Close()
            Process.Start(NombreArchivo)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            ' This also runs when an exception skipped the close above, and it clears the shared
            ' field so later calls cannot use the closed writer.
            If writeFile IsNot Nothing Then writeFile.Close()
            writeFile = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each line is flushed at once, so the text written so far stays on disk if a later step
    ''' fails. IO errors are shown here and then rethrown, so BuildReport's Catch reports them a
    ''' second time.
    ''' </summary>
    Shared Sub htmlInsert(ByVal Texto As String)
        Try
            writeFile.WriteLine(Texto)
            writeFile.Flush()
        Catch ex As System.IO.IOException
            MsgBox(ex.ToString)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The query runs only when Checkdata returns True.
    ''' </summary>
    Shared Sub Main()
        Dim connectionString As String = GetConnectionString()

        If Checkdata() = True Then
            Try
                BuildReport(ConnectToData(connectionString))
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try
        Else
            MsgBox("El archivo RootAPP\SCAII.INI no cumple con los campos requeridos.", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Shared Function ConnectToData(ByVal connectionString As String) As DataSet
        'Adaptador de datos abierto
        Using connection As New SqlClient.SqlConnection(connectionString)

            'Instanciar el adptador
            Dim adapter As New SqlClient.SqlDataAdapter
            ' Mapping "Table" names the first result set "sConfiguracion", which is the table
            ' BuildReport looks up.
            adapter.TableMappings.Add("Table", "sConfiguracion")

            'Abrir la conexion
            connection.Open()

            'instancia el comando del sql.
            Dim command As New SqlClient.SqlCommand(ini.ReadString("REPORTE", "Consulta", ""), connection)
            command.CommandType = CommandType.Text
            adapter.SelectCommand = command

            Dim ds As New DataSet("sConfiguracion")
            adapter.Fill(ds)

            connection.Close()

            Return ds

        End Using
    End Function
#End Region

#Region "Funciones Privadas"
    ''' <summary> retorn la direcion del archivo Exportador.ini</summary>
    Private Shared Function Getpathini() As String
        Dim direccion As String
        ' The shared ini field is built from this path when the class is first used, so the file
        ' must be beside the executable.
        direccion = Get_APath() & "\Exportador.ini"
        Return direccion
    End Function

    Private Shared Function GetConnectionString() As String
        Dim Resultado As String
        '.ini scaii de la estacion
        Resultado = "Data source=" & ini.ReadString("FM3MSS", "Server", "(local)") & ";user ID=" & ini.ReadString("FM3MSS", "UserName", "sa") & "; Password=" & ini.ReadString("FM3MSS", "Password", "YOUR_PASSWORD") & "; initial catalog=" & ini.ReadString("FM3MSS", "DatabaseName", "")
        Return Resultado
    End Function

    Private Shared Function Get_APath() As String
        ' Uses the folder of the assembly's first module rather than the working directory, so the
        ' paths do not depend on how the program was started.
        Dim path As String = System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName
        Dim folderPath As String = System.IO.Path.GetDirectoryName(path)
        Return folderPath
    End Function

    ''' <summary>
    ''' Returns True when Titulo or Consulta is non-empty. Each missing key gets a default written
    ''' to the file, so if both were empty it returns False but the next run passes.
    ''' </summary>
    Private Shared Function Checkdata() As Boolean
        Dim resultado As Boolean

        If ini.ReadString("REPORTE", "Titulo") <> "" Then
            resultado = True
        Else
            ini.Write("REPORTE", "Titulo", "Reporte Scaii")
        End If

        If ini.ReadString("REPORTE", "Consulta") <> "" Then
            resultado = True
        Else
            ini.Write("REPORTE", "Consulta", "select * from spartes")
        End If

        Return resultado
    End Function
#End Region

#Region "Eventos de los controles"

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        ' The form closes after Main whether the export succeeded or not.
        Main()
        Me.Close()
    End Sub

    Private Sub Principal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The click is triggered on load, so the export runs as soon as the form opens, without
        ' user action.
        btnExport.PerformClick()
    End Sub
#End Region
End Class
