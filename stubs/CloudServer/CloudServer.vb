' Stand-in for the document cloud: an HTTP server on 127.0.0.1 that knows one user and a list of
' HIDs and keeps the uploaded documents in memory. Start: CloudServer.exe PORT USER PASSWORT HID...
Public Class CloudServer
    Private ReadOnly m_Listener As New HttpListener()
    Private ReadOnly m_Username As String
    Private ReadOnly m_Passwort As String
    Private ReadOnly m_Hids As String()
    Private ReadOnly m_Tokens As New HashSet(Of String)
    Private ReadOnly m_Documents As New List(Of Document)

    Public Sub New(port As Integer, username As String, passwort As String, hids As String())
        m_Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        m_Username = username
        m_Passwort = passwort
        m_Hids = hids
    End Sub

    Public Shared Sub Main(args As String())
        Dim p_Server As New CloudServer(Integer.Parse(args(0)), args(1), args(2), args.Skip(3).ToArray())
        Console.WriteLine("Cloud-Server läuft auf Port " & args(0))
        p_Server.Start().Wait()
    End Sub

    ''' <summary>
    ''' Starts listening and answers one request after the other in the returned task.
    ''' </summary>
    Public Function Start() As Task
        m_Listener.Start()
        Return Task.Run(Sub()
                            While True
                                Answer(m_Listener.GetContext())
                            End While
                        End Sub)
    End Function

    Private Sub Answer(context As HttpListenerContext)
        Dim p_Request As HttpListenerRequest = context.Request
        Dim p_Path As String = p_Request.Url.AbsolutePath
        Dim p_Body As String = New StreamReader(p_Request.InputStream).ReadToEnd()
        Dim p_Answer As Object = Nothing
        context.Response.StatusCode = 200

        If (p_Path = "/login") Then
            Dim p_Login As JObject = JObject.Parse(p_Body)
            If (CStr(p_Login("Username")) = m_Username AndAlso CStr(p_Login("Passwort")) = m_Passwort) Then
                p_Answer = Guid.NewGuid().ToString()
                m_Tokens.Add(p_Answer)
            Else
                context.Response.StatusCode = 401
            End If
        ElseIf (Not m_Tokens.Contains(p_Request.Headers("Token"))) Then
            context.Response.StatusCode = 401
        ElseIf (p_Path = "/hids") Then
            p_Answer = m_Hids
        ElseIf (p_Path = "/documents" AndAlso p_Request.HttpMethod = "POST") Then
            Dim p_Document As Document = JsonConvert.DeserializeObject(Of Document)(p_Body)
            p_Document.ID = m_Documents.Count + 1
            p_Document.CRDAT = DateTime.Now
            m_Documents.Add(p_Document)
            p_Answer = p_Document.ID
        ElseIf (p_Path = "/documents") Then
            Dim p_Query As Specialized.NameValueCollection = p_Request.QueryString
            p_Answer = m_Documents.Where(Function(d) d.HID = p_Query("hid") AndAlso d.DocCat = CInt(p_Query("cat")) AndAlso d.DocWid = CInt(p_Query("wid"))) _
                                  .Select(Function(d) New With {d.ID, d.Name, d.CRDAT})
        Else
            p_Answer = m_Documents.FirstOrDefault(Function(d) "/documents/" & d.ID = p_Path)
            If (p_Answer Is Nothing) Then
                context.Response.StatusCode = 404
            End If
        End If

        Dim p_Bytes As Byte() = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(p_Answer))
        context.Response.ContentLength64 = p_Bytes.Length
        context.Response.OutputStream.Write(p_Bytes, 0, p_Bytes.Length)
        context.Response.Close()
    End Sub
End Class
