''' <summary>
''' Sends a Person to PersonDAL for insert or lookup; an insert returns a DatoRetorno whose Dato
''' holds the DAL result and whose Msg reflects that result's truth value.
''' </summary>
Public Class BL_Persona

    Private objDal As New PersonDAL

    Public Function Insert_Persona(objDato As Person) As DatoRetorno
        Dim DtoRetorno As New DatoRetorno
        DtoRetorno.Dato = objDal.Insert_Person(objDato)
        If DtoRetorno.Dato Then
            DtoRetorno.Msg = "Registro Completado"
        Else
            DtoRetorno.Msg = "No se pudo registrar"
        End If
        Return DtoRetorno
    End Function

    Public Function Select_Persona(objdato As Person) As Person
        Return objDal.Select_Persona_by_RUC(objdato)
    End Function

End Class
