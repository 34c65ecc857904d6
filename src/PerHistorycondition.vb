' One condition history row: a description plus start and end dates, all kept as strings.
Imports System.Data.SqlClient

Public Class PerHistorycondition
    Public Property Ruc As String
    Public Property Description As String
    Public Property DateIni As String
    Public Property DateFin As String
End Class
