' Builds, frames and parses XML messages rooted at a DASCA element, and also provides a debug-file
' logger and an IPv4 check. Outgoing messages start from CreateBasicXML, are filled by the
' AddMessage helpers through AddXMLValue (which creates missing elements via AddXMLNode), and are
' turned into ASCII bytes with eofString appended by GenerateNetworkBytes. Incoming bytes collect
' in an ArrayList: HaveEof tests whether the tail equals eofString, and ExtractXML strips it and
' parses the rest with DeserializeBytesToXML. All three framing methods read the shared eofString,
' so sender and receiver must see the same value.
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class CommonFunctions
    ''' <summary>
    ''' Shared and writable, so assigning it changes the marker for every framing method at once.
    ''' Its 11 ASCII characters encode to exactly 11 bytes, which is how many trailing bytes HaveEof
    ''' and ExtractXML compare.
    ''' </summary>
    Public Shared eofString As String = "<DASCA_EOF>"

    ''' <summary>
    ''' Appends one line, prefixed with the current date and time, to debug.txt in currentFolder, or
    ''' in the working directory when that folder does not exist or is empty. Every exception is
    ''' swallowed, so a failed write never reaches the caller.
    ''' </summary>
    Public Shared Sub Logging(ByVal data As String, Optional ByVal currentFolder As String = "",
                              Optional ByVal isWebFolder As Boolean = False)
        Try
            Dim w As System.IO.StreamWriter
            Dim logLine As String = Now & " " & data
            Dim currentLogFolder As String
            currentLogFolder = ""
            If currentFolder.Length = 0 Then
            Else
                currentLogFolder = currentFolder
            End If

            If System.IO.Directory.Exists(currentFolder) Then
                ' Web folders are joined with "/"; other folders use "\" and avoid a doubled
                ' separator when one is already present.
                If isWebFolder Then
                    w = System.IO.File.AppendText(currentFolder & "/" & "debug.txt")
                Else
                    If currentFolder.EndsWith("\") Then
                        w = System.IO.File.AppendText(currentFolder & "debug.txt")
                    Else
                        w = System.IO.File.AppendText(currentFolder & "\" & "debug.txt")
                    End If
                End If
            Else
                w = System.IO.File.AppendText("debug.txt")
            End If
            w.Write(logLine)
            w.WriteLine()
            w.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IsValidIPAddress(value As String) As Boolean
        Try
            Dim pattern As String =
                "^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$"
            Dim check As New System.Text.RegularExpressions.Regex(pattern)
            Dim result As Boolean = False
            ' VB string equality treats Nothing as "", so a Nothing argument also returns False
            ' without running the regex.
            If value = "" Then
                result = False
            Else
                result = check.IsMatch(value, 0)
            End If
            Return result
        Catch ex As Exception
            ' The function has no Return after logging, so an exception yields the Boolean
            ' default, False.
            Logging(ex.Message)
            Logging(ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Produces &lt;DASCA&gt;&lt;Version&gt;1.0&lt;/Version&gt;&lt;/DASCA&gt;, or an empty document
    ''' if building it fails.
    ''' </summary>
    Public Shared Function CreateBasicXML() As XmlDocument
        Dim data As New XmlDocument
        Try
            Dim subTrees As String() = New String() {"DASCA", "Version"}
            data = AddXMLValue(data, subTrees, "1.0")
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function
    ''' <summary>
    ''' Sets the value at the element path subTrees, creating missing elements, and returns the
    ''' document, or a new one if data was Nothing. With isXMLVal the value is parsed as markup,
    ''' otherwise it is stored as escaped text. With isAppendValue a new Channel child holding the
    ''' value is added instead of replacing the content, so repeated calls accumulate Channel
    ''' siblings.
    ''' </summary>
    Public Shared Function AddXMLValue(ByVal data As XmlDocument, ByVal subTrees() As String,
                                       ByVal value As String, Optional ByVal isXMLVal As Boolean = False,
                                       Optional ByVal isAppendValue As Boolean = False) As XmlDocument
        Try
            If data Is Nothing Then
                data = New XmlDocument
            End If
            Dim parentNode As XmlNode = Nothing
            Dim currentNode As XmlNode = Nothing
            ' Walks the path from the document down, creating each missing element under the last
            ' one found. parentNode tracks that parent.
            For Each nodeName As String In subTrees
                ' The first name is looked up from the document, so it matches only the root
                ' element. Names are passed to SelectSingleNode and are therefore read as XPath
                ' steps.
                If currentNode Is Nothing Then
                    currentNode = data.SelectSingleNode(nodeName)
                Else
                    parentNode = currentNode
                    currentNode = currentNode.SelectSingleNode(nodeName)
                End If


                If currentNode Is Nothing Then
                    If parentNode Is Nothing Then
                        ' With no parent yet, the new element is appended to the document itself
                        ' and becomes the root.
                        currentNode = AddXMLNode(data, currentNode, nodeName, data)
                    Else
                        currentNode = AddXMLNode(data, currentNode, nodeName, parentNode)
                    End If
                End If
            Next
            If isXMLVal Then

                If isAppendValue Then
                    Dim appendnode As XmlNode = data.CreateNode(XmlNodeType.Element, "Channel", "")
                    appendnode.InnerXml = value
                    currentNode.AppendChild(appendnode)
                Else
                    ' InnerXml throws on a malformed fragment. The catch then returns the document
                    ' with the path elements created but no value set.
                    currentNode.InnerXml = value
                End If

            Else
                If isAppendValue Then
                    Dim appendnode As XmlNode = data.CreateNode(XmlNodeType.Element, "Channel", "")
                    appendnode.InnerText = value
                    currentNode.AppendChild(appendnode)
                Else
                    currentNode.InnerText = value
                End If

            End If
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Creates a namespace-less element owned by data and returns it after appending it to
    ''' nodeToAppendTo. The incoming tempnode value is overwritten before use. On failure it returns
    ''' either the caller's node (if creation threw) or the created but unattached element (if
    ''' appending threw).
    ''' </summary>
    Public Shared Function AddXMLNode(ByRef data As XmlDocument, ByVal tempnode As XmlNode, ByVal nodename As String, ByVal nodeToAppendTo As XmlNode) As XmlNode
        Try

            tempnode = data.CreateNode(XmlNodeType.Element, nodename, "")
            tempnode = nodeToAppendTo.AppendChild(tempnode)
            Return tempnode
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return tempnode
        End Try
    End Function

    ''' <summary>
    ''' Walks down from the root element, consuming one name per step. Names are compared only when
    ''' a node has several children. A single child is followed whatever its name, and a node with
    ''' no children stays put. For example, on
    ''' &lt;DASCA&gt;&lt;Version/&gt;&lt;Command&gt;x&lt;/Command&gt;&lt;/DASCA&gt; the path
    ''' {"Command"} returns "x", while {"DASCA","Command"} returns Nothing because no child of DASCA
    ''' is named DASCA.
    ''' </summary>
    Public Shared Function ReadXMLValue(ByVal data As XmlDocument, ByVal subTrees() As String) As Object
        Try
            Dim currentNode As XmlNode
            currentNode = data.DocumentElement
            For Each nodeName As String In subTrees
                If currentNode.HasChildNodes Then
                    Dim childnodes As XmlNodeList = currentNode.ChildNodes
                    If childnodes.Count > 1 Then
                        currentNode = Nothing
                        For Each child As XmlNode In childnodes
                            If child.LocalName = nodeName Then
                                currentNode = child
                                Exit For
                            End If
                        Next
                        If currentNode Is Nothing Then Return Nothing
                    Else
                        ' A lone child may be a text node, so a path can end on the text itself
                        ' and still return its value.
                        currentNode = currentNode.FirstChild
                    End If
                End If
            Next
            ' Returns the text of the last node reached, or Nothing if no child of several has the next
            ' name or any step throws.
            Return currentNode.InnerText
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the text of DASCA/Command, creating the elements if absent.
    ''' </summary>
    Public Shared Function AddMessageCommand(ByVal data As XmlDocument, ByVal value As String) As XmlDocument
        Try
            Dim subTrees As String() = New String() {"DASCA", "Command"}
            data = AddXMLValue(data, subTrees, value)
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Replaces the text of DASCA/Result, creating the elements if absent.
    ''' </summary>
    Public Shared Function AddMessageResult(ByVal data As XmlDocument, ByVal value As String) As XmlDocument
        Try
            Dim subTrees As String() = New String() {"DASCA", "Result"}
            data = AddXMLValue(data, subTrees, value)
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function
    ''' <summary>
    ''' Replaces the text of DASCA/Reason, creating the elements if absent.
    ''' </summary>
    Public Shared Function AddMessageReason(ByVal data As XmlDocument, ByVal value As String) As XmlDocument
        Try
            Dim subTrees As String() = New String() {"DASCA", "Reason"}
            data = AddXMLValue(data, subTrees, value)
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Writes the same DASCA/Reason element as AddMessageReason, so whichever of the two runs later
    ''' determines the stored value.
    ''' </summary>
    Public Shared Function AddMessageException(ByVal data As XmlDocument, ByVal value As String) As XmlDocument
        Try
            Dim subTrees As String() = New String() {"DASCA", "Reason"}
            data = AddXMLValue(data, subTrees, value)
            Return data
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Debug.WriteLine(ex.StackTrace)
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the received buffer ends with eofString. For example, 15 items ending in the
    ''' 11 marker bytes give True, and 10 items give False without any comparison.
    ''' ToArray(GetType(Byte)) throws if any compared item is not a boxed Byte, and that exception
    ''' is rethrown to the caller.
    ''' </summary>
    Public Shared Function HaveEof(ByVal data As ArrayList) As Boolean
        Try
            If Not (data Is Nothing) Then
                If data.Count >= CommonFunctions.eofString.Length Then
                    Dim eofBytes() As Byte = data.GetRange(data.Count - CommonFunctions.eofString.Length, CommonFunctions.eofString.Length).ToArray(GetType(Byte))
                    Dim strEof As String = System.Text.Encoding.ASCII.GetString(eofBytes)
                    If strEof = CommonFunctions.eofString Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' If the buffer ends with the marker, parses everything before it as XML. For example, 40
    ''' bytes yield a parse of the first 29. A null buffer, one that is too short, one without the
    ''' marker, or a parse failure all give Nothing.
    ''' </summary>
    Public Shared Function ExtractXML(ByVal data As ArrayList) As XmlDocument
        Try
            If Not (data Is Nothing) Then
                If data.Count >= CommonFunctions.eofString.Length Then
                    Dim eofBytes() As Byte = data.GetRange(data.Count - CommonFunctions.eofString.Length, CommonFunctions.eofString.Length).ToArray(GetType(Byte))
                    Dim strEof As String = System.Text.Encoding.ASCII.GetString(eofBytes)
                    If strEof = CommonFunctions.eofString Then
                        Dim xml As Byte() = data.GetRange(0, data.Count - CommonFunctions.eofString.Length).ToArray(GetType(Byte))
                        Return CommonFunctions.DeserializeBytesToXML(xml, xml.Length)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the serialized document followed by the marker bytes, or Nothing if serialization
    ''' fails.
    ''' </summary>
    Public Shared Function GenerateNetworkBytes(ByVal data As XmlDocument) As Byte()
        Try
            Dim xmlbytes() As Byte = CommonFunctions.SerializeXMLToBytes(data)
            ' VB array bounds are upper indexes, hence the -1. For example, 29 XML bytes give
            ' upper bound 39, which is 40 bytes with the marker at indexes 29 to 39.
            Dim networkToSend((xmlbytes.Length + CommonFunctions.eofString.Length - 1)) As Byte
            Dim eofBytes() As Byte
            eofBytes = System.Text.Encoding.ASCII.GetBytes(CommonFunctions.eofString)
            Array.Copy(xmlbytes, networkToSend, xmlbytes.Length)
            Array.Copy(eofBytes, 0, networkToSend, xmlbytes.Length, eofBytes.Length)
            Return networkToSend

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Decodes only the first length bytes as ASCII, so any byte above 127 becomes '?' before
    ''' parsing. A null resolver stops the parser from fetching external resources. On failure it
    ''' shows two message boxes and returns Nothing.
    ''' </summary>
    Public Shared Function DeserializeBytesToXML(ByVal data() As Byte, ByVal length As Integer) As XmlDocument
        Try
            Dim xml As New XmlDocument
            xml.XmlResolver = Nothing
            xml.LoadXml(System.Text.Encoding.ASCII.GetString(data, 0, length))

            Return xml
        Catch ex As Exception
            MsgBox("ex " & ex.Message)
            MsgBox("ex " & ex.StackTrace)
            Return Nothing
        End Try
    End Function


    Public Shared Function SerializeXMLToBytes(ByVal data As XmlDocument) As Byte()
        Try
            ' ASCII encoding replaces every non-ASCII character with '?', so such text does not
            ' survive a round trip through DeserializeBytesToXML. A Nothing document ends in the
            ' catch and returns Nothing.
            Return System.Text.Encoding.ASCII.GetBytes(data.OuterXml)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
