Imports System.IO
Imports System.Threading

''' <summary>
''' The form's jobs on the stand-ins: in this process for those that leave the program running, and
''' as the README starts it, driven with xdotool, for those that end it.
''' </summary>
Public Class FormTests

    Private Shared Function Frame(ByVal form As FrmConsultaSunat, ByVal name As String) As HtmlDocument
        For Each w As HtmlWindow In form.wbSunat.Document.Window.Frames
            If w.Name = name Then Return w.Document
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The form as the program opens it with this RUC in sysRUC.dll.
    ''' </summary>
    Private Shared Function FormFor(ByVal ruc As String) As FrmConsultaSunat
        Dim file As String = Path.Combine(Application.StartupPath, "sysRUC.dll")
        Dim saved As String = IO.File.ReadAllText(file)
        IO.File.WriteAllText(file, ruc & vbCrLf)
        Try
            Return New FrmConsultaSunat
        Finally
            IO.File.WriteAllText(file, saved)
        End Try
    End Function

    <Fact>
    Public Sub Start_WritesTheRucPaddedTo8IntoSearch1()
        Using form As FrmConsultaSunat = FormFor("1234567")
            Assert.Equal("01234567", Frame(form, "leftFrame").GetElementById("search1").GetAttribute("value"))
        End Using
    End Sub

    <Fact>
    Public Sub Consulta_BringsTheResultOfTheRucIntoMainFrame()
        Using form As New FrmConsultaSunat
            form.CargaFrame(sisEnum.Frame.Left, True)
            WaitFor(Function() Frame(form, "mainFrame").Body.OuterHtml.Contains("20100000001 - EMPRESA DEMO S.A.C."))
        End Using
    End Sub

    <Fact>
    Public Sub Historial_BringsTheHistoryOfTheResultIntoMainFrame()
        Using form As New FrmConsultaSunat
            form.CargaFrame(sisEnum.Frame.Left, True)
            WaitFor(Function() Frame(form, "mainFrame").Body.OuterHtml.Contains("Información Histórica"))
            form.CargaFrame(sisEnum.Frame.Main, True)
            WaitFor(Function() Frame(form, "mainFrame").Body.OuterHtml.Contains("Fecha Hasta"))
        End Using
    End Sub

    ''' <summary>
    ''' Grabar's steps up to the save, which ends the program: a history page longer than the result
    ''' is waited for and read; with no result, and so no history button, it gives up after 30 seconds.
    ''' </summary>
    <Fact>
    Public Sub Grabar_WaitsForTheHistoryPageWhateverItsLengthButNotForever()
        Using form As FrmConsultaSunat = FormFor("20300000003")
            form.CargaFrame(sisEnum.Frame.Left, True)
            WaitFor(Function() Frame(form, "mainFrame").Body.OuterHtml.Contains("Información Histórica"))
            form.CargaFrame(sisEnum.Frame.Main, False)
            form.CargaFrame(sisEnum.Frame.Main, True)
            form.CargaFrame(sisEnum.Frame.Main, False, sisEnum.BtnFooter.Histcond)
            Assert.Contains("31/12/2016", Frame(form, "mainFrame").Body.OuterHtml)
        End Using
        Using form As FrmConsultaSunat = FormFor("20000000000")
            form.CargaFrame(sisEnum.Frame.Left, True)
            WaitFor(Function() Frame(form, "mainFrame").Body.OuterHtml.Contains("no existe"))
            Assert.Throws(Of TimeoutException)(Sub() form.Grabar())
        End Using
    End Sub

    ''' <summary>
    ''' Starts the program as the README does and waits for its page (screen 1024x768, window centred).
    ''' </summary>
    Private Shared Function StartProgram() As Process
        Dim root As String = Application.StartupPath
        Do Until IO.File.Exists(Path.Combine(root, "scripts", "start.sh"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", Path.Combine(root, "scripts", "start.sh")) With {.UseShellExecute = False})
        Xdotool("search --sync --onlyvisible --name ""Consulta Sunat""")
        Thread.Sleep(4000)
        Return p
    End Function

    Private Shared Sub Xdotool(ByVal args As String)
        Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False}).WaitForExit()
        Thread.Sleep(3000)
    End Sub

    <Fact>
    Public Sub Grabar_SavesTheTaxpayerWithItsHistoryThenEnds()
        sisVariable.Gcia = 1
        Site.Forget("20100000001")
        Dim p As Process = StartProgram()
        Try
            Xdotool("mousemove 98 100 click 1")
            Xdotool("mousemove 815 20 click 1")
            Xdotool("key Return")
            Assert.True(p.WaitForExit(20000))
            Dim code As String = Site.Rows("select codigo from clipro where nrodoc = ?", "20100000001").Single()
            Assert.Equal({code & "|EMPRESA DEMO S.A.C.|DEMO|ACTIVO|HABIDO"}, Site.Rows("select codigo, razsoc, razcom, estsunat, condsunat from clipro where nrodoc = ?", "20100000001"))
            Assert.Equal({code & "|1|NO HABIDO", code & "|2|HABIDO", code & "|3|NO HALLADO"}, Site.Rows("select codigo, correl, condicion from SNT_HISTORICO_CONDICION where ruc = ? order by correl", "20100000001"))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Salir_EndsTheProgram()
        Dim p As Process = StartProgram()
        Try
            Xdotool("mousemove 910 20 click 1")
            Assert.True(p.WaitForExit(20000))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

End Class
