' Logging tests change the working directory, so every test stays in this one class, which xunit
' runs one test at a time.
Public Class CommonFunctionsTests
    ''' <summary>
    ''' Each call makes a new randomly named folder under the temp path, so every test gets its own
    ''' debug.txt and never reads lines another test wrote.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Builds the buffer as an ArrayList of boxed Byte values, the same form a receiving loop fills
    ''' one byte at a time and that HaveEof and ExtractXML read.
    ''' </summary>
    Private Shared Function Received(ByVal text As String) As ArrayList
        Return New ArrayList(Encoding.ASCII.GetBytes(text))
    End Function

    Private Shared Function Message(ByVal command As String) As XmlDocument
        Return CommonFunctions.AddMessageCommand(CommonFunctions.CreateBasicXML(), command)
    End Function

    ''' <summary>
    ''' Covers a plain folder path, the same path with a backslash appended, and the web-folder
    ''' flag; every case expects debug.txt directly inside the folder.
    ''' </summary>
    <Theory>
    <InlineData("", False)>
    <InlineData("\", False)>
    <InlineData("", True)>
    Public Sub Logging_AppendsLinesToDebugTxtInTheFolder(ByVal ending As String, ByVal isWebFolder As Boolean)
        Dim folder As String = NewFolder()
        CommonFunctions.Logging("first", folder & ending, isWebFolder)
        CommonFunctions.Logging("second", folder & ending, isWebFolder)
        ' Getting two lines back shows that the second call appends to the file instead of
        ' replacing it. Each entry has a prefix before a space, so only the ending is compared.
        Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "debug.txt"))
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(" first", lines(0))
        Assert.EndsWith(" second", lines(1))
    End Sub

    <Fact>
    Public Sub Logging_WithoutAnExistingFolder_WritesToTheWorkingDirectory()
        Dim folder As String = NewFolder()
        Dim before As String = Directory.GetCurrentDirectory()
        Try
            ' With the working directory set to the new folder, both a folder that does not exist
            ' and an omitted folder must log into it.
            Directory.SetCurrentDirectory(folder)
            CommonFunctions.Logging("nowhere", Path.Combine(folder, "missing"))
            CommonFunctions.Logging("default")
            Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "debug.txt"))
            Assert.EndsWith(" nowhere", lines(0))
            Assert.EndsWith(" default", lines(1))
        Finally
            ' Restoring the directory keeps the changed working directory from leaking into the
            ' tests that run after this one.
            Directory.SetCurrentDirectory(before)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a first octet of 0, an octet above 255, leading zeros, the wrong number of parts and
    ''' the empty string.
    ''' </summary>
    <Theory>
    <InlineData("1.0.0.0", True)>
    <InlineData("255.255.255.255", True)>
    <InlineData("0.1.2.3", False)>
    <InlineData("1.2.3.256", False)>
    <InlineData("01.2.3.4", False)>
    <InlineData("1.2.3", False)>
    <InlineData("1.2.3.4.5", False)>
    <InlineData("", False)>
    Public Sub IsValidIPAddress_AcceptsOnlyDottedIPv4(ByVal value As String, ByVal expected As Boolean)
        Assert.Equal(expected, CommonFunctions.IsValidIPAddress(value))
    End Sub

    <Fact>
    Public Sub CreateBasicXML_StartsAVersionedMessage()
        Assert.Equal("<DASCA><Version>1.0</Version></DASCA>", CommonFunctions.CreateBasicXML().OuterXml)
    End Sub

    <Fact>
    Public Sub AddXMLValue_CreatesMissingElementsAndReplacesValues()
        ' Starting from Nothing makes AddXMLValue build a new document. Its path names the root
        ' DASCA, and writing to an existing path replaces the text while B keeps its place before
        ' C.
        Dim data As XmlDocument = CommonFunctions.AddXMLValue(Nothing, {"DASCA", "A", "B"}, "x")
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "A", "C"}, "y")
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "A", "B"}, "z")
        Assert.Equal("<DASCA><A><B>z</B><C>y</C></A></DASCA>", data.OuterXml)
    End Sub

    <Fact>
    Public Sub AddXMLValue_StoresMarkupAndAppendsChannels()
        ' A fourth argument of True stores the value as child markup, while False escapes it as
        ' text. A fifth argument of True wraps each value in a new Channel element appended under
        ' L, instead of replacing L's content.
        Dim data As XmlDocument = CommonFunctions.AddXMLValue(Nothing, {"DASCA", "M"}, "<N>1</N>", True)
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "T"}, "<N>", False)
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "L"}, "a", False, True)
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "L"}, "<N>b</N>", True, True)
        Assert.Equal("<DASCA><M><N>1</N></M><T>&lt;N&gt;</T><L><Channel>a</Channel><Channel><N>b</N></Channel></L></DASCA>",
                     data.OuterXml)
    End Sub

    <Fact>
    Public Sub AddMessageFunctions_SetCommandResultAndReason()
        Dim data As XmlDocument = Message("Start")
        data = CommonFunctions.AddMessageResult(data, "OK")
        data = CommonFunctions.AddMessageReason(data, "why")
        Assert.Equal("<DASCA><Version>1.0</Version><Command>Start</Command><Result>OK</Result><Reason>why</Reason></DASCA>",
                     data.OuterXml)
        ' The exception text goes into Reason and overwrites the earlier "why".
        data = CommonFunctions.AddMessageException(data, "failed")
        Assert.Equal("failed", CommonFunctions.ReadXMLValue(data, {"Reason"}))
    End Sub

    <Fact>
    Public Sub ReadXMLValue_ReadsTextBelowTheRoot()
        ' ReadXMLValue paths start below the root, while AddXMLValue paths include DASCA.
        Dim data As XmlDocument = CommonFunctions.AddXMLValue(Message("Stop"), {"DASCA", "Channels", "Name"}, "one")
        data = CommonFunctions.AddXMLValue(data, {"DASCA", "Channels", "Rate"}, "9")
        Assert.Equal("Stop", CommonFunctions.ReadXMLValue(data, {"Command"}))
        Assert.Equal("9", CommonFunctions.ReadXMLValue(data, {"Channels", "Rate"}))
        ' A missing element gives Nothing, and so does a Nothing document.
        Assert.Null(CommonFunctions.ReadXMLValue(data, {"Result"}))
        Assert.Null(CommonFunctions.ReadXMLValue(Nothing, {"Command"}))
    End Sub

    <Fact>
    Public Sub GenerateNetworkBytes_AppendsTheEndMarkerToTheAsciiMessage()
        Dim data As XmlDocument = Message("Go")
        Dim bytes() As Byte = CommonFunctions.GenerateNetworkBytes(data)
        ' The marker follows the ASCII OuterXml directly, with no separator.
        Assert.Equal(data.OuterXml & "<DASCA_EOF>", Encoding.ASCII.GetString(bytes))
        Assert.Null(CommonFunctions.GenerateNetworkBytes(Nothing))
    End Sub

    <Fact>
    Public Sub HaveEof_IsTrueOnlyForABufferEndingInTheMarker()
        ' The marker counts only at the very end of the buffer. A marker with text after it, a
        ' partial marker or a Nothing buffer gives False rather than an error.
        Assert.True(CommonFunctions.HaveEof(Received("<a/><DASCA_EOF>")))
        Assert.True(CommonFunctions.HaveEof(Received("<DASCA_EOF>")))
        Assert.False(CommonFunctions.HaveEof(Received("<DASCA_EOF><a/>")))
        Assert.False(CommonFunctions.HaveEof(Received("DASCA_EOF>")))
        Assert.False(CommonFunctions.HaveEof(Nothing))
    End Sub

    <Fact>
    Public Sub ExtractXML_ReturnsTheMessageSentInPieces()
        Dim bytes() As Byte = CommonFunctions.GenerateNetworkBytes(Message("Measure"))
        Dim buffer As New ArrayList
        ' HaveEof is checked before each byte is added, so no shorter part of the stream is taken
        ' as complete. It turns True only when the marker's last byte arrives.
        For Each b As Byte In bytes
            Assert.False(CommonFunctions.HaveEof(buffer))
            buffer.Add(b)
        Next
        Assert.Equal("Measure", CommonFunctions.ReadXMLValue(CommonFunctions.ExtractXML(buffer), {"Command"}))
    End Sub

    ''' <summary>
    ''' The third case has the marker, but the text before it is unclosed XML, so the result is
    ''' Nothing and no exception is raised.
    ''' </summary>
    <Theory>
    <InlineData("<a/>")>
    <InlineData("DASCA_EOF>")>
    <InlineData("<a><DASCA_EOF>")>
    Public Sub ExtractXML_WithoutTheMarkerOrValidXml_ReturnsNothing(ByVal text As String)
        Assert.Null(CommonFunctions.ExtractXML(Received(text)))
    End Sub

    <Fact>
    Public Sub ExtractXML_WithNothing_ReturnsNothing()
        Assert.Null(CommonFunctions.ExtractXML(Nothing))
    End Sub
End Class
