Imports System.Data.Odbc
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: statements run straight on the scratch database.
''' </summary>
Public Module Db
    Public Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        Using conn As New OdbcConnection("DSN=" & If(Environment.GetEnvironmentVariable("TCMA_DSN"), "TCMA") & ";DATABASE=tcma")
            conn.Open()
            Using cmd As New OdbcCommand(psSQL, conn)
                For Each v In pValues
                    cmd.Parameters.AddWithValue("", v)
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(ByVal psSQL As String) As String
        Using conn As New OdbcConnection("DSN=" & If(Environment.GetEnvironmentVariable("TCMA_DSN"), "TCMA") & ";DATABASE=tcma")
            conn.Open()
            Using cmd As New OdbcCommand(psSQL, conn)
                Return If(cmd.ExecuteScalar(), "").ToString()
            End Using
        End Using
    End Function
End Module
