' Finishes a SAF-T run: it compresses the generated file into a ZIP on a BackgroundWorker, can
' email the result, can submit the file to AT through a Java command-line client written into a
' batch file, and records real submissions in the SAFTEnvioAT table. The ZIP path runs from
' ExecutarCriarZIP to DoSaveZipFile on the worker thread. Ionic SaveProgress callbacks are
' marshalled back to the UI thread, and SaveCompleted arms TimerTarefa, whose tick runs
' ConcluirFaseFinal and then ConcluirProcesso. m_MensagemFinal collects text from every step and
' is shown once at the end. BeginProcesso and ConcluirProcesso bracket a run by setting the
' buttons, bars and the bWorkNow/bInterrompe flags.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Xml.Schema
Imports System.Text
Imports System.ComponentModel
Imports SAFTv302.Cyraren

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    Private Sub ChkParcial_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkParcial.CheckedChanged
        ' The day picker can be used only while a partial export is selected.
        DoDia.Enabled = ChkParcial.Checked
    End Sub

    Private Sub DisplayResults(ByVal Text As String)
        ' Forwards to DisplayStatus, so ZIP progress lines and error lines land in the same Info
        ' box.
        DisplayStatus(Text)
    End Sub

    ''' <summary>
    ''' Puts the newest message on top of Info, so the log reads newest-first.
    ''' </summary>
    Private Sub DisplayStatus(ByVal s As String)
        With Info
            ' An empty or whitespace-only box is replaced outright, so the first message has no
            ' trailing blank line.
            If .Text.Trim.Length = 0 Then
                .Text = s
            Else
                .Text = s & vbCrLf & .Text
            End If
            ' Refresh repaints the box at once, so messages show up while long synchronous steps
            ' hold the UI thread.
            .SelectionStart = .Text.Length
            .SelectionLength = 0
            .Refresh()
            .Focus()
        End With
    End Sub

#Region "ZipFile"
    ''' <summary>
    ''' Derives the ZIP name from the SAFT file name, removes any old archive and starts the worker;
    ''' a failed cleanup goes straight to the final phase.
    ''' </summary>
    Private Sub ExecutarCriarZIP()
        Dim i_ZipOk As Boolean
        bZipSucesso = False
        lblOperacao.Text = " Compactar ficheiro SAFT"
        Me.AddInfo("COMPRIMIR FICHEIRO")
        '
        Dim s_FicheiroGerar As String = Trim(NomeFile.Text)
        ' Drops the last four characters, taken to be the extension: "C:\saft\SAFT.xml" becomes
        ' "C:\saft\SAFT" and then "C:\saft\SAFT.zip". This line sits before the Try, so a name
        ' shorter than four characters throws here.
        s_FicheiroGerar = s_FicheiroGerar.Substring(0, s_FicheiroGerar.Length - 4)
        m_FicheiroZIP = s_FicheiroGerar & ".zip"
        DisplayStatus("Comprimir para > " & m_FicheiroZIP)

        Try
            '1º Limpar ficheiro ZIP
            If System.IO.File.Exists(m_FicheiroZIP) Then
                System.IO.File.Delete(m_FicheiroZIP)
            End If
            ' The email step attaches m_FicheiroAnexar, so from here on the ZIP is what gets sent.
            m_FicheiroAnexar = m_FicheiroZIP
            i_ZipOk = True
        Catch ex2 As Exception
            DisplayResults(String.Format("Erro ao limpar ficheiro ZIP : {0}", ex2.Message))
            i_ZipOk = False
            ' The error goes into m_MensagemFinal too, so the closing message box shows it.
            m_MensagemFinal &= vbCrLf & String.Format("Erro ao limpar ficheiro ZIP : {0}", ex2.Message)
        End Try

        ' The counters start at zero because StepArchiveProgress adds to them for each entry.
        If i_ZipOk Then
            _nFilesCompleted = 0
            _totalBytesAfterCompress = 0
            _totalBytesBeforeCompress = 0
            ' A new worker is created for each run, so DoSaveZipFile is attached only once to each
            ' instance. Progress comes from the Ionic SaveProgress event, so the worker's own
            ' progress reporting stays off.
            _backgroundWorker1 = New System.ComponentModel.BackgroundWorker
            AddHandler _backgroundWorker1.DoWork, AddressOf DoSaveZipFile
            With _backgroundWorker1
                .WorkerSupportsCancellation = False
                .WorkerReportsProgress = False
                .RunWorkerAsync()
            End With
        Else
            ' bZipSucesso is still False here, so ConcluirFaseFinal shows the critical message and
            ' sends no email.
            ConcluirFaseFinal()
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Every UI change reaches the form through Invoke, either in the
    ''' progress callbacks or in the Catch below.
    ''' </summary>
    Private Sub DoSaveZipFile(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try

            ' create the ZipFile
            Using Zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile

                ' Zip64 extensions are written only when sizes or counts need them.
                Zip1.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
                ' If the SAFT file is missing, nothing is added and an archive with no entries is
                ' saved, with _entriesToZip set to 0.
                If System.IO.File.Exists(NomeFile.Text) Then
                    ' An empty directory path stores the entry at the root of the archive, without
                    ' the folders of the source path.
                    Zip1.AddFile(NomeFile.Text, "")
                End If

                ' This count becomes BarLista's maximum in SetProgressBars, one step per entry.
                _entriesToZip = Zip1.EntryFileNames.Count

                ' This call should zero out all progress bars
                SetProgressBars()

                ' attach handler for Save progress - to provide UI updates
                AddHandler Zip1.SaveProgress, AddressOf SaveZipProgress

                ' Save raises SaveProgress on this same thread. The Saving_Completed event ends in
                ' SaveCompleted, which is how the UI learns that the ZIP succeeded.
                Zip1.Save(m_FicheiroZIP)
            End Using

        Catch exc1 As Exception
            ' The worker thread may not touch the window: the end is handed over to its thread.
            Me.Invoke(New MethodInvoker(Sub()
                                            DisplayResults(String.Format("Erro enquanto compactava : {0}", exc1.Message))
                                            ConcluirFaseFinal()
                                        End Sub))
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches each Ionic save event by type. Other event types are ignored.
    ''' </summary>
    Private Sub SaveZipProgress(ByVal sender As Object, ByVal e As Ionic.Zip.SaveProgressEventArgs)
        ' 
        If isCanceling Then
            ' Setting Cancel asks Ionic to stop the save when the user has asked to interrupt.
            e.Cancel = True
            Exit Sub
        End If

        Select Case e.EventType
            Case Ionic.Zip.ZipProgressEventType.Saving_AfterWriteEntry
                StepArchiveProgress(e)

            Case Ionic.Zip.ZipProgressEventType.Saving_EntryBytesRead
                StepEntryProgress(e)

            Case Ionic.Zip.ZipProgressEventType.Saving_Completed
                SaveCompleted()
        End Select
    End Sub

    ''' <summary>
    ''' When called from the worker, it re-invokes itself on BarraV's thread through the
    ''' SaveEntryProgress delegate with e as the only argument. Invoke waits, so the worker pauses
    ''' until the UI update is done.
    ''' </summary>
    Private Sub StepArchiveProgress(ByVal e As Ionic.Zip.SaveProgressEventArgs)

        If BarraV.InvokeRequired Then
            BarraV.Invoke(New SaveEntryProgress(AddressOf StepArchiveProgress), New Object() {e})
        Else
            If Not isCanceling Then
                _nFilesCompleted += 1
                BarLista.Value += 1
                ' The compressed and uncompressed sizes add up across entries in the byte totals
                ' reset by ExecutarCriarZIP.
                _totalBytesAfterCompress += e.CurrentEntry.CompressedSize
                _totalBytesBeforeCompress += e.CurrentEntry.UncompressedSize
                ' _LastFileCompress was set by StepEntryProgress while this entry's bytes were
                ' being read.
                DisplayResults(" + " & _LastFileCompress)
                ' Value is set to 1 while Maximum is still large, then Maximum drops to 1. A
                ' Maximum of 1 tells StepEntryProgress to compute a new scale for the next entry.
                BarraV.Value = 1
                BarraV.Maximum = 1
                Me.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The only place that sets bZipSucesso to True. It is marshalled through InfoLista when called
    ''' from the worker.
    ''' </summary>
    Private Sub SaveCompleted()

        If InfoLista.InvokeRequired Then
            InfoLista.Invoke(New MethodInvoker(AddressOf SaveCompleted))
        Else
            DisplayResults("CRIAÇÃO DO FICHEIRO ZIP CONCLUÍDO")
            bZipSucesso = True
            ' Enabling the timer, instead of calling ConcluirFaseFinal here, lets this Invoke
            ' return, so the worker thread is not held while the final message boxes and the email
            ' run.
            TimerTarefa.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Moves the per-entry byte bar. Totals too large for an Int32 bar are scaled down by a power
    ''' of two.
    ''' </summary>
    Private Sub StepEntryProgress(ByVal e As Ionic.Zip.SaveProgressEventArgs)

        If BarLista.InvokeRequired Then
            BarLista.Invoke(New SaveEntryProgress(AddressOf StepEntryProgress), New Object() {e})

        ElseIf Not isCanceling Then
            Dim value As Int32
            ' A Maximum of 1 marks an entry whose scale has not yet been computed, as set by
            ' SetProgressBars or StepArchiveProgress.
            If BarraV.Maximum = 1 Then
                Dim TotalBytesToTransfer As Int64 = e.TotalBytesToTransfer
                Me._progress2MaxFactor = 0

                ' The total is halved until it fits in an Int32, and the halvings are counted. For
                ' 6,000,000,000 bytes: 3,000,000,000 with factor 1, then 1,500,000,000 with factor
                ' 2, which fits.
                While (TotalBytesToTransfer > Int32.MaxValue)
                    TotalBytesToTransfer /= 2
                    Me._progress2MaxFactor += 1
                End While

                If TotalBytesToTransfer < 0 Then TotalBytesToTransfer = TotalBytesToTransfer * -1
                BarraV.Maximum = CType(TotalBytesToTransfer, System.Int32)
            End If
            _LastFileCompress = e.CurrentEntry.FileName
            '
            value = CType(e.BytesTransferred >> Me._progress2MaxFactor, System.Int32)
            ' Clamped so the bar's Value never goes past its Maximum.
            BarraV.Value = IIf(value >= BarraV.Maximum, BarraV.Maximum, value)
            Me.Update()

        End If
    End Sub

    Private Sub TimerTarefa_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTarefa.Tick
        ' The timer is disabled first, so the final phase runs only once per start.
        TimerTarefa.Enabled = False
        ConcluirFaseFinal()
    End Sub

    ''' <summary>
    ''' Called from the worker, so it marshals itself to BarraV's thread. BarraV's Maximum of 1 is
    ''' the marker that StepEntryProgress looks for.
    ''' </summary>
    Private Sub SetProgressBars()
        If BarraV.InvokeRequired Then
            BarraV.Invoke(New MethodInvoker(AddressOf SetProgressBars))
        Else
            BarLista.Value = 0
            BarLista.Maximum = _entriesToZip
            BarLista.Minimum = 0
            BarLista.Step = 1

            BarraV.Value = 0
            BarraV.Minimum = 0
            BarraV.Maximum = 1
            BarraV.Step = 2
        End If
    End Sub

    ''' <summary>
    ''' The information icon shows only when the ZIP succeeded and either no email was asked for or
    ''' the email went out. Email is tried only after a successful ZIP. Every path ends in
    ''' ConcluirProcesso.
    ''' </summary>
    Private Sub ConcluirFaseFinal()
        If bZipSucesso Then
            If chkEmail.Checked Then
                If EnviarFicheiroEmail() Then
                    MsgBox(m_MensagemFinal, MsgBoxStyle.Information, "Gestão do Ficheiro SAF-T")
                Else
                    MsgBox(m_MensagemFinal, MsgBoxStyle.Critical, "Gestão do Ficheiro SAF-T")
                End If
            Else
                MsgBox(m_MensagemFinal, MsgBoxStyle.Information, "Gestão Ficheiro SAF-T")
            End If
        Else
            MsgBox(m_MensagemFinal, MsgBoxStyle.Critical, "Gestão Ficheiro SAF-T")
        End If
        ConcluirProcesso()
    End Sub
