Imports System.IO.Compression

Namespace SyvonixCommon

    ''' <summary>Writes files into a .zip archive. An archive that exists already is added to, not replaced.</summary>
    Public Class Zipper

        ''' <summary>
        ''' Paths to add, in order; Zip does not clear the list.
        ''' </summary>
        Private ReadOnly _files As New List(Of String)

        Public Property ZipPath As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal zipPath As String)
            Me.ZipPath = zipPath
        End Sub

        Public Sub New(ByVal zipPath As String, ByVal fileToAdd As String)
            Me.ZipPath = zipPath
            AddFile(fileToAdd)
        End Sub

        Public Sub AddFile(ByVal path As String)
            _files.Add(path)
        End Sub

        ''' <summary>Writes the added files into ZipPath; True when the archive was written.</summary>
        Public Function Zip() As Boolean
            Try
                ' ZipPath must be set first; with Nothing, ZipFile.Open throws and Zip returns
                ' False.
                Dim mode As ZipArchiveMode = If(File.Exists(ZipPath), ZipArchiveMode.Update, ZipArchiveMode.Create)
                Using archive As ZipArchive = ZipFile.Open(ZipPath, mode)
                    For Each path As String In _files
                        ' Entries go in flat under the file name; backslashes become slashes
                        ' first, so C:\tmp\a.txt gives a.txt on any platform.
                        Dim name As String = System.IO.Path.GetFileName(path.Replace("\", "/"))
                        If mode = ZipArchiveMode.Update Then
                            Dim existing As ZipArchiveEntry = archive.GetEntry(name)
                            ' A same-named entry is deleted first, so the new file replaces it
                            ' rather than sitting beside it.
                            If existing IsNot Nothing Then existing.Delete()
                        End If
                        archive.CreateEntryFromFile(path, name)
                    Next
                End Using
                Return True
            Catch ex As Exception
                ' Any error, such as a missing source file, gives False; the exception is not
                ' kept.
                Return False
            End Try
        End Function

    End Class

End Namespace
