Imports System.Data.Odbc

''' <summary>
''' ODBC access to the ERP's MySQL/MariaDB database named by SERVER.txt, BD.txt and SERVER1.txt.
''' </summary>
Public Class BaseDatos

    ''' <summary>
    ''' Returns an open connection; the caller closes it.
    ''' </summary>
    Public Shared Function GetConnection() As OdbcConnection
        Dim cnx As New OdbcConnection("Driver={MariaDB Unicode};Server=" & sisFuncion.SetServer().Trim & _
                                      ";Database=" & sisFuncion.SetBD().Trim & _
                                      ";User=root;Password=" & sisFuncion.SetPWD().Trim & ";")
        cnx.Open()
        Return cnx
    End Function

    ''' <summary>
    ''' Runs the command on a connection of its own, which closes with the reader.
    ''' </summary>
    Public Shared Function GetDataReader(ByVal cmd As OdbcCommand) As OdbcDataReader
        cmd.Connection = GetConnection()
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

End Class
