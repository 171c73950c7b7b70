''' <summary>
''' Starts the server stand-in once, on a free loopback port, for all tests.
''' </summary>
Friend Module TestCloud
    Public Const Username As String = "anna"
    Public Const Passwort As String = "geheim"
    ''' <summary>
    ''' Set when the module is first used, so the server starts once per test run.
    ''' </summary>
    Public ReadOnly Url As String = StartServer()

    Private Function StartServer() As String
        ' Port 0 lets the system pick a free port. The listener is then stopped so the server can
        ' bind that port.
        Dim p_Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        p_Free.Start()
        Dim p_Port As Integer = CType(p_Free.LocalEndpoint, Net.IPEndPoint).Port
        p_Free.Stop()
        ' Start begins listening before it returns, so requests made right after it reach the
        ' server. Its task is not awaited and keeps answering in the background.
        Call New CloudServer(p_Port, Username, Passwort, {"A1", "B2"}).Start()
        Return "http://127.0.0.1:" & p_Port
    End Function

    Public Function LoggedIn() As CloudServices
        Dim p_Cloud As New CloudServices(Url)
        ' If this login fails, the server answers later requests with 401 and CloudServices
        ' throws.
        p_Cloud.Login(Username, Passwort, "")
        Return p_Cloud
    End Function

    Public Function Upload(cloud As CloudServices, hid As String, wid As DOC_WID, data As Byte(), Optional name As String = "Plan") As Integer
        Dim p_Document As Document = cloud.toTORTERIODoc(data, hid, DOC_CAT.Dokumentenaustausch, wid, False)
        p_Document.Name = name
        p_Document.Ext = "pdf"
        Return cloud.UploadAsync(p_Document).Result
    End Function
End Module
