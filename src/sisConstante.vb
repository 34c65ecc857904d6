''' <summary>
''' Shared constants: the SUNAT lookup page address and one general integer value.
''' </summary>
Public Class sisConstante

    Public Const UrlSunat As String = "http://e-consultaruc.sunat.gob.pe/cl-ti-itmrconsruc/jcrS00Alias"

    'GENERAL--------------
    Public Const GPeru As Integer = 1

End Class
