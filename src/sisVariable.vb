''' <summary>
''' Shared state and lookup texts: the tag list that EsNoAdmitido rejects, the state strings
''' SetPerson compares against, and mutable app-wide values.
''' </summary>
Public Class sisVariable
    Public Shared Gcia As Integer

    Public Shared GTipReg As Integer = 0
    Public Shared GRuc As String = ""

    ''' <summary>
    ''' Split on commas and trimmed entry by entry, so the space in " VALUE" does not count.
    ''' </summary>
    Public Shared StrNoAdmitidos As String = "/B,/P,A TITLE,TH,/TH,BODY,/BODY,SPAN,/SPAN,SCRIPT,/SCRIPT,BR,FORM,/FORM,LINK,/A,TABLE,/TABLE,TBODY,/TBODY,TD,/TD,TR,/TR,!--,--,SELECT,/SELECT, VALUE,=,OPTION,/OPTION,DIV,/DIV,FONT,/FONT,/WLCACHE,WLCACHE,IMG,INPUT"

    Public Shared Activo As String = "ACTIVO"
    Public Shared SuspencionTemporal As String = "SUSPENCION TEMPORAL"
    Public Shared BajaDefinitiva As String = "BAJA DE DEFINITIVA"
    Public Shared BajaOficio As String = "BAJA DE OFICIO"
    Public Shared Habido As String = "HABIDO"
    Public Shared NoHabido As String = "NO HABIDO"
End Class
