Imports System.IO

''' <summary>
''' Checks that BL_Persona saves a taxpayer into the ERP tables and reports database errors, reading
''' the results back through Site.Rows. The first test inserts a RUC, then inserts it again with
''' other data, and looks at both the clipro row and its condition history after each insert. The
''' second test breaks the database login and expects the error to reach the caller.
''' </summary>
Public Class PersonaTests

    Private Const Ruc As String = "20999999991"

    ''' <summary>
    ''' Each array in history is read in the order description, start date, end date; with no
    ''' arrays, LstCondition is an empty list.
    ''' </summary>
    Private Shared Function Persona(ByVal direction As String, ByVal ParamArray history()() As String) As Person
        Return New Person With {.Ruc = Ruc, .Name = "PRUEBA S.A.", .ComertialName = "PRUEBA", .Direction = direction, .Fono = "-",
                                .RegTip = sisEnum.TipReg.AMBOS, .State = "ACTIVO", .Condition = "HABIDO",
                                .LstCondition = history.Select(Function(h) New PerHistorycondition With {.Description = h(0), .DateIni = h(1), .DateFin = h(2)}).ToList()}
    End Function

    <Fact>
    Public Sub InsertPersona_NewRucThenAgain_UpdatesItsRowAndReplacesItsHistory()
        sisVariable.Gcia = 1
        ' Rows left by earlier runs are deleted so that the first insert meets a RUC the tables
        ' don't hold.
        Site.Forget(Ruc)
        Dim bl As New BL_Persona
        Assert.Equal("Registro Completado", bl.Insert_Persona(Persona("AV. UNO 1", {"NO HABIDO", "-", "15/03/2001"}, {"HABIDO", "16/03/2001", "31/12/2010"})).Msg)
        Dim code As Integer = bl.Select_Persona(New Person With {.Ruc = Ruc}).code
        Const history As String = "select codigo, correl, condicion, cast(fecini as char), cast(fecfin as char) from SNT_HISTORICO_CONDICION where ruc = ? order by codigo, correl"
        ' The expected rows show that a "-" start date is stored as 0000-00-00 and that dd/mm/yyyy
        ' dates are stored as their year, month and day.
        Assert.Equal({code & "|1|NO HABIDO|0000-00-00|2001-03-15", code & "|2|HABIDO|2001-03-16|2010-12-31"}, Site.Rows(history, Ruc))

        Assert.Equal("Registro Completado", bl.Insert_Persona(Persona("AV. DOS 2", {"HABIDO", "01/01/2020", "31/01/2020"})).Msg)
        ' The same codigo is expected on the second insert, with the new address and AMBOS stored
        ' as tipreg 3.
        Assert.Equal({code & "|PRUEBA S.A.|AV. DOS 2|3"}, Site.Rows("select codigo, razsoc, direcc, tipreg from clipro where nrodoc = ?", Ruc))
        ' Only the one new entry is expected, with correl starting again at 1.
        Assert.Equal({code & "|1|HABIDO|2020-01-01|2020-01-31"}, Site.Rows(history, Ruc))
    End Sub

    <Fact>
    Public Sub InsertPersona_WrongPassword_ThrowsTheDatabaseError()
        Dim file As String = Path.Combine(Application.StartupPath, "SERVER1.txt")
        Dim pwd As String = IO.File.ReadAllText(file)
        IO.File.WriteAllText(file, "wrong")
        ' Finally restores the file's contents so that later tests can still connect.
        Try
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New BL_Persona().Insert_Persona(Persona("AV. UNO 1")))
            Assert.Contains("Access denied", ex.Message)
        Finally
            IO.File.WriteAllText(file, pwd)
        End Try
    End Sub

End Class
