Imports System.Text

Public Class SerializationTests

    ''' <summary>
    ''' Serializable so the binary helpers accept it. Values stays Nothing unless set.
    ''' </summary>
    <Serializable>
    Public Class Data
        Public Name As String = "n"
        Public Values As List(Of Integer)
    End Class

    <Fact>
    Public Sub XMLAndBinaryRoundTrips()
        ' Non-ASCII letters and the XML specials & < > check that escaping survives the round
        ' trip.
        Dim Source As New Data With {.Name = "Ünïcode & <tags>", .Values = New List(Of Integer) From {1, 2}}
        Dim Bytes() As Byte = Nothing, Status As String = Nothing
        ' Bytes and Status are ByRef outputs, and Status reads "OK" on success.
        hSerialization.ObjectToXML(Bytes, Source, Status)
        Assert.Equal("OK", Status)
        Dim Result As Object = New Data
        hSerialization.XMLToObject(Bytes, Result, Status)
        Assert.Equal(Source.Name, Result.Name)
        ' Malformed XML sets the target to Nothing and Status to something other than "OK".
        hSerialization.XMLToObject(Encoding.UTF8.GetBytes("<nope"), Result, Status)
        Assert.Null(Result)
        Assert.NotEqual("OK", Status)

        Dim Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        ' The file helpers take the object ByRef As Object, hence the Object variables.
        Dim XMLFile As Object = Source, BinFile As Object = Source
        hSerialization.ObjectToXMLFile(XMLFile, Path.Combine(Folder, "a.xml"))
        hSerialization.ObjectToBINFile(BinFile, Path.Combine(Folder, "a.bin"))
        ' The XML target gets a fresh Data instance, while the binary target starts as Nothing, so
        ' the binary reader must produce the object itself.
        XMLFile = New Data : BinFile = Nothing
        hSerialization.ObjectFromXMLFile(XMLFile, Path.Combine(Folder, "a.xml"))
        hSerialization.ObjectFromBINFile(BinFile, Path.Combine(Folder, "a.bin"))
        Assert.True(hSerialization.CompareXML(Source, XMLFile))
        Assert.True(hSerialization.CompareBinary(Source, BinFile))

        Dim FromString As Object = New Data
        hSerialization.ObjectFromXMLString(FromString, hSerialization.ObjectToXMLString(Source))
        Assert.Equal({1, 2}, FromString.Values)
        Dim FromBase64 As Object = New Data
        ' The Base64 text is wrapped in double quotes, which the decoder is expected to accept.
        hSerialization.Base64ToObjectXML("""" & hSerialization.ObjectToBase64XML(Source) & """", FromBase64)
        Assert.Equal(Source.Name, FromBase64.Name)
        Dim FromBase64Bin As Object = Nothing
        hSerialization.Base64ToObjectBin(hSerialization.ObjectToBase64Bin(Source), FromBase64Bin)
        Assert.Equal(Source.Name, FromBase64Bin.Name)
    End Sub

    <Fact>
    Public Sub CopiesAndComparesAreDeep()
        Dim Source As New Data With {.Values = New List(Of Integer) From {1, 2}}
        ' NotSame shows the list was copied rather than shared.
        Dim XMLCopy As Data = hSerialization.DeepCopy(Source)
        Dim BinCopy As Data = hSerialization.DeepCopyBinary(Source)
        Assert.NotSame(Source.Values, XMLCopy.Values)
        Assert.True(hSerialization.CompareXML(Source, XMLCopy))
        ' Changing the binary copy leaves the source at 2 items, and CompareBinary notices the
        ' difference.
        BinCopy.Values.Add(3)
        Assert.Equal(2, Source.Values.Count)
        Assert.False(hSerialization.CompareBinary(Source, BinCopy))
        XMLCopy.Name = "m"
        Assert.False(hSerialization.CompareXML(Source, XMLCopy))
    End Sub

    <Fact>
    Public Sub ZipRoundTripShrinksRepeats()
        Dim Input = Encoding.ASCII.GetBytes(New String("a"c, 10000))
        ' True compresses and False decompresses. Ten thousand identical bytes must pack below
        ' 200.
        Dim Packed = hSerialization.Zip(Input, True)
        Assert.True(Packed.Length < 200)
        Assert.Equal(Input, hSerialization.Zip(Packed, False))
    End Sub

    <Fact>
    Public Sub XMLHelpers()
        ' Each invalid character becomes "CharReplaced". The leading digit and the space turn "1a
        ' b" into CharReplaced + a + CharReplaced + b.
        Assert.Equal("CharReplacedaCharReplacedb", hSerialization.MakeValidXMLTagName("1a b"))
        Assert.Equal(String.Empty, hSerialization.MakeValidXMLTagName(""))
        ' The cleanup is expected to drop the attribute, the empty element and the comment, keep
        ' CDATA, and indent by two spaces with CRLF. Substring skips anything before the root.
        Dim Clean = hSerialization.CleanUpXML("<?xml version=""1.0""?><r a=""1""><e/><f>t</f><!-- c --><g><![CDATA[x]]></g></r>")
        Assert.Equal("<r>" & vbCrLf & "  <f>t</f>" & vbCrLf & "  <g><![CDATA[x]]></g>" & vbCrLf & "</r>", Clean.Substring(Clean.IndexOf("<r>")))
        ' False turns indenting off, yet lines still break with CRLF.
        Dim Settings = hSerialization.GetXMLSettings(False)
        Assert.False(Settings.Indent)
        Assert.Equal(vbCrLf, Settings.NewLineChars)
    End Sub

End Class
