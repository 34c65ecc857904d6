Imports System.IO

Public Class SisFuncionTests

    <Theory>
    <InlineData("20100000001", "EMPRESA DEMO S.A.C.", "DEMO", "ACTIVO", "HABIDO", "AV. LOS PINOS 123 - LIMA", "01-4445555")>
    <InlineData("10456789012", "PEREZ GOMEZ JUAN CARLOS", "", "ACTIVO", "HABIDO", "JR. AMAZONAS 456 - CUSCO", "084-223344")>
    <InlineData("20200000002", "COMERCIAL ANDINA S.A.", "TRANSPORTES ANDINA", "BAJA DE OFICIO", "NO HABIDO", "CAL. LOS OLIVOS 789 - AREQUIPA", "-")>
    Public Sub SetPerson_ReadsEachFieldAtItsPlaceForTheKindOfRucAndState(ruc As String, name As String, comertialName As String, state As String, condition As String, direction As String, fono As String)
        ' Site.Body posts accion=consPorRuc for the RUC and keeps only the <body>…</body> part.
        Dim p As Person = sisFuncion.SetPerson(Site.Body("consPorRuc", ruc))
        Assert.Equal({ruc, name, comertialName, state, condition, direction, fono}, {p.Ruc, p.Name, p.ComertialName, p.State, p.Condition, p.Direction, p.Fono})
    End Sub

    <Fact>
    Public Sub SetPerson_PageWithNoRecord_ReturnsNothing()
        ' A RUC the site reports as missing and an empty body both give Nothing.
        Assert.Null(sisFuncion.SetPerson(Site.Body("consPorRuc", "20000000000")))
        Assert.Null(sisFuncion.SetPerson("<body></body>"))
    End Sub

    <Fact>
    Public Sub SetHistoryCondition_ReadsEachEntryAfterTheHeaders()
        Dim lst As List(Of PerHistorycondition) = sisFuncion.SetHistoryCondition(New Person, Site.Body("getinfHis", "20100000001"))
        Assert.Equal({"NO HABIDO|-|15/03/2001", "HABIDO|16/03/2001|31/12/2010", "NO HALLADO|01/01/2011|30/06/2011"},
                     lst.Select(Function(h) h.Description & "|" & h.DateIni & "|" & h.DateFin))
    End Sub

    <Fact>
    Public Sub SetHistoryCondition_NoEntry_ReturnsNothing()
        ' A header row followed by the address heading holds no entries, so the result is Nothing
        ' rather than an empty list.
        Assert.Null(sisFuncion.SetHistoryCondition(New Person, "<body><table><tr><td>Fecha Hasta</td></tr></table>" & vbLf & "Dirección del Domicilio Fiscal</body>"))
        Assert.Null(sisFuncion.SetHistoryCondition(New Person, "<body></body>"))
    End Sub

    <Theory>
    <InlineData(Keys.NumPad5, False)>
    <InlineData(Keys.D5, True)>
    Public Sub NumberOnly_LetsOnlyKeypadDigitsThrough(key As Keys, suppressed As Boolean)
        ' NumPad5 is let through while the top-row D5 is suppressed; the sender is passed as
        ' Nothing.
        Dim e As New KeyEventArgs(key)
        sisFuncion.NumberOnly(Nothing, e)
        Assert.Equal(suppressed, e.SuppressKeyPress)
    End Sub

    <Theory>
    <InlineData("a", True)>
    <InlineData("Á", False)>
    Public Sub EsLetra_CountsOnlyAsciiLetters(letra As String, expected As Boolean)
        ' "Á" is outside the ASCII letters, so it counts as no letter.
        Assert.Equal(expected, sisFuncion.EsLetra(letra))
    End Sub

    <Fact>
    Public Sub CerrarProcesos_WaitsForTheProcessesOfThatNameButNotForeverForOneThatStaysOpen()
        ' The executable is copied under a chosen name so that its process carries that name,
        ' which CerrarProcesos finds it by.
        Dim start = Function(name As String, program As String, args As String)
                        Dim exe As String = Path.Combine(Path.GetTempPath(), name)
                        IO.File.Copy(program, exe, True)
                        Return Process.Start(exe, args)
                    End Function
        ' This sleep ends on its own after 2 seconds, so CerrarProcesos is expected to return only
        ' once it has gone.
        Dim p As Process = start("cerrarprueba", "/bin/sleep", "2")
        sisFuncion.CerrarProcesos("cerrarprueba")
        Assert.True(p.HasExited)

        ' This bash ignores SIGTERM and loops forever, so it keeps running.
        Dim stays As Process = start("cerrarignora", "/bin/bash", "-c ""trap '' TERM; while :; do sleep 1; done""")
        Try
            ' The pause lets bash start and set its trap before the call.
            Threading.Thread.Sleep(1000)
            ' Task.Run bounds the call: it must return within 30 seconds even though the process
            ' is still running.
            Assert.True(Threading.Tasks.Task.Run(Sub() sisFuncion.CerrarProcesos("cerrarignora")).Wait(30000))
            Assert.False(stays.HasExited)
        Finally
            ' Kill is needed because the process ignores TERM.
            stays.Kill()
        End Try
    End Sub

End Class
