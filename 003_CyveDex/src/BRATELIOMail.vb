' Sends one HTML mail through the CDO.Message COM object, using SMTP settings that callers place
' in the module's public G_SMTP fields beforehand. A numeric setting of -1 or an empty text
' setting means unset. In that case the send method falls back to 2 and the port to 25, while
' authentication, password and SSL are left out. BRATELIOSendMail writes and commits the
' configuration, then fills recipients, sender, subject, body and attachments, and sends; any
' error is rethrown to the caller.
Imports System.Runtime.InteropServices

Public Module BRATELIOMail

    ''' <summary>
    ''' Windows wininet call that fills its flags argument with connection-state bits; the constants
    ''' below are those bits.
    ''' </summary>
    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (
                                                          ByRef lpdwFlags As Integer,
                                                          ByVal dwReserved As Integer
                                                        ) As Integer
    Private Const INTERNET_CONNECTION_MODEM = 1
    Private Const INTERNET_CONNECTION_LAN = 2
    Private Const INTERNET_CONNECTION_PROXY = 4
    Private Const INTERNET_CONNECTION_OFFLINE = 32
    Private Const INTERNET_CONNECTION_CONFIGURED = 64
    Private Const INTERNET_RAS_INSTALLED = 16

    Private Const cdoSendUsingMethod As String = "http://schemas.microsoft.com/cdo/configuration/sendusing"
    Private Const cdoSMTPServer As String = "http://schemas.microsoft.com/cdo/configuration/smtpserver"
    Private Const cdoSMTPServerPort As String = "http://schemas.microsoft.com/cdo/configuration/smtpserverport"
    Private Const cdoSchema As String = "http://schemas.microsoft.com/cdo/configuration/"

    ''' <summary>
    ''' Shared by every send; -1 leaves a numeric setting unset, so the function applies its default
    ''' or skips the field.
    ''' </summary>
    Public G_SMTPSendUsing As Long = -1
    Public G_SMTPPort As Long = -1
    Public G_SMTPAuthenticate As Long = -1
    Public G_SMTPSSL As Long = -1
    Public G_SMTPPW As String = ""
    Public G_SMTPServer As String = ""
    Public G_SMTPSender As String = ""
    ''' <summary>
    ''' Returns True once the message is sent; on any failure the exception propagates instead, so
    ''' False is never returned.
    ''' </summary>
    Public Function BRATELIOSendMail(ByVal sTo As String,
                               ByVal sSubject As String,
                               ByVal sTextBody As String,
                               Optional sCC As String = "",
                               Optional ByVal sAttachment As String = "",
                               Optional sFrom As String = "") As Boolean
        Dim i As Integer
        Dim cdomsg, cdoconf
        Dim tmpvar As Object

        Try
            cdomsg = CreateObject("CDO.Message")
            cdoconf = cdomsg.Configuration.Fields

            ' 2 is the CDO value for sending through a network SMTP server.
            If G_SMTPSendUsing >= 0 Then
                cdoconf.item(cdoSendUsingMethod) = G_SMTPSendUsing
            Else
                cdoconf.item(cdoSendUsingMethod) = 2
            End If
            cdoconf.item(cdoSMTPServer) = G_SMTPServer
            If G_SMTPPort >= 0 Then
                cdoconf.item(cdoSMTPServerPort) = G_SMTPPort
            Else
                cdoconf.item(cdoSMTPServerPort) = 25
            End If
            If G_SMTPAuthenticate >= 0 Then
                cdoconf.item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = G_SMTPAuthenticate
            End If
            ' The login name and the From address set below both take sFrom when it is given, else
            ' G_SMTPSender.
            cdoconf.item("http://schemas.microsoft.com/cdo/configuration/sendusername") = _
             IIf(sFrom <> "", sFrom, G_SMTPSender)
            If G_SMTPPW <> "" Then
                cdoconf.item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = G_SMTPPW
            End If
            ' A value of zero or more is written as set: 1 sends with SSL, 0 without.
            If G_SMTPSSL >= 0 Then
                cdoconf.item("http://schemas.microsoft.com/cdo/configuration/smtpusessl") = G_SMTPSSL
            End If
            ' Update commits the field values to the message configuration, so it has to run
            ' before the message is sent.
            cdoconf.Update()
            cdoconf = Nothing
            cdomsg.To = sTo
            If sCC <> "" Then
                cdomsg.CC = sCC
            End If
            cdomsg.From = IIf(sFrom <> "", sFrom, G_SMTPSender)
            cdomsg.Subject = sSubject
            ' The body text is sent as HTML, and the plain-text part is cleared.
            cdomsg.TextBody = ""
            cdomsg.HtmlBody = sTextBody
            If sAttachment <> "" Then
                ' A semicolon list is split, and each trimmed path is attached only if Dir finds
                ' it, so "a.pdf; b.txt" tries a.pdf and b.txt; a single path is attached without
                ' that check.
                If InStr(1, sAttachment, ";") > 0 Then
                    tmpvar = Split(sAttachment, ";")
                    For i = LBound(tmpvar) To UBound(tmpvar)
                        If Len(Dir(Trim(tmpvar(i)))) > 0 Then
                            cdomsg.AddAttachment(Trim(tmpvar(i)))
                        End If
                    Next i
                Else
                    cdomsg.AddAttachment(sAttachment)
                End If
            End If
            cdomsg.send()
            cdomsg = Nothing
            BRATELIOSendMail = True
        Catch
            Throw
        End Try

    End Function

End Module
