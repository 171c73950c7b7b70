''' <summary>
''' Uploads a file to the cloud, then fetches the newest document of its HID into a folder.
''' Start: mono Example.exe URL BENUTZER PASSWORT HID DATEI ORDNER
''' </summary>
Module Program
    Sub Main(args As String())
        Dim p_Cloud As New CloudServices(args(0))
        If (Not p_Cloud.Login(args(1), args(2), "")) Then
            Console.WriteLine("Login fehlgeschlagen")
            Return
        End If

        Dim p_Document As Document = p_Cloud.toTORTERIODoc(File.ReadAllBytes(args(4)), args(3), DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, False)
        p_Document.Name = Path.GetFileNameWithoutExtension(args(4))
        p_Document.Ext = Path.GetExtension(args(4))
        AddHandler p_Cloud.ProgressChanged, Sub(docId, progress) Console.WriteLine("Hochgeladen: " & progress.ToString("P0"))
        Console.WriteLine("Dokument-ID: " & p_Cloud.UploadAsync(p_Document).Result)

        Dim p_Error As String = Nothing
        Dim p_Path As String = Dialogs.GetDocumentDialog_DownloadUpdate(p_Cloud, args(1), args(2), args(3), DOC_CAT.Dokumentenaustausch, DOC_WID.Zeichnung, p_Error, args(5))
        Console.WriteLine(If(p_Path, p_Error))
    End Sub
End Module
