''' <summary>
''' A local SMTP listener on 127.0.0.1 that answers every command with success and keeps each
''' mail it takes.
''' </summary>
Public Class SmtpListener
    Implements IDisposable

    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Messages As New BlockingCollection(Of MimeMessage)

    Public Sub New()
        m_listener.Start()
        Dim oThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Try
            Do
                Using oClient As TcpClient = m_listener.AcceptTcpClient(), oReader As New StreamReader(oClient.GetStream()), oWriter As New StreamWriter(oClient.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    oWriter.WriteLine("220 ready")
                    Dim strLine As String = oReader.ReadLine()
                    Do Until strLine Is Nothing OrElse strLine.StartsWith("QUIT")
                        If strLine.StartsWith("DATA") Then
                            oWriter.WriteLine("354 send")
                            Dim oData As New System.Text.StringBuilder
                            strLine = oReader.ReadLine()
                            Do Until strLine = "."
                                oData.Append(strLine).Append(vbCrLf)
                                strLine = oReader.ReadLine()
                            Loop
                            Messages.Add(MimeMessage.Load(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(oData.ToString()))))
                        End If
                        oWriter.WriteLine("250 ok")
                        strLine = oReader.ReadLine()
                    Loop
                    oWriter.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As SocketException
            ' Dispose stopped the listener.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Stop()
    End Sub

End Class
