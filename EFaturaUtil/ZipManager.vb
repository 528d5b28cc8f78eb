' Packs a byte array into a single-entry ZIP in memory. It also reads back the first entry of a
' ZIP, either as an XmlDocument together with that entry's name or as raw bytes. ZipXml is Shared,
' while the two readers need an instance.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Friend Class ZipManager
  Public Shared Function ZipXml(data As Byte(), fileName As String) As Byte()
    Dim zippedBytes As Byte()

    Using zippedStream = New MemoryStream()
      ' leaveOpen is True, so zippedStream survives disposal of the archive. That disposal writes
      ' the ZIP's central directory, which must happen before ToArray is called.
      Using archive = New ZipArchive(zippedStream, ZipArchiveMode.Create, True)
        Dim zipEntry = archive.CreateEntry(fileName)

        Using originalStream = New MemoryStream(data)
          Using zipEntryStream = zipEntry.Open()
            originalStream.CopyTo(zipEntryStream)
          End Using
        End Using
      End Using

      zippedBytes = zippedStream.ToArray()
    End Using

    Return zippedBytes
  End Function

  Public Function Unzip(zippedBuffer As Byte(), ByRef fileName As String) As XmlDocument
    ' Set first, so fileName stays empty when there is no entry or when reading fails before the
    ' name is known.
    fileName = ""

    Try

      Using zippedStream As New MemoryStream(zippedBuffer)
        Using archive As New ZipArchive(zippedStream, ZipArchiveMode.Read)
          ' Only the first entry is read; any further entries are ignored.
          Dim zipEntry = archive.Entries.FirstOrDefault()

          If zipEntry Is Nothing Then
            Return Nothing
          End If

          fileName = zipEntry.FullName

          Using unzippedEntryStream As Stream = zipEntry.Open()
            ' PreserveWhitespace keeps the XML text unchanged, and a Nothing resolver stops
            ' external DTDs and entities from being fetched during Load.
            Dim doc As New XmlDocument() With {
                    .PreserveWhitespace = True,
                    .XmlResolver = Nothing
                }
            doc.Load(unzippedEntryStream)

            Return doc
          End Using
        End Using
      End Using
    Catch ex As Exception
      ' Any failure, including a malformed ZIP or malformed XML, reaches the caller as a plain
      ' Exception that carries only the original message.
      Throw New Exception(ex.Message)
    End Try
  End Function

  Public Function UnzipToByteArray(zippedBuffer As Byte()) As Byte()
    Try

      Using zippedStream As New MemoryStream(zippedBuffer)
        Using archive As New ZipArchive(zippedStream, ZipArchiveMode.Read)
          Dim zipEntry = archive.Entries.FirstOrDefault()

          If zipEntry IsNot Nothing Then
            Using unzippedEntryStream = zipEntry.Open()
              Using ms As New MemoryStream()
                unzippedEntryStream.CopyTo(ms)
                Return ms.ToArray()
              End Using
            End Using
          Else
            ' An archive with no entries yields Nothing rather than an empty array.
            Return Nothing
          End If

        End Using
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

End Class
