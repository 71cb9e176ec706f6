' Stand-in for the Chilkat component (XML, HTTP and mail), which no package registry serves. It
' holds only the members that libBIMLClient calls, written from those callers: Xml on System.Xml,
' Http on System.Net, MailMan and Email on System.Net.Mail. UnlockComponent refuses every code.

Namespace Chilkat

    ''' <summary>
    ''' One element of a loaded document; a new object becomes the root element once it loads a
    ''' file.
    ''' </summary>
    Public Class Xml
        Private m_element As XmlElement

        Public Sub New()
        End Sub

        Private Sub New(ByVal element As XmlElement)
            m_element = element
        End Sub

        Private Shared Function Wrap(ByVal element As XmlElement) As Xml
            If element Is Nothing Then Return Nothing
            Return New Xml(element)
        End Function

        Public Function LoadXmlFile(ByVal path As String) As Boolean
            Dim doc As New XmlDocument
            Try
                Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    doc.Load(stream)
                End Using
            Catch ex As Exception
                Return False
            End Try
            m_element = doc.DocumentElement
            Return True
        End Function

        Public Function SaveXml(ByVal path As String) As Boolean
            Try
                m_element.OwnerDocument.Save(path)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The first element named tag, in document order over this element and its descendants,
        ''' that comes after the element of after; from the start when after is not in this tree.
        ''' </summary>
        Public Function SearchForTag(ByVal after As Xml, ByVal tag As String) As Xml
            Dim elements As List(Of XmlElement) = m_element.SelectNodes("descendant-or-self::*").Cast(Of XmlElement).ToList()
            Dim start As Integer = 0
            If after IsNot Nothing Then start = elements.IndexOf(after.m_element) + 1
            Return Wrap(elements.Skip(start).FirstOrDefault(Function(e) e.Name = tag))
        End Function

        Public Function FindChild(ByVal tag As String) As Xml
            Return Wrap(m_element(tag))
        End Function

        Public Function GetChildContent(ByVal tag As String) As String
            Dim child As Xml = FindChild(tag)
            If child Is Nothing Then Return ""
            Return child.Content
        End Function

        Public Property Content As String
            Get
                Return m_element.InnerText
            End Get
            Set(ByVal value As String)
                m_element.InnerText = value
            End Set
        End Property

        Public Function GetParent() As Xml
            Return Wrap(TryCast(m_element.ParentNode, XmlElement))
        End Function

        Public Function NextSibling() As Xml
            Dim node As XmlNode = m_element.NextSibling
            Do Until node Is Nothing OrElse TypeOf node Is XmlElement
                node = node.NextSibling
            Loop
            Return Wrap(node)
        End Function

        ''' <summary>
        ''' Replaces everything below this element by its deflated, base64 text.
        ''' </summary>
        Public Sub ZipTree()
            Dim buffer As New MemoryStream
            Using deflate As New DeflateStream(buffer, CompressionMode.Compress)
                Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(m_element.InnerXml)
                deflate.Write(bytes, 0, bytes.Length)
            End Using
            m_element.InnerText = Convert.ToBase64String(buffer.ToArray())
        End Sub

        ''' <summary>
        ''' Expands what ZipTree compressed; an element that holds elements, or text that is not
        ''' compressed, is left as it is.
        ''' </summary>
        Public Sub UnzipTree()
            If m_element.SelectSingleNode("*") IsNot Nothing Then Exit Sub
            Try
                Using deflate As New DeflateStream(New MemoryStream(Convert.FromBase64String(m_element.InnerText)), CompressionMode.Decompress)
                    m_element.InnerXml = New StreamReader(deflate, Text.Encoding.UTF8).ReadToEnd()
                End Using
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Public Class Http
        Public Property LastStatus As Integer

        ''' <summary>
        ''' No key is made for the component, so every code is refused.
        ''' </summary>
        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return False
        End Function

        Public Function Download(ByVal url As String, ByVal path As String) As Boolean
            Try
                Using client As New WebClient
                    client.DownloadFile(url, path)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function QuickGetStr(ByVal url As String) As String
            Try
                Using response As HttpWebResponse = WebRequest.Create(url).GetResponse()
                    LastStatus = response.StatusCode
                    Return New StreamReader(response.GetResponseStream()).ReadToEnd()
                End Using
            Catch ex As WebException
                If ex.Response IsNot Nothing Then LastStatus = CType(ex.Response, HttpWebResponse).StatusCode
                Return Nothing
            End Try
        End Function
    End Class

    Public Class MailMan
        Public Property SmtpHost As String
        Public Property SmtpUsername As String
        Public Property SmtpPassword As String
        Public Property SmtpPort As Integer = 25
        ''' <summary>Seconds.</summary>
        Public Property ConnectTimeout As Integer = 30

        ''' <summary>
        ''' No key is made for the component, so every code is refused.
        ''' </summary>
        Public Function UnlockComponent(ByVal code As String) As Boolean
            Return False
        End Function

        Public Function SendEmail(ByVal email As Email) As Boolean
            Try
                Using message As New MailMessage, client As New SmtpClient(SmtpHost, SmtpPort)
                    message.From = New MailAddress(email.FromAddress, email.FromName)
                    email.Recipients.ForEach(AddressOf message.To.Add)
                    message.Subject = email.Subject
                    message.Body = email.PlainTextBody
                    message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(email.HtmlBody, Nothing, "text/html"))
                    For Each attachment As KeyValuePair(Of String, Byte()) In email.Attachments
                        message.Attachments.Add(New Attachment(New MemoryStream(attachment.Value), attachment.Key))
                    Next
                    client.Timeout = ConnectTimeout * 1000
                    If SmtpUsername <> "" Then client.Credentials = New NetworkCredential(SmtpUsername, SmtpPassword)
                    client.Send(message)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    Public Class Email
        Public Property Subject As String
        Public Property FromAddress As String
        Public Property FromName As String
        Friend HtmlBody As String
        Friend PlainTextBody As String
        Friend Recipients As New List(Of MailAddress)
        ''' <summary>File name and content of each attachment.</summary>
        Friend Attachments As New List(Of KeyValuePair(Of String, Byte()))

        Public Sub SetHtmlBody(ByVal html As String)
            HtmlBody = html
        End Sub

        Public Sub AddPlainTextAlternativeBody(ByVal text As String)
            PlainTextBody = text
        End Sub

        Public Sub AddTo(ByVal name As String, ByVal address As String)
            Recipients.Add(New MailAddress(address, name))
        End Sub

        Public Function AddFileAttachment(ByVal path As String) As String
            Attachments.Add(New KeyValuePair(Of String, Byte())(IO.Path.GetFileName(path), File.ReadAllBytes(path)))
            Return IO.Path.GetFileName(path)
        End Function

        ''' <summary>
        ''' Replaces the attachments by one zip file of that name that holds them.
        ''' </summary>
        Public Function ZipAttachments(ByVal zipName As String) As Boolean
            Dim buffer As New MemoryStream
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create)
                For Each attachment As KeyValuePair(Of String, Byte()) In Attachments
                    Using entry As Stream = zip.CreateEntry(attachment.Key).Open()
                        entry.Write(attachment.Value, 0, attachment.Value.Length)
                    End Using
                Next
            End Using
            Attachments = New List(Of KeyValuePair(Of String, Byte())) From {New KeyValuePair(Of String, Byte())(zipName, buffer.ToArray())}
            Return True
        End Function
    End Class

End Namespace
