''' <summary>
''' Client of the document cloud: JSON over HTTP. Login keeps the token that every later request
''' sends in the header "Token".
''' </summary>
Public Class CloudServices

    Public Enum DOC_CAT
        Dokumentenaustausch = 4224
    End Enum

    Public Enum DOC_WID
        Zeichnung = 1
        Bericht = 2
        Protokoll = 3
    End Enum

    ''' <summary>
    ''' Carries a fraction from 0 to 1, and DownloadAsync raises it once for each block it reads.
    ''' Because the awaits use ConfigureAwait(False), handlers may run on a thread-pool thread.
    ''' </summary>
    Public Event ProgressChanged(docId As Integer, progress As Double)

    Private ReadOnly m_Url As String
    ''' <summary>
    ''' A single client serves every call, so the Token header that Login puts into its default
    ''' headers goes with every later request.
    ''' </summary>
    Private ReadOnly m_Client As New HttpClient()

    Public Sub New(url As String)
        m_Url = url.TrimEnd("/"c)
    End Sub

    Public Function Login(username As String, passwort As String, mandant As String) As Boolean
        ' The anonymous type's property names become the JSON keys Username, Passwort and Mandant.
        Dim p_Login As String = JsonConvert.SerializeObject(New With {.Username = username, .Passwort = passwort, .Mandant = mandant})
        Try
            Dim p_Response As HttpResponseMessage = m_Client.PostAsync(m_Url & "/login", New StringContent(p_Login)).Result
            If (Not p_Response.IsSuccessStatusCode) Then
                Return False
            End If
            ' Remove has to come first, because Add on an existing header appends a second value,
            ' so a second login would send two tokens.
            m_Client.DefaultRequestHeaders.Remove("Token")
            ' The body is a JSON string, so deserializing it strips the quotes and yields the bare
            ' token.
            m_Client.DefaultRequestHeaders.Add("Token", JsonConvert.DeserializeObject(Of String)(p_Response.Content.ReadAsStringAsync().Result))
            Return True
        Catch
            ' --> Server nicht erreichbar
            Return False
        End Try
    End Function

    Public Function GetHIDs() As String()
        Return GetJson(Of String())("/hids")
    End Function

    Public Function GetDokumentsForHID(hid As String, cat As Integer, wid As Integer) As DataTable
        ' The ints go into the query as decimal text. Json.NET builds the table's columns from the
        ' properties of the returned objects.
        Return GetJson(Of DataTable)("/documents?hid=" & Uri.EscapeDataString(hid) & "&cat=" & cat & "&wid=" & wid)
    End Function

    Public Function Download(id As Integer) As Document
        Return GetJson(Of Document)("/documents/" & id)
    End Function

    ''' <summary>
    ''' Blocks until the answer is in. A status outside 2xx, such as 401 before Login, throws
    ''' instead of deserializing.
    ''' </summary>
    Private Function GetJson(Of T)(path As String) As T
        Dim p_Response As HttpResponseMessage = m_Client.GetAsync(m_Url & path).Result
        p_Response.EnsureSuccessStatusCode()
        Return JsonConvert.DeserializeObject(Of T)(p_Response.Content.ReadAsStringAsync().Result)
    End Function

    Public Async Function DownloadAsync(id As Integer) As Task(Of Document)
        ' ResponseHeadersRead ends the await as soon as the headers arrive, so the body below is
        ' read in blocks while progress is reported.
        Using p_Response As HttpResponseMessage = Await m_Client.GetAsync(m_Url & "/documents/" & id, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(False)
            p_Response.EnsureSuccessStatusCode()
            ' The server has to send Content-Length; without it, Value throws.
            Dim p_Size As Long = p_Response.Content.Headers.ContentLength.Value
            Dim p_Content As New MemoryStream()
            Dim p_Buffer(4095) As Byte
            Using p_Stream As Stream = Await p_Response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                Dim p_Length As Integer = Await p_Stream.ReadAsync(p_Buffer, 0, p_Buffer.Length).ConfigureAwait(False)
                While (p_Length > 0)
                    p_Content.Write(p_Buffer, 0, p_Length)
                    ' Dividing a Long by a Long with / gives a Double. With 10000 bytes and full
                    ' reads, the values are 0.4096, 0.8192 and 1.0.
                    Me.RaiseProgressEvent(id, p_Content.Length / p_Size)
                    p_Length = Await p_Stream.ReadAsync(p_Buffer, 0, p_Buffer.Length).ConfigureAwait(False)
                End While
            End Using
            ' The document is deserialized only after the whole body is buffered.
            Return JsonConvert.DeserializeObject(Of Document)(Text.Encoding.UTF8.GetString(p_Content.ToArray()))
        End Using
    End Function

    ''' <summary>
    ''' Sends the document and returns the ID that the cloud gives it. ProgressChanged reports the
    ''' fraction sent.
    ''' </summary>
    Public Async Function UploadAsync(doc As Document) As Task(Of Integer)
        ' The whole document is serialized up front, with Data as base64 text. A document made by
        ' toTORTERIODoc still has ID 0; the ID the cloud assigns comes back in the response.
        Dim p_Stream As New MemoryStream(Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(doc)))
        Using p_Response As HttpResponseMessage = Await m_Client.PostAsync(m_Url & "/documents", New StreamContentWithProgress(p_Stream, 4096, Me, doc.ID)).ConfigureAwait(False)
            p_Response.EnsureSuccessStatusCode()
            Return JsonConvert.DeserializeObject(Of Integer)(Await p_Response.Content.ReadAsStringAsync().ConfigureAwait(False))
        End Using
    End Function

    ''' <summary>
    ''' A new document for the HID, category and type. With doZipCompress its data is a zip
    ''' archive that holds the bytes.
    ''' </summary>
    Public Function toTORTERIODoc(doc As Byte(), hid As String, docCat As Integer, docWid As Integer, doZipCompress As Boolean) As Document
        Dim p_Document As New Document With {.HID = hid, .DocCat = docCat, .DocWid = docWid, .Data = doc}
        If (doZipCompress) Then
            Using p_Zip As New MemoryStream()
                Using p_Archive As New ZipArchive(p_Zip, ZipArchiveMode.Create)
                    ' The archive holds one entry, named Dokument, with the unchanged bytes.
                    Using p_Entry As Stream = p_Archive.CreateEntry("Dokument").Open()
                        p_Entry.Write(doc, 0, doc.Length)
                    End Using
                End Using
                ' The archive is disposed before this line, which writes its end record.
                ' MemoryStream.ToArray still works on the stream that the archive closed.
                p_Document.Data = p_Zip.ToArray()
            End Using
            p_Document.Ext = "zip"
        End If
        Return p_Document
    End Function

    ''' <summary>
    ''' VB lets only the declaring class raise its event, so other code raises ProgressChanged
    ''' through this method.
    ''' </summary>
    Public Sub RaiseProgressEvent(id As Integer, progress As Double)
        RaiseEvent ProgressChanged(id, progress)
    End Sub
End Class
