' Stand-in for CDO (Collaboration Data Objects, ProgId "CDO.Message"), which BRATELIOSendMail creates
' through CreateObject. Sends through System.Net.Mail: to the configured SMTP server and port, or,
' when the send-using field is 1, as a mail file into the pickup folder (the pickup-directory field,
' or else the folder given as SMTP server). Compiled into the programs
' that send mail (see README).
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Namespace Global.CdoStandIn
    ''' <summary>Configuration fields, by their CDO schema names.</summary>
    Public Class CdoFields
        Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                Return If(m_Values.TryGetValue(name, v), v, Nothing)
            End Get
            Set(value As Object)
                m_Values(name) = value
            End Set
        End Property
        ''' <summary>
        ''' Update does nothing here because field values take effect as soon as they are set. In
        ''' CDO, changed fields apply only once Update is called.
        ''' </summary>
        Public Sub Update()
        End Sub
    End Class

    Public Class CdoConfiguration
        Public ReadOnly Property Fields As New CdoFields
    End Class

    <ProgId("CDO.Message")>
    Public Class CdoMessage
        Private Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"
        Private ReadOnly m_Attachments As New List(Of String)
        Public ReadOnly Property Configuration As New CdoConfiguration
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property From As String = ""
        Public Property Subject As String = ""
        Public Property TextBody As String = ""
        Public Property HtmlBody As String = ""

        Public Sub AddAttachment(path As String)
            m_Attachments.Add(path)
        End Sub

        Public Sub Send()
            Dim f = Configuration.Fields
            Using mail As New MailMessage With {.From = New MailAddress(From), .Subject = Subject}
                For Each a In [To].Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    mail.To.Add(a.Trim())
                Next
                For Each a In CC.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    mail.CC.Add(a.Trim())
                Next
                ' When HtmlBody is set, TextBody is dropped and only the HTML is sent. CDO, unlike
                ' this stub, sends the HTML together with a text part as multipart/alternative.
                mail.IsBodyHtml = HtmlBody <> ""
                mail.Body = If(HtmlBody <> "", HtmlBody, TextBody)
                For Each a In m_Attachments
                    mail.Attachments.Add(New Attachment(a))
                Next
                Using client As New SmtpClient()
                    If CInt(If(f(Schema & "sendusing"), 2)) = 1 Then
                        client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        client.PickupDirectoryLocation = CStr(If(f(Schema & "smtpserverpickupdirectory"), f(Schema & "smtpserver")))
                    Else
                        client.Host = CStr(f(Schema & "smtpserver"))
                        client.Port = CInt(If(f(Schema & "smtpserverport"), 25))
                        client.EnableSsl = CInt(If(f(Schema & "smtpusessl"), 0)) = 1
                        If CInt(If(f(Schema & "smtpauthenticate"), 0)) = 1 Then
                            client.Credentials = New Net.NetworkCredential(CStr(f(Schema & "sendusername")), CStr(f(Schema & "sendpassword")))
                        End If
                    End If
                    client.Send(mail)
                End Using
            End Using
        End Sub
    End Class
End Namespace
