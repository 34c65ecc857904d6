' STAND-IN for the tax authority's RUC lookup site, not the site. It answers as the site's pages that
' the program reads: the frameset, the search page, a taxpayer's result and its condition history,
' each made from the RUC asked for and the taxpayers of taxpayers.txt beside this program.
' It is reached as a proxy (http_proxy=http://127.0.0.1:PORT), so it answers any host.
' Start: mono SunatSite.exe [PORT]   (PORT defaults to 8091)
Imports System.IO
Imports System.Net
Imports System.Text

Module Program

    Private Const Head As String = "<html><head><meta charset=""utf-8""><title>Consulta RUC</title></head>" & vbLf

    Sub Main(ByVal args() As String)
        Dim port As String = If(args.Length > 0, args(0), "8091")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Console.WriteLine("SunatSite stand-in listening on port " & port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim page As String
            Try
                page = Answer(ctx.Request)
            Catch ex As Exception
                page = Head & "<body>" & Encode(ex.Message) & "</body></html>"
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(page)
            ctx.Response.ContentType = "text/html; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal request As HttpListenerRequest) As String
        Dim fields As Dictionary(Of String, String) = ReadFields(request)
        Select Case request.Url.Segments.Last()
            Case "frameCriterioBusqueda.jsp"
                Return Head & "<body>" & vbLf &
                    "<form name=""selecXNroRuc"" action=""jcrS00Alias"" method=""post"" target=""mainFrame"">" & vbLf &
                    "<input type=""hidden"" name=""accion"" value=""consPorRuc"">" & vbLf &
                    "Número de RUC:" & vbLf &
                    "<input type=""text"" id=""search1"" name=""nroRuc"" maxlength=""11"">" & vbLf &
                    "<input type=""submit"" value=""Buscar"">" & vbLf &
                    "</form>" & vbLf & "</body></html>"
            Case "jcrS00Alias"
                If Not fields.ContainsKey("accion") Then
                    Return Head & "<frameset cols=""260,*"">" & vbLf &
                        "<frame name=""leftFrame"" src=""frameCriterioBusqueda.jsp"">" & vbLf &
                        "<frame name=""mainFrame"" src=""blank.htm"">" & vbLf &
                        "</frameset></html>"
                End If
                Dim ruc As String = If(fields.ContainsKey("nroRuc"), fields("nroRuc").Trim, "")
                Dim taxpayer() As String = Find(ruc)
                If taxpayer Is Nothing Then
                    Return Head & "<body>El número de RUC " & Encode(ruc) & " no es válido o no existe.</body></html>"
                End If
                Return If(fields("accion") = "getinfHis", History(taxpayer), Result(taxpayer))
            Case Else
                Return Head & "<body></body></html>"
        End Select
    End Function

    ''' <summary>
    ''' The query's and the posted form's fields.
    ''' </summary>
    Private Function ReadFields(ByVal request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim text As String = request.Url.Query.TrimStart("?"c)
        If request.HasEntityBody Then
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                text &= "&" & reader.ReadToEnd()
            End Using
        End If
        Dim fields As New Dictionary(Of String, String)
        For Each pair As String In text.Split("&"c)
            Dim parts() As String = pair.Split({"="c}, 2)
            If parts.Length = 2 Then fields(Uri.UnescapeDataString(parts(0).Replace("+", " "))) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
        Next
        Return fields
    End Function

    Private Function Find(ByVal ruc As String) As String()
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "taxpayers.txt"), Encoding.UTF8)
            Dim f() As String = line.Split("|"c)
            If Not line.StartsWith("#") AndAlso f(0) = ruc Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The taxpayer as label/value rows. A RUC starting with 10 (a person) has a document row, and a
    ''' state other than ACTIVO or SUSPENCION TEMPORAL has a row with its date.
    ''' </summary>
    Private Function Result(ByVal t() As String) As String
        Dim rows As New StringBuilder
        Dim row = Sub(label As String, value As String) rows.Append("<tr><td>" & label & "</td><td>" & Encode(value) & "</td></tr>" & vbLf)
        row("Número de RUC:", t(0) & " - " & t(1))
        row("Tipo Contribuyente:", t(2))
        If t(0).StartsWith("10") Then row("Tipo de Documento:", "DNI " & t(0).Substring(2, 8) & " - " & t(1))
        row("Nombre Comercial:", t(3))
        row("Fecha de Inscripción:", t(4))
        row("Fecha de Inicio de Actividades:", t(5))
        row("Estado del Contribuyente:", t(6))
        If t(6) <> "ACTIVO" AndAlso t(6) <> "SUSPENCION TEMPORAL" Then row("Fecha de Baja:", t(7))
        row("Condición del Contribuyente:", t(8))
        row("Dirección del Domicilio Fiscal:", t(9))
        row("Teléfono(s):", t(10))
        Return Head & "<body>" & vbLf & "<table>" & vbLf & rows.ToString & "</table>" & vbLf &
            "<form name=""forminfoHist"" action=""jcrS00Alias"" method=""post"">" & vbLf &
            "<input type=""hidden"" name=""accion"" value=""getinfHis"">" & vbLf &
            "<input type=""hidden"" name=""nroRuc"" value=""" & t(0) & """>" & vbLf &
            "<input type=""submit"" value=""Información Histórica"">" & vbLf &
            "</form>" & vbLf & "</body></html>"
    End Function

    ''' <summary>
    ''' The condition history under its headers, each entry as condition, start and end.
    ''' </summary>
    Private Function History(ByVal t() As String) As String
        Dim rows As New StringBuilder
        For i = 11 To t.Length - 1
            rows.Append("<tr><td>" & String.Join("</td><td>", Encode(t(i)).Split(";"c)) & "</td></tr>" & vbLf)
        Next
        Return Head & "<body>" & vbLf & "<table>" & vbLf &
            "<tr><td>Condición</td><td>Fecha Desde</td><td>Fecha Hasta</td></tr>" & vbLf &
            rows.ToString & "</table>" & vbLf & "Dirección del Domicilio Fiscal" & vbLf & "</body></html>"
    End Function

    Private Function Encode(ByVal text As String) As String
        Return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

End Module
