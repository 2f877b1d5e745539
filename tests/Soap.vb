' Calls the running service (start.sh) over SOAP 1.1, as the ordering devices do.
' The jobs share one database and one print queue, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Soap
    ReadOnly Client As New HttpClient()
    ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    ReadOnly Envelope As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    ' Calls job with its arguments given as name, value, name, value ...; gives back its Result element.
    Public Function Ask(job As String, ParamArray arguments() As String) As XElement
        Dim body As New XElement(Tempuri + job)
        For i = 0 To arguments.Length - 1 Step 2
            body.Add(New XElement(Tempuri + arguments(i), arguments(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/Service.asmx")
        request.Content = New StringContent(New XElement(Envelope + "Envelope", New XElement(Envelope + "Body", body)).ToString(), Text.Encoding.UTF8, "text/xml")
        request.Headers.Add("SOAPAction", """http://tempuri.org/" & job & """")
        Dim answer = XDocument.Parse(Client.Send(request).Content.ReadAsStringAsync().Result)
        Return answer.Descendants(Tempuri + (job & "Result")).Single()
    End Function

    Public Function Said(job As String, ParamArray arguments() As String) As String
        Return Ask(job, arguments).Value
    End Function

    ' Runs statements through the service's own excute.
    Public Sub Run(ParamArray statements() As String)
        For Each statement In statements
            Assert.Equal("OK", Said("excute", "strSQL", statement))
        Next
    End Sub

    ' The rows of a query through the service's own getrecordset.
    Public Function Rows(sql As String) As List(Of XElement)
        Return Ask("getrecordset", "strsql", sql).Descendants("Table1").ToList()
    End Function

    Public Function Field(row As XElement, name As String) As String
        Return row.Element(name)?.Value
    End Function
End Module
