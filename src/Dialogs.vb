' Wraps the cloud document workflow in modal WPF dialogs: logging in, picking an HID, a category
' and word pair or a document, saving, and up- and downloading with a progress window. Every entry
' point that takes credentials logs in on the passed CloudServices before it shows anything, and a
' failed login returns at once with a message. Cancelling a dialog is not an error, so errorMsg is
' cleared to Nothing, which lets callers tell cancel from failure. The composite methods chain the
' simpler ones, such as HID then category for an update string, or HID then document for a
' download, and each inner call logs in again.
Imports System.IO
Imports TORTERIO.BLL.Documents
Imports TORTERIO.Configuration
Imports Newtonsoft.Json

Public Class Dialogs

    ''' <summary>
    ''' Explicit values 0 to 4 fix the numeric form of each status.
    ''' </summary>
    Public Enum CloudDialogStatus
        Verbindungsfehler = 0
        Loginfehler = 1
        UserAbbruch = 2
        Serverfehler = 3
        Erfolgreich = 4
    End Enum
    Public Structure CloudSaveResult
        Public docId As Integer
        Public status As CloudDialogStatus
    End Structure


    ''' <summary>
    ''' Returns the chosen HID, or Nothing on login failure or cancel. If the dialog is confirmed
    ''' with a blank selection, the blank value itself (Nothing or whitespace) is returned and
    ''' errorMsg is set, so callers should check errorMsg as well as the result.
    ''' </summary>
    Public Shared Function GetDocumentDialog_SelectHID(cloudService As CloudServices, username As String, passwort As String, ByRef errorMsg As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As String
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If

        Dim p_Dialog As New FHidSelector(cloudService)
        If (pOwner IsNot Nothing) Then
            p_Dialog.Owner = pOwner
            p_Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If

        Dim p_Result As System.Nullable(Of Boolean) = p_Dialog.ShowDialog()
        ' ShowDialog returns a nullable Boolean, so only an explicit True counts as confirmation;
        ' False and Nothing both mean cancel.
        If (p_Result.HasValue AndAlso p_Result.Value) Then
            ' --> Erfolgreich gewählt, kein Abbruch:
            Dim p_HID As String = p_Dialog.GetSelectedHID()

            If (p_HID Is Nothing OrElse String.IsNullOrWhiteSpace(p_HID)) Then
                errorMsg = "Es wurde keine HID ausgewählt"
                Return p_HID
            Else
                Return p_HID
            End If
        Else
            ' --> Abbruch, kein Fehler
            errorMsg = Nothing
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns (category id, word id) taken from the first checked row of the category selector. A
    ''' confirmed dialog with no checked row has neither id, which is reported as no category
    ''' chosen.
    ''' </summary>
    Public Shared Function GetDocumentDialog_SelectCatAndWid(cloudService As CloudServices, username As String, passwort As String, ByRef errorMsg As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As Tuple(Of Integer, Integer)
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If
        Dim p_Dialog As New FDocumentCategorySelector()
        If (pOwner IsNot Nothing) Then
            p_Dialog.Owner = pOwner
            p_Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If

        Dim p_Result As System.Nullable(Of Boolean) = p_Dialog.ShowDialog()
        If (p_Result.HasValue AndAlso p_Result.Value) Then
            ' --> Erfolgreich gewählt, kein Abbruch:
            Dim p_CatId As System.Nullable(Of Integer) = p_Dialog.GetSelectedCatId()
            Dim p_WordId As System.Nullable(Of Integer) = p_Dialog.GetSelectedWordId()

            If (p_CatId.HasValue AndAlso p_WordId.HasValue) Then
                Return New Tuple(Of Integer, Integer)(p_CatId.Value, p_WordId.Value)
            Else
                errorMsg = "Es wurde keine Kategorie ausgewählt"
                Return Nothing
            End If
        Else
            ' --> Abbruch, kein Fehler
            errorMsg = Nothing
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds an update key of the form "HID~cat~wid", for example "H7~5~2" for HID "H7", category
    ''' 5 and word 2. Nothing is returned when any step fails or is cancelled.
    ''' </summary>
    Public Shared Function GetDocumentDialog_GetUpdateCategoryString(cloudService As CloudServices, username As String, passwort As String, ByRef errorMsg As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As String
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If

        ' HID-Dialog:
        Dim p_HID As String = Dialogs.GetDocumentDialog_SelectHID(cloudService, username, passwort, errorMsg, pOwner)
        ' In VB, Nothing compares equal to String.Empty. A cancelled HID dialog therefore also
        ' lands in the Else branch, where errorMsg stays Nothing.
        If (p_HID <> String.Empty) Then
            Dim p_CatAndWid As Tuple(Of Integer, Integer) = Dialogs.GetDocumentDialog_SelectCatAndWid(cloudService, username, passwort, errorMsg, pOwner)

            If (p_CatAndWid IsNot Nothing) Then
                Return p_HID & "~" & p_CatAndWid.Item1.ToString() & "~" & p_CatAndWid.Item2.ToString()
            Else
                ' Only a message already set by the inner dialog is replaced by this text. A
                ' cancel leaves errorMsg Nothing, so the caller can still recognise it as a
                ' cancel.
                If (errorMsg IsNot Nothing) Then errorMsg = "Es wurde keine Kategorie ausgewählt"
                Return Nothing
            End If
        Else
            If (errorMsg IsNot Nothing) Then errorMsg = "Es wurde keine HID ausgewählt"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Downloads the newest document stored for the given HID, category and word id. No dialog is
    ''' shown; the pair is the one GetDocumentDialog_GetUpdateCategoryString encodes.
    ''' </summary>
    Public Shared Function GetDocumentDialog_DownloadUpdate(cloudService As CloudServices, username As String, passwort As String, hid As String, cat As Integer, wid As Integer, ByRef errorMsg As String) As TORTERIO.BLL.Documents.Document
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If

        ' HID-Dialog:
        If (hid <> String.Empty) Then
            ' Both ids must be positive; either one being zero or negative yields the category
            ' message.
            If (cat > 0) Then
                If (wid > 0) Then
                    ' All Ok. Nun holen wir das Update
                    Dim p_Documents As DataTable = cloudService.GetDokumentsForHID(hid, cat, wid)
                    ' With a Nothing table the null-propagating comparison yields Nothing, which
                    ' If treats as False. When no rows are found, the method returns Nothing and
                    ' leaves errorMsg untouched.
                    If (p_Documents?.Rows.Count > 0) Then
                        ' The filter "1=1" keeps every row, and sorting by CRDAT descending puts
                        ' the most recent entry at index 0, so only that document is downloaded.
                        Dim p_OrderedDocuments As DataRow() = p_Documents.Select("1=1", "CRDAT desc")
                        If (p_OrderedDocuments?.Count > 0) Then
                            Dim p_CurrentDokId As Object = p_OrderedDocuments(0).Item("ID")
                            If (p_CurrentDokId IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p_CurrentDokId)) Then
                                Dim p_DokStr As String = CType(p_CurrentDokId, String)
                                Dim p_DokInt As Integer = 0
                                ' The ID cell is read as text and parsed; only a parseable integer
                                ' reaches Download, anything else falls through to the message
                                ' below.
                                If (Integer.TryParse(p_DokStr, p_DokInt)) Then
                                    Return cloudService.Download(p_DokInt)
                                End If
                            End If

                            errorMsg = "Es wurde kein Dokument ausgewählt"
                        End If
                    End If

                    Return Nothing
                Else
                    errorMsg = "Es wurde keine Kategorie angegeben"
                    Return Nothing
                End If
            Else
                errorMsg = "Es wurde keine Kategorie angegeben"
                Return Nothing
            End If
        Else
            errorMsg = "Es wurde keine HID angegeben"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Downloads the newest document like the overload above, then writes it under destination and
    ''' returns the written path. That path is relative if destination was relative, and it is
    ''' Nothing on failure.
    ''' </summary>
    Public Shared Function GetDocumentDialog_DownloadUpdate(cloudService As CloudServices, username As String, passwort As String, hid As String, cat As Integer, wid As Integer, ByRef errorMsg As String, destination As String) As String
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If

        Dim p_Document As TORTERIO.BLL.Documents.Document = Dialogs.GetDocumentDialog_DownloadUpdate(cloudService, username, passwort, hid, cat, wid, errorMsg)

        If (p_Document IsNot Nothing) Then
            ' Normalises the extension so that name plus extension forms a file name, for example
            ' "pdf" becoming ".pdf".
            If (Not p_Document.Ext.TrimStart().StartsWith(".")) Then
                p_Document.Ext = "." & p_Document.Ext
            End If
            ' An empty destination means the current directory. The trailing separator added below
            ' keeps the prefix check from accepting a sibling folder, for example "C:\out" against
            ' "C:\outside\a.txt".
            Dim p_BaseFolder As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(destination), ".", destination))
            If (Not p_BaseFolder.EndsWith(IO.Path.DirectorySeparatorChar.ToString())) Then
                p_BaseFolder &= IO.Path.DirectorySeparatorChar
            End If
            ' Path.Combine with an empty destination yields the bare file name, which resolves
            ' against the current directory just like the "." base above.
            destination = IO.Path.Combine(destination, p_Document.Name & p_Document.Ext)

            Dim p_TargetPath As String = IO.Path.GetFullPath(destination)
            ' Rejects a target that escapes the base folder through the document name, for example
            ' base "C:\out\" with Name "..\x" and Ext ".txt", which resolves to "C:\x.txt". It
            ' also rejects a target that is the folder itself.
            If (Not p_TargetPath.StartsWith(p_BaseFolder, StringComparison.OrdinalIgnoreCase) OrElse p_TargetPath.Length <= p_BaseFolder.Length) Then
                errorMsg = "Die Datei konnte nicht heruntergeladen werden"
                Return Nothing
            End If

            If IO.File.Exists(destination) Then
                IO.File.Delete(destination)
            End If
            IO.File.WriteAllBytes(destination, p_Document.Data)

            Return destination
        Else
            errorMsg = "Die Datei konnte nicht heruntergeladen werden"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Chains the HID selector and the document selector, which is filtered by DOC_CAT and DOC_WID,
    ''' and downloads the chosen document. Cancelling either dialog returns Nothing with errorMsg
    ''' cleared.
    ''' </summary>
    Public Shared Function GetDocumentDialog_SelectHID(cloudService As CloudServices, username As String, passwort As String, DOC_CAT As Integer, DOC_WID As Integer, ByRef errorMsg As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As Document
        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return Nothing
        End If

        Dim p_Dialog As New FHidSelector(cloudService)
        If (pOwner IsNot Nothing) Then
            p_Dialog.Owner = pOwner
            p_Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If

        Dim p_Result As System.Nullable(Of Boolean) = p_Dialog.ShowDialog()
        If (p_Result.HasValue AndAlso p_Result.Value) Then
            ' --> Erfolgreich gewählt, kein Abbruch:
            Dim p_HID As String = p_Dialog.GetSelectedHID()

            If (p_HID Is Nothing OrElse String.IsNullOrWhiteSpace(p_HID)) Then
                errorMsg = "Es wurde keine HID ausgewählt"
                Return Nothing
            Else
                ' The login is repeated before the second dialog, and a failure here is reported
                ' the same way as the first.
                If (Not cloudService.Login(username, passwort, "")) Then
                    errorMsg = "Login fehlgeschlagen"
                    Return Nothing
                End If

                ' --> HID-Auswahl hat geklappt ... nun auf ein Dokument:
                Dim p_Dialog2 As New FDokumentSelector(cloudService, p_HID, DOC_CAT, DOC_WID)
                If (pOwner IsNot Nothing) Then
                    p_Dialog2.Owner = pOwner
                    p_Dialog2.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                End If

                Dim p_Result2 As System.Nullable(Of Boolean) = p_Dialog2.ShowDialog()
                If (p_Result2.HasValue AndAlso p_Result2.Value) Then
                    ' --> Erfolgreich gewählt, kein Abbruch:
                    Dim p_DocID As String = p_Dialog2.GetSelectedDocID()

                    If (p_DocID IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p_DocID)) Then
                        Dim p_DocumentIdInteger As Integer = 0
                        ' A selected ID that is not an integer ends at the same "no document"
                        ' message as an empty selection.
                        If (Integer.TryParse(p_DocID, p_DocumentIdInteger)) Then
                            ' ==> Alles passt
                            Return cloudService.Download(p_DocumentIdInteger)
                        End If
                    End If

                    errorMsg = "Es wurde kein Dokument ausgewählt"
                    Return Nothing
                Else
                    ' --> Abbruch, kein Fehler
                    errorMsg = Nothing
                    Return Nothing
                End If
            End If
        Else
            ' --> Abbruch, kein Fehler
            errorMsg = Nothing
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Unlike the single-document methods, this always returns a list, never Nothing. The list is
    ''' empty on login failure, cancel, a blank HID or no matches, so errorMsg is the only way to
    ''' tell these cases apart.
    ''' </summary>
    Public Shared Function GetMarkupClosedDocuments(cloudService As CloudServices, username As String, passwort As String, DOC_CAT As Integer, DOC_WID As Integer, ByRef errorMsg As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As List(Of Document)
        Dim p_DocumentList As New List(Of Document)

        If (Not cloudService.Login(username, passwort, "")) Then
            errorMsg = "Login fehlgeschlagen"
            Return p_DocumentList
        End If

        Dim p_Dialog As New FHidSelector(cloudService)
        If (pOwner IsNot Nothing) Then
            p_Dialog.Owner = pOwner
            p_Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If

        Dim p_Result As System.Nullable(Of Boolean) = p_Dialog.ShowDialog()
        If (p_Result.HasValue AndAlso p_Result.Value) Then
            ' --> Erfolgreich gewählt, kein Abbruch:
            Dim p_HID As String = p_Dialog.GetSelectedHID()

            If (p_HID Is Nothing OrElse String.IsNullOrWhiteSpace(p_HID)) Then
                errorMsg = "Es wurde keine HID ausgewählt"
            Else
                If (Not cloudService.Login(username, passwort, "")) Then
                    errorMsg = "Login fehlgeschlagen"
                    Return p_DocumentList
                End If

                ' --> HID-Auswahl hat geklappt ... nun auf ein Dokument:

                ' Alle Dokumente holen
                Dim p_DocumentTable As DataTable = cloudService.GetDokumentsForHID(p_HID, DOC_CAT, DOC_WID)
                If (p_DocumentTable IsNot Nothing AndAlso p_DocumentTable.Rows.Count > 0) Then
                    ' Dokumente enumerieren und als Liste zurückgeben
                    For Each p_CurrentRow In p_DocumentTable.Rows
                        p_DocumentList.Add(cloudService.Download(CType(p_CurrentRow("ID"), Integer)))
                    Next
                End If

            End If
        Else
            ' --> Abbruch, kein Fehler
            errorMsg = Nothing
        End If

        Return p_DocumentList
    End Function


    ''' <summary>
    ''' Returns {name, description, HID, flag}, where flag is the text "True" after confirmation and
    ''' "False" after cancel, in which case the other three entries are empty. A failed login
    ''' returns Nothing instead of an array, so callers must check for both.
    ''' </summary>
    Public Shared Function GetSaveDialog(cloudService As CloudServices, username As String, passwort As String, Optional ByVal pOwner As System.Windows.Window = Nothing, Optional name As String = "", Optional description As String = "", Optional buttonText As String = "Exportieren") As String()
        If (Not cloudService.Login(username, passwort, "")) Then
            Return Nothing
        End If

        Dim p_Dialog As New FDocSaveDialog(cloudService)
        If (pOwner IsNot Nothing) Then
            p_Dialog.Owner = pOwner
            p_Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If
        ' The dialog's fields are pre-filled from the arguments before it is shown.
        p_Dialog.ExportName = name
        p_Dialog.ExportBeschreibung = description
        p_Dialog.ExportButtonText = buttonText

        Dim p_Result As System.Nullable(Of Boolean) = p_Dialog.ShowDialog()
        If (p_Result.HasValue AndAlso p_Result = True) Then
            ' --> Erfolgreich gewählt, kein Abbruch:
            Dim p_ExportName As String = p_Dialog.GetExportName()
            Dim p_ExportBeschreibung As String = p_Dialog.GetExportBeschreibung()
            Dim p_HID As String = p_Dialog.GetSelectedHID()

            Return {p_ExportName, p_ExportBeschreibung, p_HID, "True"}
        Else
            Return {"", "", "", "False"}
        End If
    End Function

    ''' <summary>
    ''' Shows the login window and builds a CloudServices for the URL entered there. The ByRef
    ''' username and passwort are overwritten only after that login succeeds; on cancel or failure
    ''' they keep their old values and Nothing is returned.
    ''' </summary>
    Public Shared Function GetCloudServicesFromLoginDialog(ByRef username As String, ByRef passwort As String, Optional ByVal pOwner As System.Windows.Window = Nothing) As CloudServices

        Dim p_LoginWindow As New FLoginDialog()
        If (pOwner IsNot Nothing) Then
            p_LoginWindow.Owner = pOwner
            p_LoginWindow.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        End If
        Dim p_DialogResult As System.Nullable(Of Boolean) = p_LoginWindow.ShowDialog
        If (p_DialogResult.HasValue AndAlso p_DialogResult) Then
            Dim p_CloudService As New CloudServices(p_LoginWindow.GetCloudUrl())
            If (p_CloudService.Login(p_LoginWindow.GetUsername(), p_LoginWindow.GetPasswort(), "")) Then
                username = p_LoginWindow.GetUsername()
                passwort = p_LoginWindow.GetPasswort()

                Return p_CloudService
            End If
        End If

        Return Nothing
    End Function

    Public Shared Async Function UploadFileAsyncWithProgressBar(cloudService As CloudServices, doc As Byte(), hid As String, docname As String, kurzinfo As String, docCat As Integer, docWid As Integer, Optional aktenzeichnung As String = "", Optional doZipCompress As Boolean = False) As Task(Of Integer)
        ' The service turns the raw bytes into a Document for the HID, category and word,
        ' optionally zip-compressed. The metadata below is filled in before upload, and docname
        ' goes into Name, Label and Bezeichnung alike.
        Dim p_Document As Document = cloudService.toTORTERIODoc(doc, hid, docCat, docWid, doZipCompress)

        Dim progressWindow As FProgressBarWindow = New FProgressBarWindow()
        ' The handler ignores the docId argument, so any progress event the service raises while
        ' it is attached moves this window's bar.
        Dim progressHandler = Sub(docId As Integer, progress As Double) progressWindow.SetCurrentProgress(progress)
        p_Document.Name = docname
        p_Document.Label = docname
        p_Document.Bezeichnung = docname
        p_Document.Kurzinfo = kurzinfo
        p_Document.Aktenzeichnung = aktenzeichnung

        ' The handler is attached before the upload starts so early progress reaches the window.
        ' It is removed afterwards, also when the upload fails, so later transfers on the same
        ' service do not update a closed window.
        AddHandler cloudService.ProgressChanged, progressHandler
        progressWindow.Show()
        Try
            ' The Finally block runs only after the awaited upload has finished or thrown, so the
            ' window stays open for the whole transfer. The returned integer is whatever
            ' UploadAsync yields.
            Return Await cloudService.UploadAsync(p_Document)
        Finally
            RemoveHandler cloudService.ProgressChanged, progressHandler
            progressWindow.Close()
        End Try
    End Function

    ''' <summary>
    ''' Downloads a document by id while the progress window is shown, using the same handler
    ''' pattern as the upload.
    ''' </summary>
    Public Shared Async Function DownloadFileAsyncWithProgressBar(cloudService As CloudServices, tdocId As Integer) As Task(Of Document)
        Dim progressWindow As FProgressBarWindow = New FProgressBarWindow()
        Dim progressHandler = Sub(docId As Integer, progress As Double) progressWindow.SetCurrentProgress(progress)
        ' Attached before the download and removed after it, also when it fails, so only this
        ' transfer drives the window.
        AddHandler cloudService.ProgressChanged, progressHandler
        progressWindow.Show()
        Try
            Return Await cloudService.DownloadAsync(tdocId)
        Finally
            RemoveHandler cloudService.ProgressChanged, progressHandler
            progressWindow.Close()
        End Try
    End Function
End Class
