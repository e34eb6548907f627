Imports System.Data.Odbc
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: statements run straight on the scratch database.
''' </summary>
Public Module Db
    Public Sub Exec(ByVal psSQL As String)
        Using conn As OdbcConnection = New DLL_Connection.clsDB().Connection
            conn.Open()
            Using cmd As New OdbcCommand(psSQL, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(ByVal psSQL As String) As String
        Using conn As OdbcConnection = New DLL_Connection.clsDB().Connection
            conn.Open()
            Using cmd As New OdbcCommand(psSQL, conn)
                Return If(cmd.ExecuteScalar(), "").ToString()
            End Using
        End Using
    End Function
End Module

Public Module Repo
    ''' <summary>
    ''' The repository's root, where scripts/ and .run/ are.
    ''' </summary>
    Public Function Root() As String
        Dim dir As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.Directory.Exists(IO.Path.Combine(dir.FullName, "scripts"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function

    ''' <summary>
    ''' Writes the SMTP file beside the program, pointing at the tests' mail server.
    ''' </summary>
    Public Sub WriteSmtpFile(Optional ByVal psTo As String = "admin@clinic.test", Optional ByVal psSubject As String = "Clinic notice")
        Dim sRows As String = String.Concat(From kv In {({"smptaddr", "localhost"}), ({"port", "2525"}), ({"from", "clinic@clinic.test"}), ({"pw", "secret"}), ({"to", psTo}), ({"subject", psSubject})}
                                            Select "<setting><value>" & Security.SecurityElement.Escape(kv(1)) & "</value><name>" & kv(0) & "</name></setting>")
        IO.File.WriteAllText(IO.Path.Combine(Application.StartupPath, "SMTP"), "<config>" & sRows & "</config>")
    End Sub

    ''' <summary>
    ''' The messages the mail server received since the call began, each with its recipients first.
    ''' </summary>
    Public Function MailsDuring(ByVal pCall As Action) As List(Of String)
        Dim sDir As String = IO.Path.Combine(Root(), ".run", "mail", "in")
        Dim before As New HashSet(Of String)(IO.Directory.GetFiles(sDir))
        pCall()
        Return IO.Directory.GetFiles(sDir).Where(Function(f) Not before.Contains(f)).OrderBy(Function(f) f).Select(Function(f) IO.File.ReadAllText(f)).ToList()
    End Function
End Module
