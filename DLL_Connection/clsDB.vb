Imports System.Data.Odbc

''' <summary>
''' Data access through ODBC. The connection comes from the ODBC data source named by the
''' TCMA_DSN environment variable, or TCMA when it is unset; the data source holds the server,
''' port and user. SQL is given either as text or as an OdbcCommand whose values are parameters.
''' </summary>
Public Class clsDB
    Private EL As New DLL_Error_Log.clsErrorLog
    Private _ds As New DataSet
    Private _da As OdbcDataAdapter
    Private _conn As OdbcConnection
    Private _trans As OdbcTransaction

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the query into DataTable.
    ''' </summary>
    Public Sub New(ByVal pSQL As Object)
        setClsDB(pSQL, Nothing, True)
    End Sub

    Public ReadOnly Property DataSet As DataSet
        Get
            Return _ds
        End Get
    End Property

    Public ReadOnly Property DataTable As DataTable
        Get
            Return _ds.Tables(0)
        End Get
    End Property

    Public ReadOnly Property DataView As DataView
        Get
            Return DataTable.DefaultView
        End Get
    End Property

    Public ReadOnly Property DataAdapter As OdbcDataAdapter
        Get
            Return _da
        End Get
    End Property

    ''' <summary>
    ''' The open transaction's connection, or else a new, closed one to the default database.
    ''' </summary>
    Public ReadOnly Property Connection As OdbcConnection
        Get
            If _trans IsNot Nothing Then Return _conn
            Return New OdbcConnection(sConnString("tcma"))
        End Get
    End Property

    Private Shared Function sConnString(ByVal psDatabase As String) As String
        Dim sDSN As String = Environment.GetEnvironmentVariable("TCMA_DSN")
        If String.IsNullOrEmpty(sDSN) Then sDSN = "TCMA"
        Return "DSN=" & sDSN & ";DATABASE=" & psDatabase
    End Function

    ''' <summary>
    ''' Makes the command for the SQL text or command, on the open transaction when there is one.
    ''' </summary>
    Private Function cmdBuild(ByVal pSQL As Object, ByVal psDatabase As String) As OdbcCommand
        Dim cmd As OdbcCommand = If(TypeOf pSQL Is OdbcCommand, pSQL, New OdbcCommand(pSQL))

        If _trans IsNot Nothing Then
            If _conn.Database <> psDatabase Then _conn.ChangeDatabase(psDatabase)
            cmd.Connection = _conn
            cmd.Transaction = _trans
        Else
            cmd.Connection = New OdbcConnection(sConnString(psDatabase))
        End If
        Return cmd
    End Function

    ''' <summary>
    ''' Fills DataTable with the query, through pConn when given. With pbClose a connection that
    ''' the fill opened is closed again.
    ''' </summary>
    Public Sub setClsDB(ByVal pSQL As Object, ByVal pConn As OdbcConnection, ByVal pbClose As Boolean)
        Dim cmd As OdbcCommand = cmdBuild(pSQL, "tcma")
        If pConn IsNot Nothing Then cmd.Connection = pConn

        _da = New OdbcDataAdapter(cmd)
        _ds = New DataSet
        _da.Fill(_ds)
        If pbClose AndAlso cmd.Transaction Is Nothing Then cmd.Connection.Close()
    End Sub

    ''' <summary>
    ''' Runs the query again into the same table. Pending changes are dropped. The reloaded rows
    ''' come in before the old ones go, as a grid under Mono bound to a table that turns empty
    ''' adds a row of its own.
    ''' </summary>
    Public Sub updateDataSet()
        Dim drOld As List(Of DataRow) = DataTable.Rows.Cast(Of DataRow).ToList()
        _da.Fill(DataTable)
        For Each dr As DataRow In drOld
            DataTable.Rows.Remove(dr)
        Next
        DataTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' The column of the first row as text, or "" when no row comes back.
    ''' </summary>
    Public Function sExReader(ByVal pSQL As Object, ByVal psColumn As String) As String
        Dim cmd As OdbcCommand = cmdBuild(pSQL, "tcma")
        Try
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
            Using dr As OdbcDataReader = cmd.ExecuteReader()
                If dr.Read() Then Return dr(psColumn).ToString()
            End Using
            Return ""
        Finally
            If _trans Is Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement in psDatabase. A failure returns False; with pbLog it is written to the
    ''' error log with psRemark. A failure inside a transaction rolls the transaction back.
    ''' </summary>
    Public Function bExNonQuery(ByVal pSQL As Object, Optional ByVal pbLog As Boolean = True, Optional ByVal psRemark As String = "", Optional ByVal psDatabase As String = "tcma") As Boolean
        Dim cmd As OdbcCommand = Nothing
        Try
            cmd = cmdBuild(pSQL, psDatabase)
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, psRemark)
            If _trans IsNot Nothing Then endTransaction(False)
            Return False
        Finally
            If _trans Is Nothing AndAlso cmd IsNot Nothing AndAlso cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with a transaction; statements on this clsDB then run in it until
    ''' bCommitTransaction.
    ''' </summary>
    Public Function beginTransaction(Optional ByVal pbLog As Boolean = True, Optional ByVal psRemark As String = "") As Boolean
        Try
            _conn = New OdbcConnection(sConnString("tcma"))
            _conn.Open()
            _trans = _conn.BeginTransaction()
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, psRemark)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Commits the open transaction and closes its connection. On failure the transaction is
    ''' rolled back and False returned. With no open transaction, as after a failed statement
    ''' that ended it, False is returned and nothing logged.
    ''' </summary>
    Public Function bCommitTransaction(Optional ByVal pbLog As Boolean = True) As Boolean
        If _trans Is Nothing Then Return False
        Dim bDone As Boolean = False
        Try
            _trans.Commit()
            bDone = True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, "")
        Finally
            endTransaction(bDone)
        End Try
        Return bDone
    End Function

    ''' <summary>
    ''' Ends the open transaction, rolling it back unless pbDone, and closes its connection.
    ''' </summary>
    Private Sub endTransaction(ByVal pbDone As Boolean)
        Try
            If Not pbDone AndAlso _trans IsNot Nothing Then _trans.Rollback()
        Catch
        End Try
        _trans = Nothing
        If _conn IsNot Nothing Then _conn.Close()
    End Sub
End Class
