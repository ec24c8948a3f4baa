''' <summary>
''' Checks that rows written through GrabacionBD come back from ConsultaBD_DataTableReader, by
''' column name and in query order, on a temporary file database.
''' </summary>
Public Class ConexionBDTests
    <Fact>
    Public Sub ConexionBD_ReadsBackWrittenRowsByColumnName()
        Dim file As String = IO.Path.GetTempFileName()
        Try
            ' The connection drops the Provider part, so the temporary file is opened as a SQLite
            ' database.
            Dim connection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
            ' GrabacionBD expects the caller to open the connection first.
            connection.Open()
            Dim database As New Utilidades.ConexionBD(connection)
            database.GrabacionBD("CREATE TABLE items (id INTEGER, name TEXT)")
            database.GrabacionBD("INSERT INTO items VALUES (1, 'one'), (2, 'two')")

            Dim reader As DataTableReader = database.ConsultaBD_DataTableReader("SELECT * FROM items ORDER BY id")
            Assert.True(reader.Read())
            Assert.Equal("one", reader("name"))
            Assert.True(reader.Read())
            ' The id column comes back as a Long, so the expected value is written as 2L.
            Assert.Equal(2L, reader("id"))
            Assert.False(reader.Read())

            Assert.False(database.ConsultaBD_DataTableReader("SELECT * FROM items WHERE id = 3").Read())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
