Imports System.Diagnostics.Contracts
Imports System.IO
Imports System.Net
Imports System.Net.Http

Friend Class StreamContentWithProgress
    Inherits HttpContent
    ''' <summary>
    ''' Creates a new instance of the <see cref = "StreamContentWithProgress" /> class.
    ''' </summary>
    ''' <param name = "stream">The content used to initialize the <see cref = "StreamContentWithProgress" />.</param>
    Public Sub New(stream As Stream, bufferSize As Integer, cloud As CloudServices, id As Integer)
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If

        If cloud Is Nothing Then
            Throw New ArgumentNullException(NameOf(cloud))
        End If

        If bufferSize <= 0 Then
            Throw New ArgumentOutOfRangeException("bufferSize")
        End If
        cloudService = cloud
        Me.content = stream
        Me.bufferSize = bufferSize
        progressId = id
    End Sub

    Protected Overrides Function SerializeToStreamAsync(stream As Stream, context As TransportContext) As Task
        Contract.Assert(stream IsNot Nothing)

        ' This runs before Task.Run, so a second send of a non-seekable stream throws to the
        ' caller rather than inside the task.
        PrepareContent()

        Return Task.Run(Sub() DoSerialize(stream))
    End Function

    Private Sub DoSerialize(stream As Stream)
        ' The bound in a VB array declaration is the upper index, so this buffer holds bufferSize
        ' + 1 bytes.
        Dim buffer As Byte() = New Byte(bufferSize) {}
        Dim size As Long = content.Length

        Dim pos As Long = 0

        Using content
            Dim length As Integer = -1
            Do
                length = content.Read(buffer, 0, buffer.Length)
                If length > 0 Then
                    stream.Write(buffer, 0, length)
                    pos += length
                    ' Long / Long yields a Double, so this reports a fraction: after 512 of 2048
                    ' bytes it is 0.25.
                    cloudService.RaiseProgressEvent(progressId, pos / size)
                End If
            Loop While length > 0
        End Using
    End Sub

    ''' <summary>
    ''' Returning True lets the request carry a fixed Content-Length equal to the stream length.
    ''' </summary>
    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
        length = content.Length
        Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            content.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub PrepareContent()
        If contentConsumend Then
            ' If the content needs to be written to a target stream a 2nd time, then the stream must support
            ' seeking (e.g. a FileStream), otherwise the content cannot be written a 2nd time.
            If content.CanSeek Then
                ' Reset the stream position to 0 so the stream can be copied a 2nd time if necessary.
                content.Position = 0
            Else
                Throw New InvalidOperationException("SR.net_http_content_stream_already_read")
            End If
        End If

        ' The first send never rewinds, so it starts from the stream's current position.
        contentConsumend = True
    End Sub

    Private ReadOnly content As Stream
    Private ReadOnly bufferSize As Integer
    Private contentConsumend As Boolean
    Private ReadOnly cloudService As CloudServices
    Private ReadOnly progressId As Integer
End Class
