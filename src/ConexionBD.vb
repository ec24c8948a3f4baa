Namespace Utilidades
    ''' <summary>
    ''' The project's database helper: runs queries and statements on one OLE DB connection.
    ''' </summary>
    Public Class ConexionBD
        Public _conexion As OleDbConnection

        Public Sub New(ByVal conexion As OleDbConnection)
            _conexion = conexion
        End Sub

        ''' <summary>
        ''' Runs the query on the connection and returns its rows.
        ''' </summary>
        Public Function ConsultaBD_DataTableReader(ByVal sql As String) As DataTableReader
            Dim table As New DataTable()
            Dim adapter As New OleDbDataAdapter(sql, _conexion)
            adapter.Fill(table)
            Return table.CreateDataReader()
        End Function

        ''' <summary>
        ''' Runs the statement on the connection, which the caller has opened.
        ''' </summary>
        Public Sub GrabacionBD(ByVal sql As String)
            Dim command As New OleDbCommand(sql, _conexion)
            command.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
