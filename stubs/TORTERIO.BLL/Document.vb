' Stand-in for the outside assembly TORTERIO.BLL: the document that the cloud stores, with the
' members that CloudServices, Dialogs and the server stand-in use.
Namespace Documents
    Public Class Document
        Public Property ID As Integer
        Public Property HID As String
        Public Property DocCat As Integer
        Public Property DocWid As Integer
        Public Property CRDAT As DateTime
        Public Property Name As String = ""
        Public Property Label As String = ""
        Public Property Bezeichnung As String = ""
        Public Property Kurzinfo As String = ""
        Public Property Aktenzeichnung As String = ""
        Public Property Ext As String = ""
        Public Property Data As Byte()
    End Class
End Namespace
