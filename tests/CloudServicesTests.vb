Public Class CloudServicesTests

    <Fact>
    Public Sub LoginAcceptsOnlyTheUserOfTheCloud()
        Assert.True(New CloudServices(Url).Login(Username, Passwort, ""))
        Assert.False(New CloudServices(Url).Login(Username, "falsch", ""))
        Assert.False(New CloudServices(Url).Login("otto", Passwort, ""))
        ' A request to port 1 on the loopback fails to connect; Login catches that and returns
        ' False.
        Assert.False(New CloudServices("http://127.0.0.1:1").Login(Username, Passwort, ""))
    End Sub

    <Fact>
    Public Sub HidsAreThoseThatTheCloudKnows()
        Assert.Equal({"A1", "B2"}, LoggedIn().GetHIDs())
    End Sub

    <Fact>
    Public Sub UploadReportsProgressAndDownloadsGiveTheSameBytes()
        Dim p_Cloud As CloudServices = LoggedIn()
        Dim p_Progress As New List(Of Double)
        AddHandler p_Cloud.ProgressChanged, Sub(docId, progress) p_Progress.Add(progress)
        ' Mod 251 keeps each value within a byte. The 20000 bytes become about 26,700 base64
        ' characters in the upload, which is more than one 4096-byte block, so several progress
        ' events come.
        Dim p_Data As Byte() = Enumerable.Range(0, 20000).Select(Function(i) CByte(i Mod 251)).ToArray()

        Dim p_Id As Integer = Upload(p_Cloud, "A1", DOC_WID.Zeichnung, p_Data)
        Assert.True(p_Progress.Count > 1)
        ' The last fraction is exactly 1.0 once every byte has been counted.
        Assert.Equal(1.0, p_Progress.Last())
        Assert.Equal(p_Data, p_Cloud.Download(p_Id).Data)

        p_Progress.Clear()
        Assert.Equal(p_Data, p_Cloud.DownloadAsync(p_Id).Result.Data)
        Assert.True(p_Progress.Count > 1)
        Assert.Equal(1.0, p_Progress.Last())
    End Sub

    <Fact>
    Public Sub ListHoldsOnlyTheDocumentsOfHidCategoryAndType()
        Dim p_Cloud As CloudServices = LoggedIn()
        Dim p_Id As Integer = Upload(p_Cloud, "F1", DOC_WID.Bericht, {1})
        Upload(p_Cloud, "F2", DOC_WID.Bericht, {2})
        Upload(p_Cloud, "F1", DOC_WID.Protokoll, {3})
        ' This upload has the same HID and type but category 1, so the filter on category has to
        ' drop it.
        p_Cloud.UploadAsync(p_Cloud.toTORTERIODoc({4}, "F1", 1, DOC_WID.Bericht, False)).Wait()

        Dim p_Rows As DataRowCollection = p_Cloud.GetDokumentsForHID("F1", DOC_CAT.Dokumentenaustausch, DOC_WID.Bericht).Rows
        Assert.Equal(1, p_Rows.Count)
        Assert.Equal(p_Id, CInt(p_Rows(0)("ID")))
        ' The name comes from Upload's default.
        Assert.Equal("Plan", p_Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub ZipCompressedDocumentHoldsTheBytes()
        Dim p_Document As Document = New CloudServices(Url).toTORTERIODoc({1, 2, 3}, "A1", DOC_CAT.Dokumentenaustausch, DOC_WID.Bericht, True)
        Dim p_Bytes As New MemoryStream()
        Using p_Archive As New ZipArchive(New MemoryStream(p_Document.Data))
            p_Archive.Entries.Single().Open().CopyTo(p_Bytes)
        End Using
        Assert.Equal(New Byte() {1, 2, 3}, p_Bytes.ToArray())
        Assert.Equal("A1", p_Document.HID)
    End Sub

    <Fact>
    Public Sub SelectAllAndInvertSetTheCheckedColumn()
        Dim p_Table As New DataTable
        p_Table.Columns.Add("WORDID", GetType(Integer))
        ' Rows.Add(1) fills only WORDID, so Checked starts at this default of False.
        p_Table.Columns.Add("Checked", GetType(Boolean)).DefaultValue = False
        p_Table.Rows.Add(1)
        p_Table.Rows.Add(2)
        Dim p_Model As New SaveDialogViewModel With {.Data = p_Table.DefaultView}

        p_Table.Rows(0)("Checked") = True
        ' Checked was {True, False}; inverting it gives {False, True}.
        p_Model.CommandInvertSelect.Execute(p_Model.Data)
        Assert.Equal({False, True}, p_Table.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Checked"))))
        p_Model.CommandSelectAll.Execute(p_Model.Data)
        Assert.Equal({True, True}, p_Table.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Checked"))))
    End Sub
End Class
