' Stand-in for the SevenZipSharp wrapper and its native 7z.dll, which are not served for this
' platform. It holds only the members that DLL_Setting calls and hands the zip work to
' SharpZipLib: entries are written AES-encrypted with the password and read back with it.
Imports ICSharpCode.SharpZipLib.Zip

Public Enum CompressionMethod
    [Default]
End Enum

Public Enum CompressionLevel
    Fast
End Enum

Public Enum CompressionMode
    Create
End Enum

Public Enum ZipEncryptionMethod
    Aes128
End Enum

Public Enum OutArchiveFormat
    Zip
End Enum

Public Class SevenZipBase
    ''' <summary>
    ''' SharpZipLib needs no native library, so the path is not used.
    ''' </summary>
    Public Shared Sub SetLibraryPath(ByVal libraryPath As String)
    End Sub
End Class

Public Class SevenZipCompressor
    Inherits SevenZipBase

    Public Property CompressionMethod As CompressionMethod
    Public Property CompressionLevel As CompressionLevel
    Public Property CompressionMode As CompressionMode
    Public Property DirectoryStructure As Boolean
    Public Property PreserveDirectoryRoot As Boolean
    Public Property ZipEncryptionMethod As ZipEncryptionMethod
    Public Property ArchiveFormat As OutArchiveFormat

    ''' <summary>
    ''' Writes a zip to the stream with one entry per key, holding the file the key names.
    ''' </summary>
    Public Sub CompressFileDictionary(ByVal fileDictionary As Dictionary(Of String, String), ByVal archiveStream As IO.Stream, ByVal password As String)
        Using zip As New ZipOutputStream(archiveStream)
            zip.IsStreamOwner = False
            zip.SetLevel(If(CompressionLevel = CompressionLevel.Fast, 1, 5))
            zip.Password = password

            For Each entry As KeyValuePair(Of String, String) In fileDictionary
                Dim ze As New ZipEntry(ZipEntry.CleanName(entry.Key)) With {.DateTime = IO.File.GetLastWriteTime(entry.Value)}
                If ZipEncryptionMethod = ZipEncryptionMethod.Aes128 Then ze.AESKeySize = 128
                zip.PutNextEntry(ze)
                Using fs As IO.FileStream = IO.File.OpenRead(entry.Value)
                    fs.CopyTo(zip)
                End Using
                zip.CloseEntry()
            Next
        End Using
    End Sub
End Class

Public Class SevenZipExtractor
    Inherits SevenZipBase
    Implements IDisposable

    Private ReadOnly zip As ZipFile

    ''' <summary>
    ''' Opens the archive; a file that is no zip throws here.
    ''' </summary>
    Public Sub New(ByVal archiveFullName As String, ByVal password As String)
        zip = New ZipFile(archiveFullName) With {.Password = password}
    End Sub

    Public ReadOnly Property ArchiveFileNames As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return (From ze As ZipEntry In zip Where ze.IsFile Select ze.Name.Replace("/"c, IO.Path.DirectorySeparatorChar)).ToList().AsReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Writes each entry under the folder by its path, replacing a file that is there.
    ''' </summary>
    Public Sub ExtractArchive(ByVal directory As String)
        For Each ze As ZipEntry In zip
            If Not ze.IsFile Then Continue For
            Dim sTarget As String = IO.Path.Combine(directory, ze.Name.Replace("/"c, IO.Path.DirectorySeparatorChar))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sTarget))
            Using src As IO.Stream = zip.GetInputStream(ze), dst As IO.FileStream = IO.File.Create(sTarget)
                src.CopyTo(dst)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        zip.Close()
    End Sub
End Class
