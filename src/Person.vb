' Holds a record built from lookup HTML by sisFuncion.SetPerson, with a condition history list
' that starts empty rather than Nothing.
Imports System.Data.SqlClient

Public Class Person

    Public Property code As Integer
    Public Property Ruc As String
    Public Property Name As String
    Public Property ComertialName As String
    Public Property Direction As String
    Public Property Condition As String
    Public Property State As String
    Public Property RegTip As Integer
    Public Property Fono As String
    Public Property LstCondition As New List(Of PerHistorycondition)

End Class
