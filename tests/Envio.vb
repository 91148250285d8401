''' <summary>
''' What follows the invoicing file: the zip, the e-mail (to the SMTP stand-in, whose log SMTP_LOG
''' names), AT's reply, the interruption and closing of the window, and the AT options label.
''' </summary>
Public Class Envio
    Inherits DadosFacturacao

    ''' <summary>
    ''' Clicks btn_Saft on the shown window (the zip worker hands its end over to the window's
    ''' thread) with the given options, and waits for the final message box.
    ''' </summary>
    Private Sub Exportar(ByVal F As frmSAFT, ByVal Ficheiro As String, ByVal Zip As Boolean, ByVal Email As Boolean)
        If Not F.Visible Then Mostrar(F)
        CType(Campo(F, "NomeFile"), Label).Text = Ficheiro
        CType(Campo(F, "chkZIP"), CheckBox).Checked = Zip
        CType(Campo(F, "chkEmail"), CheckBox).Checked = Email
        Mensagens.Clear()
        Clicar(F, "btn_Saft")
        Assert.IsTrue(Esperar(Function() Mensagens.Count > 0 And Not Campo(F, "bWorkNow")))
    End Sub

    <Test> Public Sub FicheiroZip()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim Ficheiro As String = Path.Combine(Saida, "zip.xml")
        File.Delete(Path.Combine(Saida, "zip.zip"))
        Exportar(F, Ficheiro, True, False)
        StringAssert.StartsWith("3 Documento(s) Vendas Exportado(s)", Mensagens.Single())
        Using Z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(Saida, "zip.zip"))
            Assert.AreEqual({"zip.xml"}, Z.EntryFileNames.ToArray())
            Dim Conteudo As New MemoryStream
            Z("zip.xml").Extract(Conteudo)
            Assert.AreEqual(File.ReadAllBytes(Ficheiro), Conteudo.ToArray())
        End Using
        ' A zip that cannot be saved (a folder stands in its place) ends on the window's thread.
        Directory.CreateDirectory(Path.Combine(Saida, "zipfalha.zip"))
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            Exportar(F, Path.Combine(Saida, "zipfalha.xml"), True, False)
        Finally
            Control.CheckForIllegalCrossThreadCalls = False
        End Try
        StringAssert.StartsWith("3 Documento(s) Vendas Exportado(s)", Mensagens.Single())
        StringAssert.StartsWith("Erro enquanto compactava : ", Texto(F, "Info"))
    End Sub

    <Test> Public Sub EnvioPorEmail()
        Dim Log As String = Environment.GetEnvironmentVariable("SMTP_LOG")
        Dim Lido As Integer = File.ReadAllText(Log).Length
        Dim Enviado = Function(Anexo As String)
                          Esperar(Function() File.ReadAllText(Log).Substring(Lido).Contains(Anexo), 10)
                          Dim Texto As String = File.ReadAllText(Log).Substring(Lido)
                          Lido += Texto.Length
                          Return Texto
                      End Function
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        ' The XML itself is attached; the subject's placeholders take the NIF as written, month and year.
        Exportar(F, Path.Combine(Saida, "email.xml"), False, True)
        StringAssert.EndsWith(vbCrLf & "Email enviado com sucesso...", Mensagens.Single())
        Dim Mensagem As String = Enviado("filename=email.xml")
        StringAssert.Contains("Subject: SAF-T 500 100 200 3/2024", Mensagem)
        StringAssert.Contains("contabilista@example.com", Mensagem)
        ' With the zip, the zip is attached.
        Exportar(F, Path.Combine(Saida, "email2.xml"), True, True)
        StringAssert.EndsWith("Email enviado com sucesso...", Mensagens.Single())
        StringAssert.Contains("filename=email2.zip", Enviado("filename=email2.zip"))
        ' A server that does not answer.
        Sql("gestao", "UPDATE ConfigBig SET ValueCFG = '127.0.0.1:9' WHERE FieldCFG = 'A001'")
        Exportar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "email3.xml"), False, True)
        StringAssert.Contains(vbCrLf & "Falha ao enviar email: ", Mensagens.Single())
    End Sub

    <Test> Public Sub RespostaDaAT()
        Dim F As frmSAFT = Abrir("FACT", "S", 2024, 3)
        Dim Enviado As String = Path.Combine(Saida, "envio.xml")
        Dim Resposta As String = Path.Combine(Saida, "rsaft.xml")
        Dim Responder = Function(Xml As String)
                            File.Delete(Resposta)
                            If Xml IsNot Nothing Then File.WriteAllText(Resposta, "<?xml version=""1.0"" encoding=""UTF-8""?><response>" & Xml & "</response>")
                            Dim Args As Object() = {"", Enviado, Saida, Resposta}
                            Dim Ok As Boolean = Chamar(F, "ProcessarRespostaXML", Args)
                            Return If(Ok, "OK ", "") & Args(0)
                        End Function
        File.Delete(Path.Combine(Saida, "envio_resposta.xml"))
        Dim Aceite As String = "<code>200</code><warn>WARN_0003 Numero total de faturas incorreto</warn><idFicheiro>191217200112013</idFicheiro>" &
            "<totalFaturas>314</totalFaturas><totalDebitos>13278.49</totalDebitos><totalCreditos>0</totalCreditos>"
        Assert.AreEqual("OK Envio com sucesso mas com aviso: WARN_0003 Numero total de faturas incorreto", Responder(Aceite))
        Assert.AreEqual("200|500100200|2024|03|191217200112013|314|13278.4900|0.0000|WARN_0003 Numero total de faturas incorreto|" & Enviado,
            Valor("gestao", "SELECT ECodeEnvio + '|' + NIFEnvio + '|' + AnoEnvio + '|' + MesEnvio + '|' + IdATEnvio + '|' + CAST(NumFTsEnvio AS NVARCHAR(10)) + '|' + " &
                  "CAST(TotDebEnvio AS NVARCHAR(20)) + '|' + CAST(TotCreEnvio AS NVARCHAR(20)) + '|' + MsgEnvio + '|' + FileEnvio FROM SAFTEnvioAT"))
        StringAssert.StartsWith("Último envio em ", Texto(F, "LblMsg"))
        StringAssert.EndsWith(", NIF nº 500100200, do período 2024/03 ( R = 200 ID da AT = 191217200112013)", Texto(F, "LblMsg"))
        Assert.AreEqual(File.ReadAllText(Resposta), File.ReadAllText(Path.Combine(Saida, "envio_resposta.xml")))
        ' A test submission is not recorded.
        CType(Campo(F, "chkTeste"), CheckBox).Checked = True
        StringAssert.StartsWith("OK ", Responder(Aceite))
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM SAFTEnvioAT"))
        ' A refusal, and no reply at all.
        Assert.AreEqual("Falha ao enviar SAFT: " & vbCrLf & "Erro nº -3 - NIF ou senha inválidos", Responder("<code>-3</code><error>NIF ou senha inválidos</error>"))
        StringAssert.StartsWith("Ficheiro de resposta não existe...", Responder(Nothing))
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM SAFTEnvioAT"))
        ' AT's totals keep their dot under a culture with a decimal comma.
        CType(Campo(F, "chkTeste"), CheckBox).Checked = False
        Dim Cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-PT")
        Try
            StringAssert.StartsWith("OK ", Responder(Aceite))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
        Assert.AreEqual(2, Valor("gestao", "SELECT COUNT(*) FROM SAFTEnvioAT WHERE TotDebEnvio = 13278.49"))
        ' Sending leaves no batch file with the portal password behind (Mono cannot start it).
        Assert.IsFalse(Chamar(F, "EnviarFicheiroParaAT"))
        Assert.IsFalse(File.Exists("DoEnvioAT.bat"))
    End Sub

    <Test> Public Sub InterromperEFechar()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        ' The user clicks Close while the file is being made, and confirms.
        Dim T As New Timer With {.Interval = 1}
        AddHandler T.Tick, Sub()
                               If Campo(F, "bWorkNow") Then T.Stop() : Clicar(F, "btn_Close")
                           End Sub
        T.Start()
        Assert.IsNull(Gerar(F, Path.Combine(Saida, "parar.xml")))
        T.Dispose()
        Assert.AreEqual({"Interromper a criação do ficheiro?", "Processo interrompido pelo utilizador..."}, Mensagens.ToArray())
        Assert.AreEqual("Fechar", Texto(F, "btn_Close"))
        ' Answering No goes on; the window does not close while working, and closes after.
        Mostrar(F)
        Definir(F, "bWorkNow", True)
        Resposta = DialogResult.No
        Clicar(F, "btn_Close")
        Assert.AreEqual("Interromper a criação do ficheiro?", Mensagens.Last())
        Assert.IsFalse(Campo(F, "bInterrompe"))
        F.Close()
        Assert.IsTrue(F.Visible)
        Definir(F, "bWorkNow", False)
        Clicar(F, "btn_Close")
        Assert.IsTrue(F.IsDisposed)
    End Sub

    <Test> Public Sub OpcoesDoEnvio()
        Sql("gestao", "INSERT INTO ConfigParam VALUES ('SF_AUTO', '1')")
        Dim F As frmSAFT = Abrir("FACT", "S", 2024, 3)
        Mostrar(F)
        Dim Teste As CheckBox = Campo(F, "chkTeste"), Validar As CheckBox = Campo(F, "chkValidar")
        Assert.IsTrue(CType(Campo(F, "chkEnvioAT"), CheckBox).Checked)
        Assert.IsFalse(Teste.Visible Or Validar.Visible)
        Clicar(F, "LblMsg")
        Assert.IsTrue(Teste.Visible And Validar.Visible)
        Teste.Checked = True
        Validar.Checked = True
        Clicar(F, "LblMsg")
        Assert.IsFalse(Teste.Visible Or Validar.Visible Or Teste.Checked Or Validar.Checked)
        ' Without AT submission the label shows nothing.
        CType(Campo(F, "chkEnvioAT"), CheckBox).Checked = False
        Clicar(F, "LblMsg")
        Assert.IsFalse(Teste.Visible Or Validar.Visible)
    End Sub
End Class
