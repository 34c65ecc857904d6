Imports System.Net
Imports System.Text

''' <summary>
''' What the tests share: the site stand-in's pages as the program's browser gets them (through
''' http_proxy), and a wait that pumps the form's messages.
''' </summary>
Module Site

    Function Body(ByVal accion As String, ByVal ruc As String) As String
        Using wc As New WebClient With {.Encoding = Encoding.UTF8}
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim html As String = wc.UploadString(sisConstante.UrlSunat, "accion=" & accion & "&nroRuc=" & ruc)
            Dim start As Integer = html.IndexOf("<body")
            Return html.Substring(start, html.IndexOf("</body>") + "</body>".Length - start)
        End Using
    End Function

    Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim limit As DateTime = DateTime.Now.AddSeconds(20)
        Do Until done()
            If DateTime.Now > limit Then Throw New TimeoutException()
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Rows of the ERP tables for one RUC, each as its values joined with "|".
    ''' </summary>
    Function Rows(ByVal sql As String, ByVal ruc As String) As List(Of String)
        Dim result As New List(Of String)
        Using cnx As OdbcConnection = BaseDatos.GetConnection(), cmd As New OdbcCommand(sql, cnx)
            cmd.Parameters.AddWithValue("?", ruc)
            Using dr As OdbcDataReader = cmd.ExecuteReader()
                Do While dr.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, dr.FieldCount).Select(Function(i) Convert.ToString(dr(i)))))
                Loop
            End Using
        End Using
        Return result
    End Function

    Sub Forget(ByVal ruc As String)
        Rows("delete from clipro where nrodoc = ?", ruc)
        Rows("delete from SNT_HISTORICO_CONDICION where ruc = ?", ruc)
    End Sub

End Module
