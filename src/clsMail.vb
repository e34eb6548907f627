' Sends plain-text email over SMTP, with server, sender login and recipients coming either from
' the properties or from an XML settings file read by getSMTPConfig. Callers normally load the
' settings first, then call sendMail, which builds the message from the shared private fields.
' Both public functions report success as a Boolean and pass any exception to the error log
' instead of rethrowing it.
Imports System.Net.Mail
'Need to add Reference for Setting
Public Class clsMail
    Dim clsEL As New DLL_Error_Log.clsErrorLog
    Dim _SmtpAddr As String = ""
    Dim _PortNum As Integer = 465
    Dim _EnableSSL As Boolean = True
    Dim _EmailFr As String = ""
    Dim _EmailPw As String = ""
    Dim _EmailTo As String = ""
    Dim _EmailSub As String = ""
    Dim _EmailContent As String = ""
    ''' <summary>
    ''' The settings file is a file named SMTP, with no extension, in the application's startup
    ''' folder. It is read as XML.
    ''' </summary>
    Dim sConfigFile As String = Application.StartupPath & "\SMTP"

    Property SmtpAddress As String
        Get
            Return _SmtpAddr
        End Get
        Set(value As String)
            _SmtpAddr = value
        End Set
    End Property

    Property Port As Integer
        Get
            Return _PortNum
        End Get
        Set(value As Integer)
            _PortNum = value
        End Set
    End Property

    Property SSL As Boolean
        Get
            Return _EnableSSL
        End Get
        Set(value As Boolean)
            _EnableSSL = value
        End Set
    End Property

    Property EmailFrom As String
        Get
            Return _EmailFr
        End Get
        Set(value As String)
            _EmailFr = value
        End Set
    End Property

    Property EmailPassword As String
        Get
            Return _EmailPw
        End Get
        Set(value As String)
            _EmailPw = value
        End Set
    End Property

    Property EmailSendTo As String
        Get
            Return _EmailTo
        End Get
        Set(value As String)
            _EmailTo = value
        End Set
    End Property

    Property EmailSubject As String
        Get
            Return _EmailSub
        End Get
        Set(value As String)
            _EmailSub = value
        End Set
    End Property

    Property EmailBody As String
        Get
            Return _EmailContent
        End Get
        Set(value As String)
            _EmailContent = value
        End Set
    End Property

    'check validity of Email Address
    Private Function isValidEmail(ByVal sMail As String) As Boolean
        ' Building a MailAddress throws on malformed input, so a failed construction marks the
        ' address as invalid. The object itself is discarded.
        Try
            Dim testad As New System.Net.Mail.MailAddress(sMail)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function sendMail(ByVal sContent As String) As Boolean
        Try
            Using MyMailMessage As New MailMessage()

                MyMailMessage.From = New MailAddress(EmailFrom)

                ' Entries that fail parsing, such as the empty piece left by a trailing semicolon,
                ' are skipped. If every entry is skipped, the message has no recipient, Send
                ' throws, and the function returns False.
                Dim EmailAddr As String() = _EmailTo.Split(";")
                For Each sEmail As String In EmailAddr
                    If isValidEmail(sEmail) Then MyMailMessage.To.Add(sEmail)
                Next

                ' The current date is appended, so a subject of Report becomes "Report yyyy-MM-dd"
                ' with today's date.
                MyMailMessage.Subject = _EmailSub & " " & Now.ToString("yyyy-MM-dd")
                ' The body is three lines: the configured body, the caller's content, and a fixed
                ' closing line.
                MyMailMessage.Body = _EmailContent & vbCrLf & sContent & vbCrLf & "MITATRO"
                MyMailMessage.IsBodyHtml = False

                Using mailClient As New SmtpClient(_SmtpAddr, _PortNum)
                    ' The sender address doubles as the SMTP login user name.
                    mailClient.Credentials = New System.Net.NetworkCredential(_EmailFr, _EmailPw)
                    mailClient.EnableSsl = _EnableSSL
                    mailClient.Send(MyMailMessage)
                End Using
            End Using

            Return True

        Catch ex As Exception
            clsEL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function getSMTPConfig() As Boolean
        Dim sConfigDs As New DataSet
        Dim rowCollection() As DataRow = Nothing

        Try
            If Not IO.File.Exists(sConfigFile) Then Return False

            ' ReadXml turns each repeated element into a table row. The lookups below expect a
            ' table named setting with a name column.
            sConfigDs.ReadXml(sConfigFile)

            If sConfigDs.Tables.Count = 0 Then Return False

            ' If no setting table exists, the first Select fails on Nothing. The exception is
            ' logged and the function returns False.
            With sConfigDs.Tables("setting")

                'SMTP Server address
                rowCollection = .Select("name = 'smptaddr'")
                ' Each value is taken from the first column of the first row whose name matches.
                ' Fields are assigned in order, so an early return leaves the fields already read
                ' updated.
                If Not isFieldFilled(rowCollection) Then Return False
                _SmtpAddr = rowCollection(0)(0).ToString.Trim

                'SMTP port number
                rowCollection = .Select("name = 'port'")
                If Not isFieldFilled(rowCollection) Then Return False
                ' A port that is not numeric throws an InvalidCastException, which is caught,
                ' logged and reported as False.
                _PortNum = CType(rowCollection(0)(0).ToString.Trim, Integer)

                'SMTP from 
                rowCollection = .Select("name = 'from'")
                If Not isFieldFilled(rowCollection) Then Return False
                _EmailFr = rowCollection(0)(0).ToString.Trim

                'SMTP password 
                rowCollection = .Select("name = 'pw'")
                If Not isFieldFilled(rowCollection) Then Return False
                _EmailPw = rowCollection(0)(0).ToString.Trim

                'SMTP to 
                rowCollection = .Select("name = 'to'")
                If Not isFieldFilled(rowCollection) Then Return False
                _EmailTo = rowCollection(0)(0).ToString.Trim

                'SMTP subject 
                rowCollection = .Select("name = 'subject'")
                If Not isFieldFilled(rowCollection) Then Return False
                _EmailSub = rowCollection(0)(0).ToString.Trim

            End With

            Return True

        Catch ex As Exception
            clsEL.errLog(ex, "")
            Return False
        Finally
            sConfigDs.Dispose()
        End Try
    End Function

    'Check that the field has a value
    Private Function isFieldFilled(ByVal dr As DataRow()) As Boolean
        If dr.Length = 0 Then Return False
        ' A value counts as filled when it has any characters, even if it is only whitespace. Such
        ' a value is stored as an empty string after Trim.
        If dr(0)(0).ToString.Length = 0 Then Return False
        Return True
    End Function

End Class
