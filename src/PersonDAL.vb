' Saves a person by tax number (RUC) into clipro and rebuilds that person's condition history, all
' inside one transaction on a single ODBC connection. Insert_Person first asks
' Select_Persona_by_RUC for an existing code, passes it to the server as @cod, upserts the row,
' reads the final code back and then replaces the history rows. Session variables (@cod, @correl)
' live on that connection, so every step must run through the same cmd.
Imports System.Data.Odbc
Public Class PersonDAL
    Implements I_Person
    Public Function Insert_Person(objDato As Person) As Boolean Implements I_Person.Insert_Person
        Dim Response As Boolean
        Dim Sql As String = ""
        Dim p As Person
        Using cmd As New OdbcCommand
            Using cnx As OdbcConnection = BaseDatos.GetConnection
                Try
                    cmd.Connection = cnx
                    cmd.CommandType = CommandType.Text
                    ' The transaction is opened with plain SQL, so commit and rollback must also
                    ' be sent through this same command and connection.
                    cmd.CommandText = "start transaction;"
                    cmd.ExecuteNonQuery()
                    ' The lookup runs on its own command, outside the open transaction, and
                    ' returns Nothing when no row has this RUC.
                    p = Select_Persona_by_RUC(objDato)

                    If (Not p Is Nothing) Then
                        Sql = "set @cod=" & p.code & ";"
                        cmd.CommandText = Sql
                        cmd.ExecuteNonQuery()
                    Else
                        ' A code of 0 marks a new person; the statement after the insert swaps it
                        ' for the generated key.
                        Sql = "set @cod = 0;"
                        cmd.CommandText = Sql
                        cmd.ExecuteNonQuery()

                    End If

                    Sql = "insert into clipro " & _
                            "(cia,tipdoc,codgru,codigo,nrodoc,razsoc,direcc, tipreg" & _
                            " ,codpai,razcom,telefo,fecconsul,estsunat,condsunat) values "
                    Sql = Sql & " (" & sisVariable.Gcia & "," & sisEnum.TipDoc.RUC & ",10,@cod,?,?,?," _
                                     & objDato.RegTip & "," & sisConstante.GPeru & ",?,?,now(),?,?)" _
                            & " on duplicate key update " & _
                          " direcc=?,telefo=?,fecconsul=now(),estsunat=?,condsunat=?;"
                    ' ODBC binds "?" by position, so the eleven AddText calls must follow
                    ' placeholder order: seven for the values list, then four for the update
                    ' clause.
                    cmd.CommandText = Sql
                    AddText(cmd, objDato.Ruc)
                    AddText(cmd, objDato.Name)
                    AddText(cmd, objDato.Direction)
                    AddText(cmd, objDato.ComertialName)
                    AddText(cmd, objDato.Fono)
                    AddText(cmd, objDato.State)
                    AddText(cmd, objDato.Condition)
                    AddText(cmd, objDato.Direction)
                    AddText(cmd, objDato.Fono)
                    AddText(cmd, objDato.State)
                    AddText(cmd, objDato.Condition)
                    cmd.ExecuteNonQuery()
                    ' The next commands have no placeholders, so leftover parameters must be
                    ' removed first.
                    cmd.Parameters.Clear()
                    ' A new row took its code from the auto-increment key: @cod takes it too.
                    cmd.CommandText = "set @cod = if(@cod = 0, last_insert_id(), @cod);"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "select @cod codigo;"
                    ' This reads back @cod, the code found by RUC or the one given to the new row.
                    objDato.code = Convert.ToInt32(cmd.ExecuteScalar)
                    ' An empty list leaves the stored history untouched; a non-empty one replaces
                    ' it completely.
                    If objDato.LstCondition.Count <> 0 Then
                        cmd.CommandText = "delete from SNT_HISTORICO_CONDICION " & _
                                          " where cia=" & sisVariable.Gcia & " and codigo=" & objDato.code & " and ruc=?;"
                        AddText(cmd, objDato.Ruc)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        For Each histcondi As PerHistorycondition In objDato.LstCondition
                            ' Each entry gets max(correl)+1 into @correl; after the delete, three
                            ' entries receive 1, 2 and 3.
                            cmd.CommandText = "select ifnull(max(correl),0)+1 from SNT_HISTORICO_CONDICION" & _
                                              " where cia=" & sisVariable.Gcia & " and codigo=" & objDato.code & " and ruc=? into @correl;"
                            AddText(cmd, objDato.Ruc)
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()
                            Sql = "insert into SNT_HISTORICO_CONDICION" & _
                                  "(CIA,CODIGO,RUC,CORREL,CONDICION,FECINI,FECFIN) values(" & _
                                  sisVariable.Gcia & "," & objDato.code & ",?,@correl,?,?,?);"
                            cmd.CommandText = Sql
                            AddText(cmd, objDato.Ruc)
                            AddText(cmd, histcondi.Description)
                            ' A start date that is not a date becomes "0000-00-00"; otherwise it
                            ' is sent as an eight-digit yyyyMMdd string.
                            AddText(cmd, If(Not IsDate(histcondi.DateIni), "0000-00-00", String.Format("{0:yyyyMMdd}", CDate(histcondi.DateIni))))
                            AddText(cmd, String.Format("{0:yyyyMMdd}", Convert.ToDateTime(histcondi.DateFin)))
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()
                        Next histcondi


                    End If

                    Response = True
                    cmd.CommandText = "commit;"
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Response = False
                    cmd.Parameters.Clear()
                    cmd.CommandText = "rollback;"
                    cmd.ExecuteNonQuery()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        End Using
        ' True is reached only after the commit has run.
        Return Response
    End Function

   
    ''' <summary>
    ''' The returned Person carries only code and RUC, taken from the first matching row.
    ''' </summary>
    Public Function Select_Persona_by_RUC(objDato As Person) As Person Implements I_Person.Select_Persona_by_RUC
        Dim result As Person
        Using cmd As New OdbcCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "select codigo, nrodoc from clipro where clipro.cia=" & sisVariable.Gcia & " and clipro.nrodoc=?;"
            AddText(cmd, objDato.Ruc)
            Using dr As OdbcDataReader = BaseDatos.GetDataReader(cmd)
                If dr.Read() Then
                    result = Get_Person_FromReader(dr)
                Else
                    result = Nothing
                End If
            End Using
        End Using
        Return result
    End Function

    Private Function Get_Person_FromReader(ByVal dr As IDataReader) As Person
        Dim p As New Person
        p.code = Convert.ToInt32(dr.Item(0))
        ' A null nrodoc becomes an empty string.
        p.Ruc = Convert.ToString(IIf(dr.Item(1) Is DBNull.Value, "", dr.Item(1)))
        Return p
    End Function

    Private Shared Sub AddText(ByVal cmd As OdbcCommand, ByVal value As String)
        ' A Nothing value is sent as an empty string, so each placeholder always gets a parameter.
        cmd.Parameters.AddWithValue("?", If(value, ""))
    End Sub
End Class
