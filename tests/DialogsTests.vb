Public Class DialogsTests

    <Fact>
    Public Sub DownloadUpdateGivesTheNewerDocument()
        Dim p_Cloud As CloudServices = LoggedIn()
        Upload(p_Cloud, "N1", DOC_WID.Zeichnung, {1})
        ' On the server, the second upload gets the higher ID and the later CRDAT.
        Upload(p_Cloud, "N1", DOC_WID.Zeichnung, {2})
        Dim p_Error As String = Nothing

        Dim p_Document As Document = Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, Passwort, "N1", DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error)
        Assert.Equal(New Byte() {2}, p_Document.Data)
        Assert.Null(p_Error)
    End Sub

    <Fact>
    Public Sub DownloadUpdateTellsWhatIsMissing()
        ' This client is not logged in, because the dialog call gets the user name and the
        ' password and logs in itself.
        Dim p_Cloud As New CloudServices(Url)
        Dim p_Error As String = Nothing
        Assert.Null(Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, Passwort, "", DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error))
        Assert.Equal("Es wurde keine HID angegeben", p_Error)
        Assert.Null(Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, Passwort, "A1", 0, DOC_WID.Zeichnung, p_Error))
        Assert.Equal("Es wurde keine Kategorie angegeben", p_Error)
        Assert.Null(Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, "falsch", "A1", DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error))
        Assert.Equal("Login fehlgeschlagen", p_Error)
    End Sub

    <Fact>
    Public Sub DownloadUpdateWritesTheFileInsideTheFolderOnly()
        Dim p_Cloud As CloudServices = LoggedIn()
        ' Each run gets a fresh parent folder with the target one level below it, so a file
        ' written outside the target can be looked for.
        Dim p_Parent As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim p_Folder As String = Directory.CreateDirectory(Path.Combine(p_Parent, "Ziel")).FullName
        Dim p_Error As String = Nothing

        Upload(p_Cloud, "D1", DOC_WID.Zeichnung, {7})
        Dim p_Path As String = Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, Passwort, "D1", DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error, p_Folder)
        Assert.Equal(Path.Combine(p_Folder, "Plan.pdf"), p_Path)
        Assert.Equal(New Byte() {7}, File.ReadAllBytes(p_Path))

        ' A name with "../" would put Plan.pdf into the parent. The call is expected to return
        ' Nothing, set the error and write nothing there.
        Upload(p_Cloud, "D1", DOC_WID.Zeichnung, {8}, "../Plan")
        Assert.Null(Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, Username, Passwort, "D1", DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error, p_Folder))
        Assert.Equal("Die Datei konnte nicht heruntergeladen werden", p_Error)
        Assert.False(File.Exists(Path.Combine(p_Parent, "Plan.pdf")))
    End Sub
End Class
