' Usage: Example ADDRESS COMMAND FOLDER. Builds a message as a client would, sends it through a
' buffer a few bytes at a time, as a server reading a socket receives it, and reads it back.
Module Program
    Sub Main(ByVal args() As String)
        Dim address As String = args(0)
        Dim command As String = args(1)
        Dim folder As String = args(2)
        CommonClasses.CommonFunctions.Logging("Example sends " & command & " to " & address, folder)
        If CommonClasses.CommonFunctions.IsValidIPAddress(address) Then
            Console.WriteLine(address & " is a valid address")
        Else
            Console.WriteLine(address & " is not a valid address")
        End If

        Dim message As XmlDocument = CommonClasses.CommonFunctions.CreateBasicXML()
        message = CommonClasses.CommonFunctions.AddMessageCommand(message, command)
        Dim sent() As Byte = CommonClasses.CommonFunctions.GenerateNetworkBytes(message)

        Dim received As New ArrayList
        Dim position As Integer = 0
        Do Until CommonClasses.CommonFunctions.HaveEof(received)
            For i As Integer = position To Math.Min(position + 7, sent.Length - 1)
                received.Add(sent(i))
            Next
            position += 8
        Loop
        Dim reply As XmlDocument = CommonClasses.CommonFunctions.ExtractXML(received)
        Console.WriteLine("Command: " & CommonClasses.CommonFunctions.ReadXMLValue(reply, {"Command"}))
    End Sub
End Module