#End Region

    ''' <summary>
    ''' Prepares the form for a run. Maximum 0 with Value 0 empties each bar, and the close button
    ''' turns into an interrupt button while bWorkNow is True.
    ''' </summary>
    Private Sub BeginProcesso()
        btn_File.Enabled = False
        'barra P
        With BarraP
            .Value = 0
            .Maximum = 0
        End With
        'barra V
        With BarraV
            .Value = 0
            .Maximum = 0
        End With
        'barra N
        With BarraN
            .Value = 0
            .Maximum = 0
        End With
        ClearValor(lblBarraP)
        ClearValor(lblBarraV)
        ClearValor(lblBarraN)

        lblOperacao.Text = "..."
        LblInfoP.Text = "..."
        btMais.Enabled = False
        btMenos.Enabled = False
        btn_Saft.Enabled = False
        With btn_Close
            .Enabled = True
            .Text = "Interromper"
        End With
        bWorkNow = True
        bInterrompe = False
    End Sub

    ''' <summary>
    ''' Undoes BeginProcesso once a run has finished: the bars empty, their labels show values again
    ''' and the close button goes back to "Fechar".
    ''' </summary>
    Private Sub ConcluirProcesso()
        lblOperacao.Text = "..."
        LblInfoP.Text = "..."
        'barra P
        With BarraP
            .Value = 0
            .Maximum = 0
        End With
        'barra V
        With BarraV
            .Value = 0
            .Maximum = 0
        End With
        'barra N
        With BarraN
            .Value = 0
            .Maximum = 0
        End With
        MostraValor(lblBarraP)
        MostraValor(lblBarraV)
        MostraValor(lblBarraN)
        With btn_Close
            .Enabled = True
            .Text = "Fechar"
        End With
        bInterrompe = False
        bWorkNow = False
        btn_validar.Enabled = True

        ' The AT success line is added only when AT submission was selected and m_ErroEnvioAT is
        ' not set.
        If chkEnvioAT.Checked And Not m_ErroEnvioAT Then
            AddInfo("Ficheiro enviado com sucesso para AT")
        End If

        Info.Focus()
        ' Ctrl+Home goes to Info, which has just received focus, and scrolls it to the top, where
        ' the newest message is.
        System.Windows.Forms.SendKeys.Send("^{HOME}")
    End Sub
    Private Sub EspMes_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EspMes.ValueChanged
        ' Copies the spinner values into the text boxes; Option Strict Off converts the Decimal to
        ' text.
        MyMes.Text = EspMes.Value
    End Sub
    Private Sub EspAno_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EspAno.ValueChanged
        MyAno.Text = EspAno.Value
    End Sub


    Private Sub chkZIP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkZIP.CheckedChanged
    End Sub

    Private Sub chkEmail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEmail.CheckedChanged

    End Sub

    ''' <summary>
    ''' Builds the subject and body from the configured templates, writes the body to EMAIL.TXT and
    ''' sends the ZIP with clsMail. Returns True only when EnviarEmail succeeds, and adds the
    ''' outcome to m_MensagemFinal.
    ''' </summary>
    Private Function EnviarFicheiroEmail() As Boolean

        Dim bOK As Boolean = False
        Dim oMail As New clsMail

        lblOperacao.Text = "Enviar e-mail"
        lblOperacao.Refresh()

        AddInfo("ENVIAR EMAIL PARA: " & dados.EmailTO)
        AddInfo("------------------------------------------")

        Dim MyAss As String = dados.EmailAss
        ' The placeholders are ![A] for the year, ![M] for the month, ![C] for the NIF and ![N]
        ' for the company name. The month is not padded here, so March becomes "3".
        MyAss = MyAss.Replace("![A]", EspAno.Value).Replace("![M]", EspMes.Value).Replace("![C]", dados.NIF).Replace("![N]", dados.Empresa)
        Dim MyMsg As String = dados.EmailMsg
        MyMsg = MyMsg.Replace("![A]", EspAno.Value).Replace("![M]", EspMes.Value).Replace("![C]", dados.NIF).Replace("![N]", dados.Empresa)
        AddInfo(MyMsg)
        AddInfo("------------------------------------------")

        ' The body goes to EMAIL.TXT in the application folder as plain text, and that path is
        ' passed as FileMSG next to Mensagem.
        Editor.Text = MyMsg
        Editor.SaveFile(My.Application.Info.DirectoryPath & "\EMAIL.TXT", RichTextBoxStreamType.PlainText)
        Try
            With oMail
                .SMTP_NameUser = dados.EmailSendName
                .SMTP_User = dados.EmailLogin
                .SMTP_Senha = dados.EmailSenha
                .SMTP_Envio = dados.EmailSMTP
                ' Copy and main recipients are added only when they are not empty.
                If dados.EmailCC.Length > 0 Then .AddCC(dados.EmailCC)
                If dados.EmailTO.Length > 0 Then .AddTO(dados.EmailTO)
                .FileMSG = My.Application.Info.DirectoryPath() & "\EMAIL.TXT"
                .AddFileAttach(m_FicheiroAnexar)
                ' The subject gets the AT success suffix only when submission was selected and no
                ' AT error was flagged.
                .Assunto = MyAss & IIf((Not m_ErroEnvioAT) And (chkEnvioAT.Checked), " Submetido na AT com sucesso", "")
                .Mensagem = MyMsg
                .MsgIsHTML = True
                If .EnviarEmail() Then
                    m_MensagemFinal &= vbCrLf & "Email enviado com sucesso..."
                    AddInfo("Email enviado com sucesso...")
                    bOK = True
                Else
                    ' The text added is whatever Mensagem holds after the failed call.
                    m_MensagemFinal &= vbCrLf & "Falha ao enviar email: " & .Mensagem
                    AddInfo("Falha ao enviar email:" & .Mensagem)
                End If
            End With
        Catch ex As Exception
            m_MensagemFinal &= vbCrLf & "Falha ao enviar email: " & ex.Message
            AddInfo("Falha ao enviar email:" & ex.Message)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Adds an entity to the 1-based ListaEnt array, or merges it with an existing one, and returns
    ''' its index. Entities match on TaxID and Country. A match adds the TipoCli and TipoFor counts
    ''' and keeps the first entity's other data.
    ''' </summary>
    Private Function InserirEntContabilidade(ByVal Entidade As TypeFichaEntidade) As Integer
        Dim i As Integer = 0
        Dim MyID As Long = 0
        Dim bFound As Boolean = False


        For i = 1 To iCountEnt
            If ListaEnt(i).TaxID = Entidade.TaxID And ListaEnt(i).Country = Entidade.Country Then
                ListaEnt(i).TipoCli += Entidade.TipoCli
                ListaEnt(i).TipoFor += Entidade.TipoFor
                MyID = i
                bFound = True
                Exit For
            End If
        Next

        ' A new entity grows the array by one and takes the new count as its ID. For example, with
        ' iCountEnt at 2 the new entry is index 3 with ID 3, and index 0 is never filled.
        If Not bFound Then
            iCountEnt += 1
            ReDim Preserve ListaEnt(iCountEnt)
            With ListaEnt(iCountEnt)
                .ID = iCountEnt
                .AccountID = Entidade.AccountID
                .AddressDetail = Entidade.AddressDetail
                .City = Entidade.City
                .CompanyName = Entidade.CompanyName
                .Country = Entidade.Country
                .PostalCode = Entidade.PostalCode
                .TaxID = Entidade.TaxID
                .TipoCli = Entidade.TipoCli
                .TipoFor = Entidade.TipoFor
                MyID = iCountEnt
            End With
        End If
        InserirEntContabilidade = MyID
    End Function

    Private Sub ExecutarDoJava(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Wait=True blocks the UI thread until the batch file exits.
            Shell("dojava.bat", AppWinStyle.MaximizedFocus, True)
            Me.Focus()
        Catch ex As Exception
            Me.Focus()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro de pesquisa")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the Java client command into DoEnvioAT.bat, runs it, waits for it, then reads the
    ''' rsaft.xml response through ProcessarRespostaXML. Returns True only when the response reports
    ''' success, and always adds the last message to m_MensagemFinal.
    ''' </summary>
    Private Function EnviarFicheiroParaAT() As Boolean
        Dim bOK As Boolean = False
        Dim MyMsg As String = ""
        Dim DoBat As String = "DoEnvioAT.bat"
        Dim FileResposta As String = My.Application.Info.DirectoryPath & "\rsaft.xml"
        Dim DoArq As String = Trim(NomeFile.Text)

        lblOperacao.Text = " Compactar ficheiro SAFT"

        Try
            ' The old response file is removed first, so a stale rsaft.xml cannot pass for this
            ' run's answer. Any error is ignored and checked through Exists below.
            System.IO.File.Delete(FileResposta)
        Catch ex As Exception
        End Try

        If System.IO.File.Exists(FileResposta) Then
            bOK = False
            MyMsg = "Não foi possível eliminar o ficheiro de controlo(" & FileResposta & ")..."
            AddInfo(MyMsg)
        Else
            Dim MyDirServidor As String = Rotinas.GetDirectoryFile(DoArq)
            ' The year has four digits and the month two: 2017 and 3 become "2017" and "03".
            Dim MyAno As String = EspAno.Value.ToString("0000")
            Dim MyMes As String = EspMes.Value.ToString("00")
            ' "-t" is added only for a test run, and the operation is "validar" when validation
            ' only is checked, else "enviar".
            Dim TesteVal As String = IIf(chkTeste.Checked, " -t ", " ")
            Dim Validar As String = IIf(chkValidar.Checked, " validar ", " enviar ")
            ' In a batch file % starts a variable, so the password's % is doubled to pass through
            ' literally. Spaces are removed from the NIF, and & "" turns a Nothing password into
            ' an empty string.
            Dim DoReadBat As String = "java -jar FACTEMICLI_cmdClient.jar " & _
                                      " -i " & Chr(34) & DoArq & Chr(34) & _
                                      " -n " & dados.NIF.Replace(" ", "") & "/" & dados.UserATNumero & _
                                      " -p " & Chr(34) & Replace(dados.UserATSenha & "", "%", "%%") & Chr(34) & _
                                      " -a " & MyAno & _
                                      " -m " & MyMes & _
                                      " -op " & Validar & TesteVal & _
                                      " -o " & Chr(34) & FileResposta & Chr(34) & " "

            ' False overwrites any earlier batch file. The console output goes to Msg.txt, which
            ' ProcessarRespostaXML shows when no response file appears.
            Dim objWriter As New System.IO.StreamWriter(DoBat, False)
            Try
                objWriter.WriteLine(DoReadBat & " > Msg.txt")
                bOK = True
            Catch ex As Exception
                bOK = False
                MyMsg = "Falha ao escrever o ficheiro batch (" & ex.Message & ")..."
                AddInfo(MyMsg)
            End Try
            ' The writer is closed whether or not the write succeeded.
            objWriter.Close()

            If bOK Then
                'Proceder para processamento
                Try
                    With MyShell
                        .StartInfo.FileName = DoBat
                        .StartInfo.Arguments = ""
                        .StartInfo.CreateNoWindow = True
                        .StartInfo.UseShellExecute = True
                        .StartInfo.WindowStyle = ProcessWindowStyle.Normal
                        If .Start() Then
                            ' WaitForExit blocks the UI thread until the Java client finishes, so
                            ' the response file is complete before it is parsed.
                            .WaitForExit()
                            Me.Focus()
                            ' MyMsg is passed ByRef and comes back with the result text that goes
                            ' into m_MensagemFinal.
                            bOK = ProcessarRespostaXML(MyMsg, DoArq, MyDirServidor, FileResposta)
                        Else
                            Me.Focus()
                            MyMsg = "Falha ao iniciar o processo de envio..."
                            AddInfo(MyMsg)
                            bOK = False
                        End If
                    End With
                Catch ex As Exception
                    Me.Focus()
                    bOK = False
                    MyMsg = "Erro no processo de envio (" & ex.Message & ")..."
                    AddInfo(MyMsg)
                End Try
            End If
            ' The batch file holds the portal password, so it does not outlive the run.
            Try
                System.IO.File.Delete(DoBat)
            Catch ex As Exception
            End Try

        End If

        m_MensagemFinal &= vbCrLf & vbCrLf & MyMsg

        Return bOK
    End Function

    ''' <summary>
    ''' Reads the AT response file. Code "200" counts as success, and the result text goes back
    ''' through MyMsg. A success that is neither a validation nor a test is recorded in the
    ''' database, and every response is copied next to the SAFT file.
    ''' </summary>
    Private Function ProcessarRespostaXML(ByRef MyMsg As String, _
                                        ByVal sFileXML As String, _
                                        ByVal sDirXML As String, _
                                        ByVal sFileResp As String) As Boolean
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim FileXML As String
        Dim bOK As Boolean = False
        Dim sResp As String
        Dim sAviso As String
        Dim sFicheiroDir As String = sFileXML

        If System.IO.File.Exists(sFileResp) = False Then
            bOK = False
            MyMsg = "Ficheiro de resposta não existe..."
            ' Show file Msg
            If System.IO.File.Exists("Msg.Txt") Then
                Dim sMsg As String = System.IO.File.ReadAllText("Msg.txt", System.Text.Encoding.Default)
                AddInfo(sMsg)
                AddInfo(MyMsg)
                MyMsg &= vbCrLf & "=================================================================" & _
                            vbCrLf & sMsg & _
                            vbCrLf & "================================================================="

            End If
        Else
            ' With XmlResolver set to Nothing, DTDs and external entities in the response are not
            ' fetched.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(sFileResp)
            'show xml do envio
            Dim sw As New System.IO.StringWriter()
            Dim writer As New XmlTextWriter(sw)
            xmlDoc.WriteTo(writer)
            FileXML = sw.ToString()
            'Validar resposta

            sResp = Rotinas.GetResponseXML(FileXML)
            If sResp = "200" Then
                'Ficheiro enviado com sucesso
                sAviso = Rotinas.GetValueXML("warn", FileXML)
                ' The warning text is looked for under "warn" first and then under "warning".
                If sAviso.Trim.Length = 0 Then
                    sAviso = Rotinas.GetValueXML("warning", FileXML)
                End If
                ' sAvisoCs keeps the raw text for the database. The display copy turns each
                ' two-character "\n" sequence into a real line break.
                Dim sAvisoCs As String = sAviso
                sAviso = sAviso.Replace("\n", vbCrLf)
                bOK = True
                If chkValidar.Checked Then
                    MyMsg = IIf(sAviso.Trim.Length = 0, "Validação concluída com sucesso...", "Validação com sucesso mas com aviso: " & sAviso)
                Else
                    MyMsg = IIf(sAviso.Trim.Length = 0, "Envio concluído com sucesso...", "Envio com sucesso mas com aviso: " & sAviso)
                End If
                AddInfo(MyMsg)
                '<warn>WARN_0003 Numero total de faturas incorreto, valor substituido pelo valor calculado</warn>
                '<idFicheiro>191217200112013</idFicheiro>
                '<totalDebitos>13278.49</totalDebitos>
                '<totalFaturas>314</totalFaturas>
                '<totalCreditos>0</totalCreditos>
                '<totalDebitosMoedaEstrangeira/>
                '<totalCreditosMoedaEstrangeira/>
                '<dataEntrada>19122017</dataEntrada>
                '<dataProcessamento>19122017</dataProcessamento>
                Dim IdFicheiroAT As String = Rotinas.GetValueXML("idFicheiro", FileXML) & ""
                ' These tags are converted without a check. A missing or empty tag makes CInt or
                ' Decimal.Parse throw, and the exception reaches the Catch in EnviarFicheiroParaAT.
                ' AT writes its totals with a dot, whatever the machine's culture.
                Dim NumFTs As Integer = CInt(Rotinas.GetValueXML("totalFaturas", FileXML) & "")
                Dim TotalDebitosAT As Decimal = Decimal.Parse(Rotinas.GetValueXML("totalDebitos", FileXML) & "", Globalization.CultureInfo.InvariantCulture)
                Dim TotalCreditosAT As Decimal = Decimal.Parse(Rotinas.GetValueXML("totalCreditos", FileXML) & "", Globalization.CultureInfo.InvariantCulture)
                ' Validation and test runs are not recorded.
                If (Not chkValidar.Checked) And (Not chkTeste.Checked) Then
                    RegistarEnvioAT(sResp, IdFicheiroAT, NumFTs, TotalDebitosAT, TotalCreditosAT, sAvisoCs, sFileXML)
                End If
                ' The last-send label is refreshed after every successful response, recorded or
                ' not.
                LblMsg.Text = ObterUltimoEnvioAT()
            Else
                'Falha no envio....
                sAviso = Rotinas.GetValueXML("error", FileXML)
                bOK = False
                sAviso = sAviso.Replace("\n", vbCrLf)
                MyMsg = "Falha ao enviar SAFT: " & vbCrLf & "Erro nº " & sResp & " - " & sAviso
                AddInfo(MyMsg)
            End If

            'Copiar resposta para backup
            Try
                ' The backup name comes from the SAFT file name. For example, "C:\saft\SAFT.XML"
                ' becomes "C:\saft\SAFT_resposta.xml". ".XML" is lowered first so that both cases
                ' get the suffix. Replace changes every occurrence in the path, the copy
                ' overwrites an existing file, and a failure is ignored. A name without ".xml"
                ' gets the suffix at its end, so the SAFT file itself is never overwritten.
                sFicheiroDir = sFileXML
                sFicheiroDir = sFicheiroDir.Replace(".XML", ".xml")
                sFicheiroDir = sFicheiroDir.Replace(".xml", "_resposta.xml")
                If sFicheiroDir = sFileXML Then sFicheiroDir &= "_resposta.xml"
                System.IO.File.Copy(sFileResp, sFicheiroDir, True)
            Catch ex As Exception
            End Try
        End If

        Return bOK
    End Function

    Private Sub chkEnvioAT_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnvioAT.CheckedChanged
    End Sub

    ''' <summary>
    ''' Returns a one-line summary of the row with the highest IdEnvioAT, or "Não existem envios
    ''' registados" when the table is empty. On error it returns the exception message, which ends
    ''' up in LblMsg.
    ''' </summary>
    Private Function ObterUltimoEnvioAT() As String
        Dim rDr As SqlClient.SqlDataReader = Nothing
        Dim SqlCon As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(m_Connect)
        ' The command timeout reuses the connection string's Connect Timeout. The builder returns
        ' that keyword's default when the string leaves it out, and Option Strict Off converts it
        ' to an Integer.
        Dim iTmOut As Integer = "" & SqlCon.Item("Connect Timeout")
        Dim oCmd As SqlClient.SqlCommand = m_Conn.CreateCommand
        Dim Cmd As String = ""
        Dim MyRetorn As String = ""
        Try
            Cmd = "SELECT * FROM SAFTEnvioAT " & _
                    " WHERE IdEnvioAT = ( SELECT MAX(IdEnvioAT) AS ID FROM SAFTEnvioAT ) "

            oCmd.CommandText = Cmd
            oCmd.CommandType = CommandType.Text
            oCmd.CommandTimeout = iTmOut
            rDr = oCmd.ExecuteReader
            MyRetorn = "Não existem envios registados"
            ' The subquery picks a single IdEnvioAT, so this loop runs once, or not at all when
            ' the table is empty.
            While rDr.Read
                MyRetorn = "Último envio em " & "" & rDr.GetValue(rDr.GetOrdinal("DtHrEnvio"))
                MyRetorn &= ", NIF nº " & "" & rDr.GetValue(rDr.GetOrdinal("NIFEnvio"))
                MyRetorn &= ", do período " & "" & rDr.GetValue(rDr.GetOrdinal("AnoEnvio"))
                MyRetorn &= "/" & "" & rDr.GetValue(rDr.GetOrdinal("MesEnvio"))
                MyRetorn &= " ( R = " & "" & rDr.GetValue(rDr.GetOrdinal("ECodeEnvio"))
                MyRetorn &= " ID da AT = " & "" & rDr.GetValue(rDr.GetOrdinal("IDATEnvio")) & ")"
            End While
            rDr.Close()
        Catch ex As Exception
            MyRetorn = ex.Message
        End Try

        Return MyRetorn
    End Function


    ''' <summary>
    ''' Inserts one submission record with parameters, with its timestamp taken from the SQL Server
    ''' clock. On failure it shows a message box and returns False.
    ''' </summary>
    Private Function RegistarEnvioAT(ByVal ECode As String, _
                                     ByVal IdAtFile As String, _
                                     ByVal vNumFTs As Integer, _
                                     ByVal vDebito As Decimal, _
                                     ByVal vCredito As Decimal, _
                                     ByVal MsgAT As String, _
                                     ByVal sFile As String) As Boolean
        Dim SqlCon As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(m_Connect)
        Dim iTmOut As Integer = "" & SqlCon.Item("Connect Timeout")
        Dim oCmd As SqlClient.SqlCommand = m_Conn.CreateCommand
        Dim Cmd As String = ""
        Dim bOK As Boolean = False
        Dim vANO As String = EspAno.Value.ToString("0000")
        Dim vMES As String = EspMes.Value.ToString("00")
        Dim vNIF As String = dados.NIF.Replace(" ", "")

        Try
            Cmd = "INSERT INTO SAFTEnvioAT ( ECodeEnvio, DtHrEnvio, NIFEnvio, AnoEnvio, MesEnvio,  IdATEnvio, FileEnvio, NumFTsEnvio, TotDebEnvio, TotCreEnvio, MsgEnvio) "
            ' Style 120 of CONVERT gives the 19-character "yyyy-mm-dd hh:mi:ss" form of the
            ' server's current time.
            Cmd &= " VALUES ( @ECode, " & _
                        "CONVERT(NVARCHAR(19), GetDate(), 120), " & _
                        "@NIF, @Ano, @Mes, @IdAT, @File, @NumFTs, @Debito, @Credito, @MsgAT)"

            oCmd.CommandText = Cmd
            oCmd.CommandType = CommandType.Text
            oCmd.CommandTimeout = iTmOut
            ' If(x, "") turns a Nothing string into an empty one before it is bound.
            oCmd.Parameters.AddWithValue("@ECode", If(ECode, ""))
            oCmd.Parameters.AddWithValue("@NIF", vNIF)
            oCmd.Parameters.AddWithValue("@Ano", vANO)
            oCmd.Parameters.AddWithValue("@Mes", vMES)
            oCmd.Parameters.AddWithValue("@IdAT", If(IdAtFile, ""))
            oCmd.Parameters.AddWithValue("@File", If(sFile, ""))
            oCmd.Parameters.AddWithValue("@NumFTs", vNumFTs)
            oCmd.Parameters.AddWithValue("@Debito", vDebito)
            oCmd.Parameters.AddWithValue("@Credito", vCredito)
            oCmd.Parameters.AddWithValue("@MsgAT", If(MsgAT, ""))
            oCmd.ExecuteNonQuery()
            bOK = True
        Catch ex As Exception
            bOK = False
            MsgBox("Falha a registar envio: " & ex.Message, MsgBoxStyle.Critical, "Registo na BD")
        End Try

        Return bOK
    End Function


    ''' <summary>
    ''' Clicking the label shows or hides the test and validate-only options, but only while AT
    ''' submission is selected.
    ''' </summary>
    Private Sub LblMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LblMsg.Click
        If chkEnvioAT.Checked Then
            chkTeste.Visible = Not chkTeste.Visible
            ' Hiding the options also unchecks both, so a hidden option cannot stay in effect. The
            ' label is centred when they are hidden and right-aligned when they are shown.
            If Not chkTeste.Visible Then chkTeste.Checked = False : chkValidar.Checked = False : LblMsg.TextAlign = ContentAlignment.MiddleCenter Else LblMsg.TextAlign = ContentAlignment.MiddleRight
            chkValidar.Visible = chkTeste.Visible
        End If
    End Sub

End Class
