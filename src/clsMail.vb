Imports System.Net
Imports System.Net.Mail

Public Class clsMail
    ''' <summary>
    ''' SMTP_Envio may end in ":port", for example host:587; without one, EnviarEmail uses port 25.
    ''' </summary>
    Public SMTP_Envio As String = ""
    Public SMTP_User As String = ""
    Public SMTP_Senha As String = ""
    Public SMTP_NameUser As String = ""
    Public FileMSG As String = ""
    Public Assunto As String = ""
    Public Mensagem As String = ""
    Public MsgIsHTML As Boolean = False

    Private m_TO As New List(Of String)
    Private m_CC As New List(Of String)
    Private m_Anexos As New List(Of String)

    Public Sub AddTO(ByVal sEmails As String)
        AddLista(m_TO, sEmails)
    End Sub

    Public Sub AddCC(ByVal sEmails As String)
        AddLista(m_CC, sEmails)
    End Sub

    Public Sub AddFileAttach(ByVal sFicheiro As String)
        ' Blank names are skipped and the rest are trimmed; whether the file exists is checked
        ' only when Attachment opens it during sending.
        If ("" & sFicheiro).Trim.Length > 0 Then m_Anexos.Add(sFicheiro.Trim)
    End Sub

    Private Sub AddLista(ByVal Lista As List(Of String), ByVal sEmails As String)
        ' Commas and semicolons both separate addresses, so "a@x; ,b@y" adds two entries; blanks
        ' are dropped.
        For Each s As String In ("" & sEmails).Split(New Char() {";"c, ","c})
            If s.Trim.Length > 0 Then Lista.Add(s.Trim)
        Next
    End Sub

    ' Envia a mensagem; em caso de falha devolve False e o erro fica em Mensagem.
    Public Function EnviarEmail() As Boolean
        Try
            Dim sHost As String = ("" & SMTP_Envio).Trim
            Dim iPorta As Integer = 25
            Dim i As Integer = sHost.LastIndexOf(":"c)
            ' i > 0 means a colon at position 0 is not read as a port. Text after the colon that
            ' is not a number makes CInt throw, and that ends in a False result.
            If i > 0 Then
                iPorta = CInt(sHost.Substring(i + 1))
                sHost = sHost.Substring(0, i)
            End If

            Dim sUser As String = ("" & SMTP_User).Trim
            ' The login name is the sender only if it contains "@"; otherwise a fixed local
            ' address is used.
            Dim sDe As String = IIf(sUser.Contains("@"), sUser, "saft@localhost")
            Dim sCorpo As String = "" & Mensagem
            ' The file body is used only when Mensagem is empty. A missing file leaves the body
            ' empty, and the mail is still sent.
            If sCorpo.Length = 0 And ("" & FileMSG).Length > 0 Then
                If IO.File.Exists(FileMSG) Then sCorpo = IO.File.ReadAllText(FileMSG, Text.Encoding.Default)
            End If

            Using oMsg As New MailMessage()
                oMsg.From = New MailAddress(sDe, "" & SMTP_NameUser)
                For Each s As String In m_TO
                    oMsg.To.Add(s)
                Next
                For Each s As String In m_CC
                    oMsg.CC.Add(s)
                Next
                oMsg.Subject = "" & Assunto
                oMsg.SubjectEncoding = Text.Encoding.UTF8
                oMsg.Body = sCorpo
                ' UTF8Encoding(False) encodes the body as UTF-8 without a byte-order mark.
                oMsg.BodyEncoding = New Text.UTF8Encoding(False)
                oMsg.IsBodyHtml = MsgIsHTML
                For Each s As String In m_Anexos
                    oMsg.Attachments.Add(New Attachment(s))
                Next

                ' Mono's MailMessage does not close its attachments' files, so they are closed here.
                Try
                    Using oSmtp As New SmtpClient(sHost, iPorta)
                        oSmtp.EnableSsl = False
                        ' Credentials are set only when a login name is given; otherwise the mail
                        ' is sent without authentication.
                        If sUser.Length > 0 Then oSmtp.Credentials = New NetworkCredential(sUser, "" & SMTP_Senha)
                        oSmtp.Send(oMsg)
                    End Using
                Finally
                    For Each oAnexo As Attachment In oMsg.Attachments
                        oAnexo.Dispose()
                    Next
                End Try
            End Using
            Return True
        Catch ex As Exception
            Mensagem = ex.Message
            ' The inner message is added in brackets, as "outer (inner)", and it replaces any body
            ' text held in Mensagem.
            If ex.InnerException IsNot Nothing Then Mensagem &= " (" & ex.InnerException.Message & ")"
            Return False
        End Try
    End Function
End Class
