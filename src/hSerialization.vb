Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Class hSerialization

  ''' <summary>
  '''  Loads Object From XML
  ''' </summary>
  Public Shared Sub XMLToObject(XML() As Byte, ByRef [Object] As Object, ByRef Status As String)

    Try
      Dim XMLSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
      Using MemoryStream As New IO.MemoryStream(XML)
        [Object] = XMLSerializer.Deserialize(MemoryStream)
      End Using
      Status = StatusEnum.OK.ToString
    Catch ex As Exception
      [Object] = Nothing
      Status = ex.Message
    End Try

  End Sub

  ''' <summary>
  '''  Serializes Object To XML
  ''' </summary>
  Public Shared Sub ObjectToXML(ByRef XML() As Byte, [Object] As Object, ByRef Status As String)

    Try
      Dim XMLSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
      Using MemoryStream As New IO.MemoryStream(1024)
        XMLSerializer.Serialize(MemoryStream, [Object])
        XML = MemoryStream.ToArray
      End Using
      Status = StatusEnum.OK.ToString
    Catch ex As Exception
      XML = Nothing
      Status = ex.Message
    End Try

  End Sub

  ''' <summary>
  '''   Saves Object to XML File
  ''' </summary>
  Public Shared Sub ObjectToXMLFile(ByRef [Object] As Object, PathName As String)

    Dim XMLSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
    Using fs As New FileStream(PathName, FileMode.Create, FileAccess.ReadWrite)
      XMLSerializer.Serialize(fs, [Object])
    End Using

  End Sub

  ''' <summary>
  '''   Restores Object from XML File
  ''' </summary>
  Public Shared Sub ObjectFromXMLFile(ByRef [Object] As Object, PathName As String)

    Dim XMLSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
    Using fs As New FileStream(PathName, FileMode.Open, FileAccess.Read)
      [Object] = XMLSerializer.Deserialize(fs)
    End Using

  End Sub

  ''' <summary>
  '''   Saves Object to Binary File
  ''' </summary>
  Public Shared Sub ObjectToBINFile(ByRef [Object] As Object, PathName As String)

    Dim BinaryFormatter As New BinaryFormatter
    Using fs As New FileStream(PathName, FileMode.Create, FileAccess.ReadWrite)
      BinaryFormatter.Serialize(fs, [Object])
    End Using

  End Sub

  ''' <summary>
  '''   Restores Object from Binary File
  ''' </summary>
  Public Shared Sub ObjectFromBINFile(ByRef [Object] As Object, PathName As String)

    Dim BinaryFormatter As New BinaryFormatter
    Using fs As New FileStream(PathName, FileMode.Open, FileAccess.Read)
      [Object] = BinaryFormatter.Deserialize(fs)
    End Using

  End Sub

  ''' <summary>
  '''   Serializes object to XML, compress XML, encodes with Base64, returns string
  ''' </summary>
  Public Shared Function ObjectToBase64XML([Object] As Object) As String

    Using MemoryStream As New IO.MemoryStream
      Dim XMLSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
      XMLSerializer.Serialize(MemoryStream, [Object])
      Return System.Convert.ToBase64String(Zip(MemoryStream.ToArray, True), System.Base64FormattingOptions.None)
    End Using

  End Function

  ''' <summary>
  '''   Decodes string from Base64, decompresses the decoded bytes, deserializes XML to object
  ''' </summary>
  Public Shared Sub Base64ToObjectXML(Text As String, ByRef [Object] As Object)

    Text = Text.Trim(Chr(34)) ' trim if string was serialized as xml string from some property GUI grid!
    Dim XMLRawBytes() As Byte = Zip(System.Convert.FromBase64String(Text), False)
    Using MemoryStream As New IO.MemoryStream(XMLRawBytes.Length)
      MemoryStream.Write(XMLRawBytes, 0, XMLRawBytes.Length)
      MemoryStream.Position = 0 ' reset in case
      Dim XmlSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
      [Object] = XmlSerializer.Deserialize(MemoryStream)
    End Using

  End Sub

  ''' <summary>
  '''   Serializes object to Binary, compress Binary, encodes with Base64, returns string
  ''' </summary>
  Public Shared Function ObjectToBase64Bin([Object] As Object) As String

    Using MemoryStream As New IO.MemoryStream
      Dim BinaryFormatter As New BinaryFormatter
      BinaryFormatter.Serialize(MemoryStream, [Object])
      Return System.Convert.ToBase64String(Zip(MemoryStream.ToArray, True), System.Base64FormattingOptions.None)
    End Using

  End Function

  ''' <summary>
  '''   Decodes string from Base64, decompresses the decoded bytes, deserializes Binary to object
  ''' </summary>
  Public Shared Sub Base64ToObjectBin(Text As String, ByRef [Object] As Object)

    Text = Text.Trim(Chr(34))
    Dim BinaryRawBytes() As Byte = Zip(System.Convert.FromBase64String(Text), False)
    Using MemoryStream As New IO.MemoryStream(BinaryRawBytes.Length)
      MemoryStream.Write(BinaryRawBytes, 0, BinaryRawBytes.Length)
      MemoryStream.Position = 0 ' reset in case
      Dim BinaryFormatter As New BinaryFormatter
      [Object] = BinaryFormatter.Deserialize(MemoryStream)
    End Using

  End Sub

  ''' <summary>
  '''   compresses input with gzip if Compress is True, otherwise decompresses gzip input, returns output
  ''' </summary>
  Public Shared Function Zip(Input() As Byte, Compress As Boolean) As Byte()

    Using MemoryStreamInput As New MemoryStream(Input)
      Using MemoryStreamOutput As New MemoryStream(Input.Length)

        If Compress Then
          Using GZipStream As New GZipStream(MemoryStreamOutput, CompressionLevel.Optimal, True)
            MemoryStreamInput.CopyTo(GZipStream)
          End Using
          Return MemoryStreamOutput.ToArray
        Else
          Using GZipStream As New GZipStream(MemoryStreamInput, CompressionMode.Decompress, True)
            GZipStream.CopyTo(MemoryStreamOutput)
          End Using
          Return MemoryStreamOutput.ToArray
        End If

      End Using
    End Using

  End Function

  ''' <summary>
  ''' Serializes Object To XML String With UTF8 Encoding
  ''' </summary>
  Public Shared Function ObjectToXMLString([Object] As Object) As String
    ' UTF8-Header: "<?xml version="1.0" encoding="utf-8"?>"
    Dim XmlSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
    Using MemoryStream As New IO.MemoryStream(1024)
      XmlSerializer.Serialize(MemoryStream, [Object])
      MemoryStream.Position = 0
      Using StreamReader As New IO.StreamReader(MemoryStream, System.Text.Encoding.UTF8)
        Return StreamReader.ReadToEnd
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Deserializes Object From XML Text
  ''' </summary>
  Public Shared Sub ObjectFromXMLString(ByRef [Object] As Object, [String] As String)
    Dim XmlSerializer As New System.Xml.Serialization.XmlSerializer([Object].GetType)
    Using StringReader As New IO.StringReader([String])
      [Object] = XmlSerializer.Deserialize(StringReader)
    End Using

  End Sub


  ''' <summary>
  ''' Serializes Input to XML, Deserializes to Output
  ''' </summary>
  Public Shared Function DeepCopy(Input As Object) As Object
    Using MemoryStream As New IO.MemoryStream
      Dim XmlSerializer As New System.Xml.Serialization.XmlSerializer(Input.GetType)
      XmlSerializer.Serialize(MemoryStream, Input)
      MemoryStream.Position = 0
      Return XmlSerializer.Deserialize(MemoryStream)
    End Using
  End Function

  ''' <summary>
  ''' Serializes Input to Binary, Deserializes to Output
  ''' </summary>
  Public Shared Function DeepCopyBinary(Input As Object) As Object
    Using MemoryStream As New IO.MemoryStream
      Dim BinaryFormatter As New BinaryFormatter
      BinaryFormatter.Serialize(MemoryStream, Input)
      MemoryStream.Position = 0 ' reset to 0 to beginning of stream.
      Return BinaryFormatter.Deserialize(MemoryStream)
    End Using
  End Function

  ''' <summary>
  '''   Checks the Serialized Length and serialized Byte Per Byte
  ''' </summary>
  Public Shared Function CompareBinary(First As Object, Second As Object) As Boolean

    Using MemoryStreamFirst As New IO.MemoryStream()
      Using MemoryStreamSecond As New IO.MemoryStream()

        Dim BinaryFormatter As New BinaryFormatter
        BinaryFormatter.Serialize(MemoryStreamFirst, First)
        BinaryFormatter.Serialize(MemoryStreamSecond, Second)

        ' check stream lenght first
        If MemoryStreamFirst.Position <> MemoryStreamSecond.Position Then Return False

        MemoryStreamFirst.Position = 0
        MemoryStreamSecond.Position = 0

        Dim ByteFirst As Integer
        Dim ByteSecond As Integer

        While True
          ByteFirst = MemoryStreamFirst.ReadByte
          If ByteFirst < 0 Then Exit While
          ByteSecond = MemoryStreamSecond.ReadByte
          If ByteSecond < 0 Then Exit While
          If ByteFirst <> ByteSecond Then Return False
        End While

      End Using
    End Using

    Return True

  End Function

  ''' <summary>
  ''' Checks the Serialized Length and serialized Byte Per Byte
  ''' </summary>
  Public Shared Function CompareXML(First As Object, Second As Object) As Boolean

    Using memoryStreamFirst As New IO.MemoryStream()
      Using memoryStreamSecond As New IO.MemoryStream()

        Dim XmlSerializerFirst As New XmlSerializer(First.GetType)
        Dim XmlSerializerSecond As New XmlSerializer(Second.GetType)

        XmlSerializerFirst.Serialize(memoryStreamFirst, First)
        XmlSerializerSecond.Serialize(memoryStreamSecond, Second)

        ' check stream lenght first
        If memoryStreamFirst.Position <> memoryStreamSecond.Position Then Return False

        memoryStreamFirst.Position = 0
        memoryStreamSecond.Position = 0

        Dim ByteFirst As Integer
        Dim ByteSecond As Integer

        While True
          ByteFirst = memoryStreamFirst.ReadByte
          If ByteFirst < 0 Then Exit While
          ByteSecond = memoryStreamSecond.ReadByte
          If ByteSecond < 0 Then Exit While
          If ByteFirst <> ByteSecond Then Return False
        End While

      End Using
    End Using

    Return True

  End Function

  ''' <summary>
  ''' Makes XML Tag Name Valid For XML Reader/Writer, Replaces Invalid Characters With CharReplaced.
  ''' </summary>
  Public Shared Function MakeValidXMLTagName(Input As String) As String

    If Input.Length = 0 Then Return String.Empty

    Dim StringBuilder As New StringBuilder(64)

    If XmlConvert.IsStartNCNameChar(Input.Chars(0)) = True Then
      StringBuilder.Append(Input.Chars(0))
    Else
      StringBuilder.Append("CharReplaced")
    End If

    Dim Index As Integer

    For Index = 1 To Input.Length - 1
      If XmlConvert.IsNCNameChar(Input.Chars(Index)) = True Then
        StringBuilder.Append(Input.Chars(Index))
      Else
        StringBuilder.Append("CharReplaced")
      End If
    Next

    Return StringBuilder.ToString

  End Function

  ''' <summary>
  ''' Rewrites XML Indented, Keeps Only Elements, Text And CDATA, Skips Empty Elements, Input Has To Be Valid XML With Only One Root Element
  ''' </summary>
  Public Shared Function CleanUpXML(Input As String) As String

    Dim StringBuilder As New StringBuilder(Input.Length * 2)

    Using XmlWriter As XmlWriter = XmlWriter.Create(StringBuilder, GetXMLSettings(True))
      Using StringReader As New StringReader(Input)
        Using XmlReader As XmlReader = XmlReader.Create(StringReader)

          Dim RootName As String = "NoDocName"

          While XmlReader.Read

            If XmlReader.NodeType = XmlNodeType.Element Then
              RootName = XmlReader.Name
              XmlWriter.WriteStartElement(RootName)
              Exit While
            End If

          End While

          While XmlReader.Read

            If XmlReader.NodeType = XmlNodeType.EndElement Then
              If XmlReader.Name = RootName AndAlso XmlReader.Depth = 0 Then
                XmlWriter.WriteEndElement()
                Exit While
              End If
            End If

            If XmlReader.IsEmptyElement = True Then Continue While ' added to fix missing value on empty items,(compared to objects before editing)

            If XmlReader.NodeType = XmlNodeType.Element Then
              XmlWriter.WriteStartElement(XmlReader.Name)
            ElseIf XmlReader.NodeType = XmlNodeType.Text Then
              XmlWriter.WriteValue(XmlReader.Value)
            ElseIf XmlReader.NodeType = XmlNodeType.CDATA Then
              XmlWriter.WriteCData(XmlReader.Value)
            ElseIf XmlReader.NodeType = XmlNodeType.EndElement Then
              XmlWriter.WriteEndElement()
            End If
          End While
        End Using
      End Using
      XmlWriter.Flush()
    End Using

    Return StringBuilder.ToString

  End Function

  Public Shared Function GetXMLSettings(HumanReadable As Boolean) As XmlWriterSettings
    Return New XmlWriterSettings With {
        .CloseOutput = True,
        .ConformanceLevel = ConformanceLevel.Auto,
        .Encoding = Encoding.UTF8,
        .Indent = HumanReadable,
        .NewLineChars = vbCrLf,
        .NewLineHandling = NewLineHandling.Replace,
        .NewLineOnAttributes = HumanReadable,
        .OmitXmlDeclaration = False
    }
  End Function

  Public Enum StatusEnum
    OK
    NotOK
    Unknown
  End Enum


End Class
