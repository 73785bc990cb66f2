Imports System.Net.Mail
Imports OBRIVIA.Data

Namespace OBRIVIA.Mails
    ''' <summary>Sends mail with System.Net.Mail; the messages are written to the pickup folder that the
    ''' OBRIVIA.MailPickup setting names (relative to the application's folder), as a mail server would take them.</summary>
    Public NotInheritable Class Mail
        ''' <summary>Sends an HTML mail (with a plain-text alternative when given) to one or more ";"-separated
        ''' addresses; the sender is OBRIVIA.MailFrom when none is given. False when it could not be sent.</summary>
        Public Shared Function SendTemplateMail(mailTo As String, subject As String, htmlBody As String, textBody As String, mailFrom As String,
                                                Optional attachments As List(Of Attachment) = Nothing, Optional replyTo As String = Nothing,
                                                Optional linkedResources As List(Of LinkedResource) = Nothing, Optional priority As Object = Nothing,
                                                Optional headers As Dictionary(Of String, String) = Nothing, Optional cc As String = Nothing,
                                                Optional bcc As String = Nothing, Optional token As Object = Nothing) As Boolean
            Try
                ' The Using block disposes the message once it is sent or fails, and
                ' MailMessage.Dispose also disposes the attachments, alternate views and linked
                ' resources added to it, so callers cannot reuse the objects they passed in.
                Using message As New MailMessage()
                    ' An empty mailFrom counts the same as Nothing. The sender then comes from the
                    ' OBRIVIA.MailFrom setting, and from "noreply@localhost" when that setting is
                    ' absent.
                    message.From = New MailAddress(If(String.IsNullOrEmpty(mailFrom), ApplicationSettings.Value("OBRIVIA.MailFrom", "noreply@localhost"), mailFrom))
                    For Each address In Split(mailTo)
                        message.To.Add(address)
                    Next
                    For Each address In Split(cc)
                        message.CC.Add(address)
                    Next
                    For Each address In Split(bcc)
                        message.Bcc.Add(address)
                    Next
                    ' Reply-to is added as one address and is not split, so a list here would be
                    ' parsed as a single address.
                    If Not String.IsNullOrEmpty(replyTo) Then message.ReplyToList.Add(replyTo)
                    message.Subject = subject
                    message.Body = htmlBody
                    message.IsBodyHtml = True
                    ' The plain-text view is added only when it differs from the HTML, so passing
                    ' the same string for both yields a single HTML body.
                    If Not String.IsNullOrEmpty(textBody) AndAlso textBody <> htmlBody Then
                        message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(textBody, Nothing, "text/plain"))
                    End If
                    ' With linked resources, the HTML is also added as an alternate view that
                    ' carries them. It comes after the text view, and a multipart/alternative
                    ' reader prefers the last part it can show.
                    If linkedResources IsNot Nothing Then
                        Dim view = AlternateView.CreateAlternateViewFromString(htmlBody, Nothing, "text/html")
                        linkedResources.ForEach(Sub(r) view.LinkedResources.Add(r))
                        message.AlternateViews.Add(view)
                    End If
                    If attachments IsNot Nothing Then attachments.ForEach(Sub(a) message.Attachments.Add(a))
                    If headers IsNot Nothing Then
                        For Each header In headers
                            message.Headers.Add(header.Key, header.Value)
                        Next
                    End If
                    ' The setting is combined with the application's base folder. Path.Combine
                    ' returns the setting unchanged when it is a rooted path, so an absolute
                    ' folder can be configured.
                    Dim folder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ApplicationSettings.Value("OBRIVIA.MailPickup", "mail"))
                    ' CreateDirectory does nothing when the folder already exists. Pickup delivery
                    ' needs the folder to exist before Send.
                    IO.Directory.CreateDirectory(folder)
                    ' With SpecifiedPickupDirectory, Send writes the message as a file into the
                    ' folder and opens no network connection.
                    Using client As New SmtpClient() With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder}
                        client.Send(message)
                    End Using
                End Using
                ' True means only that the file was written; whatever later reads the folder does
                ' the actual delivery.
                Return True
            Catch ex As Exception
                ' Every failure, including a malformed address, is logged with the recipient
                ' string and reported as False, so no exception reaches the caller.
                Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.Error, "Mail", "", "", "Send", "SendTemplateMail", "", "", mailTo)
                Return False
            End Try
        End Function

        Private Shared Function Split(addresses As String) As IEnumerable(Of String)
            Return If(addresses, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) a.Trim())
        End Function
    End Class
End Namespace

Namespace Config
    ''' <summary>The application's settings (OBRIVIA.Environment.AppSettings) as the Config namespace hands them out.</summary>
    Public Module Configuration
        ''' <summary>
        ''' One shared view is created with the module and handed to every caller.
        ''' </summary>
        Public ReadOnly Property AppSettings As New AppSettingsView()
    End Module

    ''' <summary>
    ''' Holds no state; every call reads OBRIVIA.Environment.AppSettings at the moment of the call.
    ''' </summary>
    Public Class AppSettingsView
        Public Function Contains(key As String) As Boolean
            Return OBRIVIA.Environment.AppSettings.Contains(key)
        End Function

        ''' <summary>
        ''' As the default property, this lets callers write Configuration.AppSettings("key").
        ''' </summary>
        Default Public ReadOnly Property Item(key As String) As OBRIVIA.Environment.AppSetting
            Get
                Return OBRIVIA.Environment.AppSettings.Item(key)
            End Get
        End Property
    End Class
End Namespace
