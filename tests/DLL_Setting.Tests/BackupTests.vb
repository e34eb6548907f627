Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

''' <summary>
''' Jobs 14 and 15: database backup and restore, with their mail notices.
''' </summary>
Public Class BackupTests
    Implements IDisposable

    Private ReadOnly setting As New DLL_Setting.clsSetting("tc")
    ''' <summary>
    ''' A fresh folder under the temp directory for each test instance; the backup folder and the
    ''' image tree are made inside it, and Dispose deletes all of it.
    ''' </summary>
    Private ReadOnly sWork As String = Path.Combine(Path.GetTempPath(), "dll-setting-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly sBackup As String = Path.Combine(sWork, "backup")
    ' The image root comes from the Config file beside DLL_Setting.dll.
    Private ReadOnly sConfig As String = Path.Combine(Path.GetDirectoryName(GetType(DLL_Setting.clsSetting).Assembly.Location), "Config")

    ''' <summary>
    ''' Seeds one image under images/1 and writes the Config that sets the image root. For example,
    ''' Source "&lt;sWork&gt;/images\TCMA.exe" is cut at its last backslash, so the root becomes
    ''' "&lt;sWork&gt;/images" and the image should reach the archive as image/1/a.jpg.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sBackup)
        Directory.CreateDirectory(Path.Combine(sWork, "images", "1"))
        File.WriteAllText(Path.Combine(sWork, "images", "1", "a.jpg"), "image of location 1")
        ' Type 0 keeps Source up to its last backslash.
        File.WriteAllText(sConfig, "<config><setting><name>Type</name><value>0</value></setting><setting><name>Source</name><value>" &
                          Path.Combine(sWork, "images") & "\TCMA.exe</value></setting></config>")
    End Sub

    ''' <summary>
    ''' Deletes the Config and SMTP files beside the program so later tests do not read this test's
    ''' settings, then removes the work tree recursively.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(sConfig)
        File.Delete(Path.Combine(Application.StartupPath, "SMTP"))
        Directory.Delete(sWork, True)
    End Sub

    ''' <summary>
    ''' Single() throws when there are no zips or more than one, so each caller also checks that
    ''' exactly one archive exists.
    ''' </summary>
    Private Function ZipIn(ByVal psFolder As String) As String
        Return Directory.GetFiles(psFolder, "*.zip", SearchOption.AllDirectories).Single()
    End Function

    <Fact>
    Public Sub BackupIsAnEncryptedZipRecordedAndMailed()
        WriteSmtpFile()
        Dim bOK As Boolean
        ' MailsDuring records the mail files that appear in the test mail server's inbox while the
        ' backup runs.
        Dim mails = MailsDuring(Sub() bOK = setting.bDatabaseBackup(sBackup, "tester", True))
        Assert.True(bOK)

        ' Only the zip stays, named from the same stamp as its folder.
        Dim sStamp As String = New DirectoryInfo(Directory.GetDirectories(sBackup).Single()).Name
        ' Only the archive is left in the stamp folder, so no staged copies remain. For a folder
        ' named S, the listing must be exactly "tcma(S).zip".
        Assert.Equal({"tcma(" & sStamp & ").zip"}, Directory.GetFileSystemEntries(Path.Combine(sBackup, sStamp)).Select(Function(f) Path.GetFileName(f)).ToArray())
        ' The archive opens with the general archive password. Database files are stored at the
        ' root (ibdata1) or under their schema folder, and images are stored under image/ with the
        ' same sub-path as in the image root.
        Using zip As New ZipFile(ZipIn(sBackup)) With {.Password = "<GENERAL_ARCHIVE_PASSWORD>"}
            Dim entries = zip.Cast(Of ZipEntry).ToList()
            Dim names = entries.Select(Function(e) e.Name).ToList()
            Assert.Contains("ibdata1", names)
            Assert.Contains("tcma/location.ibd", names)
            Assert.Contains("tcma_log/report_header.ibd", names)
            Assert.Contains("image/1/a.jpg", names)
            ' Every entry must be AES-encrypted with a 128-bit key, images included.
            Assert.All(entries, Sub(e) Assert.Equal(128, e.AESKeySize))
            ' Reading the image back checks that the password decrypts it and that its content is
            ' intact.
            Using sr As New StreamReader(zip.GetInputStream(zip.GetEntry("image/1/a.jpg")))
                Assert.Equal("image of location 1", sr.ReadToEnd())
            End Using
        End Using

        ' sLastBackup must match the newest successful row in database_backup, formatted with
        ' minute precision.
        Assert.Equal(Scalar("SELECT DATE_FORMAT(MAX(dbBackup_dt), '%Y/%m/%d %H:%i') FROM database_backup WHERE dbBackup_status = 1"), setting.sLastBackup())
        Assert.Contains("Database backup: Success @", Assert.Single(mails))
        ' The archive the backup just made must pass as a recovery source.
        Assert.True(setting.bValidateRecoveryPath(ZipIn(sBackup)))
    End Sub

    <Fact>
    Public Sub OnlyABackupZipIsARecoveryPath()
        ' A plain text file is refused first.
        Dim sText As String = Path.Combine(sWork, "notes.txt")
        File.WriteAllText(sText, "x")
        Assert.False(setting.bValidateRecoveryPath(sText))
        Dim sZip As String = Path.Combine(sWork, "other.zip")
        Using fs As New FileStream(sZip, FileMode.Create)
            ' A zip with its own password and no backup content is refused as well, so a .zip
            ' extension alone is not enough to pass.
            Call New SevenZip.SevenZipCompressor().CompressFileDictionary(New Dictionary(Of String, String) From {{"notes.txt", sText}}, fs, "pw")
        End Using
        Assert.False(setting.bValidateRecoveryPath(sZip))
    End Sub

    <Fact>
    Public Sub WithoutMyIniNothingIsCopied()
        ' The server's my.ini is moved aside to make the backup fail before anything is written.
        Dim sIni As String = Path.Combine(Root(), ".run", "TCMA", "my.ini")
        File.Move(sIni, sIni & ".off")
        Try
            Assert.False(setting.bDatabaseBackup(sBackup, "tester", True))
            ' Failing on the missing file leaves no stamp folder behind.
            Assert.Empty(Directory.GetFileSystemEntries(sBackup))
        Finally
            ' Runs in Finally so the file is put back for later tests even if an assert fails.
            File.Move(sIni & ".off", sIni)
        End Try
    End Sub

    <Fact>
    Public Sub RestorePutsBackTheBackedUpRowsAndImages()
        ' The restore stops and starts a server of its own, so the other tests keep theirs.
        Using p As Process = Process.Start(New ProcessStartInfo("bash", Path.Combine(Root(), "scripts", "scratch-db.sh") & " TCMA_RESTORE 3308") With {.UseShellExecute = False})
            ' The scratch server must be up (exit code 0) before any statement runs against it.
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        ' Points TCMA_DSN at the scratch server for this test; the Finally clears it whatever the
        ' outcome.
        Environment.SetEnvironmentVariable("TCMA_DSN", "TCMA_RESTORE")
        Try
            Exec("INSERT INTO location (location_id, location_name) VALUES (1, 'Before')")
            ' The server flushes committed rows to its files within a second or two.
            Threading.Thread.Sleep(3000)
            Assert.True(setting.bDatabaseBackup(sBackup, "tester", True))
            ' Changes made after the backup: one renamed row and one new row. A correct restore
            ' must undo both.
            Exec("UPDATE location SET location_name = 'After'")
            Exec("INSERT INTO location (location_id, location_name) VALUES (2, 'New')")
            ' The folder is emptied and recreated, so the image read at the end can only have come
            ' from the restore.
            If Directory.Exists("C:") Then Directory.Delete("C:", True)
            Directory.CreateDirectory("C:")

            ' A missing archive changes nothing and leaves the server running.
            Assert.False(setting.bDatabaseRecovery(Path.Combine(sWork, "missing.zip"), "tester"))
            Assert.Equal("After,New", Scalar("SELECT GROUP_CONCAT(location_name ORDER BY location_id) FROM location"))

            ' After restoring, the name is back to "Before" and row 2 is gone, since only one name
            ' remains in the list.
            Assert.True(setting.bDatabaseRecovery(ZipIn(sBackup), "tester"))
            Assert.Equal("Before", Scalar("SELECT GROUP_CONCAT(location_name ORDER BY location_id) FROM location"))
            Assert.Equal("image of location 1", File.ReadAllText("C:/image/1/a.jpg"))
        Finally
            Environment.SetEnvironmentVariable("TCMA_DSN", Nothing)
        End Try
    End Sub
End Class
