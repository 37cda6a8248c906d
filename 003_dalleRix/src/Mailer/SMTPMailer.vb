' Sends one mail message per call through the System.Web.Mail SMTP classes. The constructor sets
' SmtpMail.SmtpServer, which is shared and so applies to every sender in the process. If that
' fails, the constructor clears a ready flag that SendMail checks first.
Namespace Mailer

    Public Class SMTPMailer
        Private m_Ready As Boolean = True

        Public Sub New(ByVal SMTPSrvName As String)
            Try
                Web.Mail.SmtpMail.SmtpServer = SMTPSrvName
            Catch er As Exception
                m_Ready = False
            End Try

        End Sub

        Public Function SendMail(ByVal sTo As String, ByVal sFrom As String, _
                                 ByVal sSubject As String, ByVal sBody As String, _
                                 ByVal copyToSelf As Boolean, ByVal mailFmt As System.Web.Mail.MailFormat) As Boolean
            Dim ex As Exception

            If Not m_Ready Then Return False

            Try
                Dim mailMsg As New Web.Mail.MailMessage
                With mailMsg
                    .To = sTo
                    .From = sFrom
                    .Subject = sSubject
                    .Body = sBody
                    .BodyFormat = mailFmt
                    ' The sender also receives a copy as Cc when requested.
                    If copyToSelf Then .Cc = sFrom
                End With
                Web.Mail.SmtpMail.Send(mailMsg)
            Catch ex
                Return False
            End Try

            Return True
        End Function

    End Class
End Namespace
