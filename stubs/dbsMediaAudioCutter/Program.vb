' Stand-in for the vendor's DM upload and registration web services (dbDMService.asmx and
' dbRegistrationService.asmx), which MediaAudioCutter calls through the SOAP clients in
' MediaAudioCutter/src/dbsMediaAudioCutter/Reference.vb. It is no licence server: every
' registration is refused.
'
'   mono dbsMediaAudioCutter.exe PORT EXPIRY_MINUTES DATA_FOLDER
'
' Listens on http://*:PORT/, also for proxy-style requests to http://media-service.example/...
' (so the program reaches it with http_proxy=http://127.0.0.1:PORT), and answers SOAP 1.1
' document/literal wrapped requests, dispatched on SOAPAction or else the body's first element.
' An upload is kept in DATA_FOLDER as ID.dm (the bytes) and ID.time (when it came, UTC); it is
' returned while it is younger than EXPIRY_MINUTES, so a server started with 0 finds none.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module Program
    Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const DMNs As String = "http://tempuri.org/dbsMediaAudioCutter/dbDMService"
    Const RegNs As String = "http://tempuri.org/dbsMediaAudioCutter/dbRegistrationService"

    Private m_intExpiry As Integer
    Private m_strData As String

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: dbsMediaAudioCutter.exe PORT EXPIRY_MINUTES DATA_FOLDER")
            Return 2
        End If
        m_intExpiry = Integer.Parse(args(1))
        m_strData = Path.GetFullPath(args(2))
        Directory.CreateDirectory(m_strData)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & Integer.Parse(args(0)) & "/")
        listener.Start()
        Console.WriteLine("dbsMediaAudioCutter on port {0}, expiry {1} min, data in {2}", args(0), m_intExpiry, m_strData)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Try
                    Fault(ctx, "soap:Server", ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Function

    Private Sub Handle(ByVal ctx As HttpListenerContext)
        Dim req As XmlElement = Nothing
        Try
            Dim doc As New XmlDocument()
            doc.Load(ctx.Request.InputStream)
            Dim body As XmlNodeList = doc.GetElementsByTagName("Body", SoapNs)
            If body.Count > 0 Then
                For Each n As XmlNode In body(0).ChildNodes
                    If TypeOf n Is XmlElement Then req = CType(n, XmlElement) : Exit For
                Next
            End If
        Catch ex As XmlException
        End Try
        Dim op As String = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c, " "c)
        op = op.Substring(op.LastIndexOf("/"c) + 1)
        If op = "" AndAlso req IsNot Nothing Then op = req.LocalName
        Console.WriteLine("{0} {1} {2}", ctx.Request.HttpMethod, ctx.Request.RawUrl, op)

        Select Case op
            Case "AddDMUpload"
                Dim id As String = Guid.NewGuid().ToString()
                File.WriteAllBytes(Path.Combine(m_strData, id & ".dm"), Convert.FromBase64String(Arg(req, "a_arrbyteDMData")))
                File.WriteAllText(Path.Combine(m_strData, id & ".time"), DateTime.UtcNow.ToString("o"))
                Reply(ctx, DMNs, op, Sub(w) w.WriteString(id))
            Case "GetDMUploadByFileId"
                Reply(ctx, DMNs, op, Sub(w) WriteDataSet(w, Upload(Arg(req, "a_strFileId"))))
            Case "GetExpireTimeInMinute"
                Reply(ctx, DMNs, op, Sub(w) w.WriteString(m_intExpiry.ToString()))
            Case "GetRegistrationResult"
                Reply(ctx, RegNs, op, Sub(w) WriteDataSet(w, Refusal()))
            Case "SendNewRegistration"
                Fault(ctx, "soap:Server", "New registrations are not accepted.")
            Case Else
                Fault(ctx, "soap:Client", "Unknown operation '" & op & "'.")
        End Select
    End Sub

    ' The text of the request's parameter element of that name, or "" when it is missing.
    Private Function Arg(ByVal req As XmlElement, ByVal name As String) As String
        If req Is Nothing Then Return ""
        For Each n As XmlNode In req.ChildNodes
            If n.LocalName = name Then Return n.InnerText
        Next
        Return ""
    End Function

    ' The upload with that file ID as one row, or no row when it is unknown or expired.
    Private Function Upload(ByVal a_strFileId As String) As DataSet
        Dim ds As New DataSet("dsMediaAudioCutter_DMUpload")
        Dim t As DataTable = ds.Tables.Add("mediaaudiocutter_dmupload")
        t.Columns.Add("file_id", GetType(String))
        t.Columns.Add("dm_data", GetType(Byte()))
        t.Columns.Add("upload_time", GetType(DateTime)).DateTimeMode = DataSetDateTime.Utc
        Dim g As Guid
        If Guid.TryParse(a_strFileId, g) Then
            Dim f As String = Path.Combine(m_strData, g.ToString())
            If File.Exists(f & ".time") Then
                Dim dtmUpload As DateTime = DateTime.Parse(File.ReadAllText(f & ".time"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
                If (DateTime.UtcNow - dtmUpload).TotalMinutes < m_intExpiry Then
                    t.Rows.Add(g.ToString(), File.ReadAllBytes(f & ".dm"), dtmUpload)
                End If
            End If
        End If
        ds.AcceptChanges()
        Return ds
    End Function

    ' The licence server's answer, always a refusal: no ID is recognised and no code is given.
    Private Function Refusal() As DataSet
        Dim ds As New DataSet("dsMediaAudioCutter_RegistrationResult")
        Dim t As DataTable = ds.Tables.Add("mediaaudiocutter_registrationresult")
        t.Columns.Add("is_registration_successful", GetType(Boolean))
        t.Columns.Add("registration_code", GetType(String))
        t.Columns.Add("remarks", GetType(String))
        t.Rows.Add(False, "", "The registration ID is not recognised.")
        ds.AcceptChanges()
        Return ds
    End Function

    ' A DataSet as a web service returns it: its schema inline, then its rows as a diffgram.
    Private Sub WriteDataSet(ByVal w As XmlWriter, ByVal ds As DataSet)
        ds.WriteXmlSchema(w)
        ds.WriteXml(w, XmlWriteMode.DiffGram)
    End Sub

    Private Sub Reply(ByVal ctx As HttpListenerContext, ByVal ns As String, ByVal op As String, ByVal result As Action(Of XmlWriter))
        Send(ctx, 200, Sub(w)
                           w.WriteStartElement(op & "Response", ns)
                           w.WriteStartElement(op & "Result", ns)
                           result(w)
                           w.WriteEndElement()
                           w.WriteEndElement()
                       End Sub)
    End Sub

    Private Sub Fault(ByVal ctx As HttpListenerContext, ByVal code As String, ByVal text As String)
        Send(ctx, 500, Sub(w)
                           w.WriteStartElement("soap", "Fault", SoapNs)
                           w.WriteElementString("faultcode", "", code)
                           w.WriteElementString("faultstring", "", text)
                           w.WriteElementString("detail", "", "") ' present: a body fault, not a header one
                           w.WriteEndElement()
                       End Sub)
    End Sub

    Private Sub Send(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal body As Action(Of XmlWriter))
        Dim ms As New MemoryStream()
        Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            w.WriteStartDocument()
            w.WriteStartElement("soap", "Envelope", SoapNs)
            w.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            w.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
            w.WriteStartElement("soap", "Body", SoapNs)
            body(w)
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = ms.Length
        ctx.Response.OutputStream.Write(ms.ToArray(), 0, CInt(ms.Length))
        ctx.Response.Close()
    End Sub
End Module
