' Stand-in for the Niksms SMS web service (SOAP 1.1, outside server): a small HTTP server on 127.0.0.1 that answers
' the GroupSms operation of NiksmsWebservice.INiksmsWebservice. Each message gets the next id; each number it goes to
' is logged as: time, id, sender, number, your message id, text. Other operations answer a SOAP fault.
' Usage: mono SmsWebService.exe [prefix, default http://127.0.0.1:8731/] [log file, default smswebservice.log]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Namespace SmsWebService

    Module Program

#Region "Fields"
        Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
        Private LogPath As String = "smswebservice.log"
        Private LastId As Long = 0
#End Region

        Sub Main(ByVal args As String())
            Dim prefix As String = If(args.Length > 0, args(0), "http://127.0.0.1:8731/")
            If args.Length > 1 Then LogPath = args(1)
            Dim listener As New HttpListener
            listener.Prefixes.Add(prefix)
            listener.Start()
            Console.WriteLine("SMS web service stand-in on " & prefix)
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Try
                    Answer(context)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                Finally
                    context.Response.Close()
                End Try
            Loop
        End Sub

#Region "SOAP"
        Private Sub Answer(ByVal context As HttpListenerContext)
            Dim action As String = If(context.Request.Headers("SOAPAction"), "").Trim(""""c)
            Dim requestText As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                requestText = reader.ReadToEnd()
            End Using

            Dim status As Integer = 200
            Dim body As XElement
            Try
                Dim operation As XElement = XDocument.Parse(requestText).Root.Element(Soap + "Body").Elements().First()
                If action.EndsWith("/GroupSms") AndAlso operation.Name = Tempuri + "GroupSms" Then
                    body = GroupSms(operation)
                Else
                    Throw New NotSupportedException("operation not supported: " & action)
                End If
            Catch ex As Exception
                status = 500
                body = New XElement(Soap + "Fault", New XElement("faultcode", "s:Client"), New XElement("faultstring", ex.Message))
            End Try

            Dim envelope As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", Soap.NamespaceName), New XElement(Soap + "Body", body))
            Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
            context.Response.StatusCode = status
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Logs the message once for each number and answers GroupSmsResponse with the message's id.</summary>
        Private Function GroupSms(ByVal operation As XElement) As XElement
            Dim security As XElement = operation.Element(Tempuri + "security")
            Dim model As XElement = operation.Element(Tempuri + "model")
            If security Is Nothing OrElse model Is Nothing Then Throw New ArgumentException("security and model are required")
            Dim user As String = CStr(security.Element(Tempuri + "Username"))
            Dim message As String = CStr(model.Element(Tempuri + "Message"))
            Dim sender As String = CStr(model.Element(Tempuri + "SenderNumber"))
            Dim numbers As List(Of String) = ItemsOf(model.Element(Tempuri + "Numbers"))
            Dim yourIds As List(Of String) = ItemsOf(model.Element(Tempuri + "YourMessageId"))
            If String.IsNullOrEmpty(user) Then Throw New ArgumentException("Username is required")
            If String.IsNullOrEmpty(message) Then Throw New ArgumentException("Message is empty")
            If numbers.Count = 0 Then Throw New ArgumentException("Numbers is empty")

            LastId += 1
            For i As Integer = 0 To numbers.Count - 1
                Dim yourId As String = If(i < yourIds.Count, yourIds(i), "")
                File.AppendAllText(LogPath, String.Join(vbTab, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), LastId.ToString, sender, numbers(i), yourId,
                                                        message.Replace(vbCr, "\r").Replace(vbLf, "\n")) & vbLf, New UTF8Encoding(False))
            Next

            Return New XElement(Tempuri + "GroupSmsResponse",
                                New XElement(Tempuri + "GroupSmsResult",
                                             New XElement(Tempuri + "Id", LastId)))
        End Function

        Private Function ItemsOf(ByVal list As XElement) As List(Of String)
            If list Is Nothing Then Return New List(Of String)
            Return list.Elements().Select(Function(e) e.Value.Trim).ToList
        End Function
#End Region

    End Module

End Namespace
