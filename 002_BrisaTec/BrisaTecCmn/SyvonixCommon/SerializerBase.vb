Imports System.Runtime.Serialization.Formatters.Binary

Namespace SyvonixCommon

    ''' <summary>Binary files of serialisable objects.</summary>
    Public Class SerializerBase(Of T)

        Public Sub Serialize(ByVal value As T, ByVal path As String)
            ' File.Create replaces a file that already exists at path.
            Using file As IO.FileStream = IO.File.Create(path)
                Call New BinaryFormatter().Serialize(file, value)
            End Using
        End Sub

        Public Function Deserialize(ByVal path As String) As T
            Using file As IO.FileStream = IO.File.OpenRead(path)
                ' The stored object must be a T, or DirectCast throws InvalidCastException.
                Return DirectCast(New BinaryFormatter().Deserialize(file), T)
            End Using
        End Function

        ''' <summary>The base64 text of the binary form, as a table's column keeps it; "" for Nothing.</summary>
        Friend Shared Function ToText(ByVal value As T) As String
            If value Is Nothing Then Return ""
            Using stream As New IO.MemoryStream()
                Call New BinaryFormatter().Serialize(stream, value)
                ' Base64 keeps the bytes printable, so the result fits a text column.
                Return Convert.ToBase64String(stream.ToArray())
            End Using
        End Function

        Friend Shared Function FromText(ByVal text As String) As T
            ' text must be base64 from ToText; other text makes FromBase64String throw
            ' FormatException.
            Using stream As New IO.MemoryStream(Convert.FromBase64String(text))
                Return DirectCast(New BinaryFormatter().Deserialize(stream), T)
            End Using
        End Function

        ''' <summary>A deep copy.</summary>
        Friend Shared Function Copy(ByVal value As T) As T
            ' The copy shares no references with value; every object in its graph must be
            ' serializable.
            Using stream As New IO.MemoryStream()
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(stream, value)
                ' Serialize leaves the position at the end; without this rewind Deserialize would
                ' start at end of stream and throw.
                stream.Position = 0
                Return DirectCast(formatter.Deserialize(stream), T)
            End Using
        End Function

    End Class

End Namespace
