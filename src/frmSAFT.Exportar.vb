' Builds a SAF-T audit file from the database and writes it to disk as XML, driven from this
' form's buttons. The user first picks a target path in the save dialog, which enables the
' generate button. Generation either fills an invoicing file (tax table, products, customers,
' sales, working documents, receipts and either transport documents or the monthly summary) or an
' accounting file (ledger accounts, entries and entities) into one AuditFile object. WriteXML then
' serializes it, and the click handler may optionally send, zip or mail the result. Shared form
' fields carry the flags, the dates, the error counters and the final message between these steps.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports SAFTv302.Cyraren


Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

#Region "Inicialização da Data"

    ''' <summary>
    ''' Fills ListaDocs with one row per document type: the code, the description and a SAF-T annex
    ''' label. Any failure is appended to lblEmpresa instead of being raised.
    ''' </summary>
    Private Sub LoadDocumentosCTB()

        Dim newRead As SqlDataReader = Nothing
        Dim nTimeOut As Integer

        Dim ConstrString As New SqlConnectionStringBuilder(m_Connect)
        ' The command timeout is taken from the "Connect Timeout" entry of the connection string,
        ' so queries wait as long as a connection attempt.
        nTimeOut = "" & ConstrString("Connect Timeout")

        Dim SQLCmd As SqlCommand = m_Conn.CreateCommand
        Dim Codigo As String = ""
        Dim Designacao As String = ""
        Dim TipoSAFT As String = ""

        ' SaftTipoDoc 1 and 2 become annex labels, and any other value, including null, falls to
        ' the ELSE and yields an empty label.
        Dim sSql As String = "SELECT CodTipoDoc as Codigo, DescTipoDoc as Designacao, " & _
                             " CASE SaftTipoDoc " & _
                             " WHEN 1 THEN 'Anexo I/O' " & _
                             " WHEN 2 THEN 'Anexo P' " & _
                             " ELSE '' END AS SAFT " & _
                             " FROM TipoDocumento AS T "

        Try

            SQLCmd.CommandText = sSql
            SQLCmd.CommandTimeout = nTimeOut
            SQLCmd.CommandType = CommandType.Text

            'Execução da QUERY
            newRead = SQLCmd.ExecuteReader


            Dim lstCodigo As ListViewItem = Nothing

            Dim lstNome As ListViewItem.ListViewSubItem = Nothing

            While newRead.Read

                ' Prefixing with "" makes each column value text before it is shown in the list.
                Codigo = "" & newRead.GetValue(newRead.GetOrdinal("Codigo"))
                Designacao = "" & newRead.GetValue(newRead.GetOrdinal("Designacao"))
                TipoSAFT = "" & newRead.GetValue(newRead.GetOrdinal("SAFT"))

                lstCodigo = New ListViewItem
                lstCodigo.Text = Codigo
                lstNome = New ListViewItem.ListViewSubItem
                ' A blank or whitespace-only description is replaced with a visible marker so the
                ' row never shows an empty name column.
                If (Designacao.Trim.Length = 0) Then
                    Designacao = "#Não preenchido#"
                End If
                lstNome.Text = Designacao
                lstCodigo.SubItems.Add(lstNome)

                ' The third column holds the SAF-T label built by the CASE in the query.
                lstNome = New ListViewItem.ListViewSubItem
                lstNome.Text = TipoSAFT
                lstCodigo.SubItems.Add(lstNome)

                ListaDocs.Items.Add(lstCodigo)

            End While
            newRead.Close()

        Catch ex As System.Exception
            ' The reader is closed here as well because an exception skips the Close after the
            ' loop.
            lblEmpresa.Text = lblEmpresa.Text & vbNewLine & "ERRO: " & ex.Message
            If newRead IsNot Nothing Then newRead.Close()
        End Try

    End Sub
#End Region

#Region "Gerar ficheiro XML"

    ''' <summary>
    ''' Serializes Dados to FullNameXml and returns True only if serialization and the rewrite pass
    ''' both succeed. Every failure is reported in a message box and turns the result to False.
    ''' </summary>
    Private Function WriteXML(ByVal FullNameXml As String, ByVal Dados As AuditFile) As Boolean

        Dim ret As Boolean = True

        Try
            Dim mySerialiser As XmlSerializer

            mySerialiser = New XmlSerializer(GetType(AuditFile))
            ' The False argument overwrites any existing file at that path rather than appending
            ' to it.
            Dim myWriter As StreamWriter = New StreamWriter(FullNameXml, False, System.Text.Encoding.Default)

            Try
                mySerialiser.Serialize(myWriter, Dados)
                ' Closing first flushes the serialized text to disk and releases the file, so it
                ' can be read back whole. Every "&#x1F;" character reference is then replaced by
                ' "_" and the file is saved again in the same encoding.
                myWriter.Close()
                'Tentativa de reduzir teamanho do ficheiro
                '1 - Carregar o ficheiro em memória
                ' Read and written again in the writer's encoding: Mono's RichTextBox saves plain text
                ' as ASCII, which turned every accented letter into "?".
                Editor.Text = File.ReadAllText(FullNameXml, System.Text.Encoding.Default)
                'pesquisar por simbolo
                'tag AAAA = "&#x1F;" 
                Editor.Text = Editor.Text.Replace("&#x1F;", "_")

                '2 - Gravar de novo o ficheiro
                File.WriteAllText(FullNameXml, Editor.Text, System.Text.Encoding.Default)
            Catch ex1 As System.IO.IOException
                'Io
                MsgBox("Erro IO:" & ex1.Message)
                ret = False
            Catch ex2 As System.Xml.XmlException
                'XML
                MsgBox("Erro XML:" & ex2.Message)
                myWriter.Close()
                ret = False
            Catch ex2 As System.Xml.Schema.XmlSchemaValidationException
                'Validação do esquema
                MsgBox("Erro Esquema:" & ex2.Message)
                myWriter.Close()
                ret = False
            Catch ex3 As System.Exception
                MsgBox("Erro Geral:" & ex3.Message)
                myWriter.Close()
                ret = False
            End Try

        Catch ex As System.Exception
            ' This reached only when creating the serializer or opening the StreamWriter fails,
            ' for example on an unwritable path, so no writer exists to close.
            MsgBox("Erro de Serialização:" & ex.Message)
            ret = False
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Proposes a default file name from the export mode and the chosen period, then shows the save
    ''' dialog. Generation and validation are enabled only when a path is accepted.
    ''' </summary>
    Private Sub btn_File_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_File.Click

        With oSaveFile

            If (bResumoMensal = True) Then
                If (bAutoFacturacao = True) Then
                    ' For a monthly summary the name carries a four-digit year and a two-digit
                    ' month. A month value of 3, for example, gives "_03.xml". Annual names use
                    ' only the year of AoDia.
                    .FileName = "VENDAS-AT" & "_" & "AF_$$$_" & Me.EspAno.Value.ToString("0000") & "_" _
                                & Me.EspMes.Value.ToString("00") & ".xml"
                Else
                    .FileName = "VENDAS-AT" & "_" & dados.NIF & "_" & Me.EspAno.Value.ToString("0000") & "_" _
                                & Me.EspMes.Value.ToString("00") & ".xml"
                End If
            Else
                If (bAutoFacturacao = True) Then

                    .FileName = "SAF-T" & "_" & "AF_$$$_" & Me.AoDia.Value.Year.ToString("0000") & ".xml"
                Else
                    .FileName = "SAF-T" & "_" & dados.NIF & "_" & Me.AoDia.Value.Year.ToString("0000") & ".xml"
                End If
            End If
            .Filter = "Ficheiros XML(*.xml)|*.xml"

            ' Cancelling clears the path and disables both buttons, so generation never runs
            ' without a target file.
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then

                NomeFile.Text = .FileName
                btn_Saft.Enabled = True
                btn_validar.Enabled = True

            Else

                NomeFile.Text = ""
                btn_Saft.Enabled = False
                btn_validar.Enabled = False

            End If

        End With

    End Sub

    ''' <summary>
    ''' Runs generation and then, for a normal invoicing file, optionally sends it to the tax
    ''' authority (AT), zips it or mails it. The accounting and self-billing paths only report the
    ''' outcome.
    ''' </summary>
    Private Sub btn_Saft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Saft.Click

        Dim bGerarXml As Boolean

        '====================================================
        'VALIDAÇÃO DO FICHEIRO nao é feita aqui...
        '====================================================

        BeginProcesso()

        bGerarXml = GerarXML()

        If (bGerarXml = True) Then


            ' The AT error flag is reset before each run, so a failure from an earlier run does
            ' not block this one.
            m_ErroEnvioAT = False

            If (bAutoFacturacao = False And m_SaftFacturacao = True) Then

                m_ErroEnvioAT = False
                If (chkEnvioAT.Checked = True) Then
                    ' EnviarFicheiroParaAT returns True on success, so the flag is its negation.
                    ' When the box is unchecked, the flag stays False.
                    m_ErroEnvioAT = Not (EnviarFicheiroParaAT())
                End If

                If (m_ErroEnvioAT = False) Then

                    ' With any delivery option checked, control leaves through ExecutarCriarZIP or
                    ' ConcluirFaseFinal. Those paths return before ConcluirProcesso at the end of
                    ' this handler.
                    If (chkZIP.Checked = True Or chkEmail.Checked = True Or chkEnvioAT.Checked = True) Then
                        If (chkZIP.Checked = True) Then
                            ExecutarCriarZIP()
                            Exit Sub
                        Else
                            ' Without zipping, the XML itself becomes the attachment, and
                            ' bZipSucesso is set as if a zip step had succeeded.
                            bZipSucesso = True
                            m_FicheiroAnexar = Trim(Me.NomeFile.Text)
                            ConcluirFaseFinal()
                            Exit Sub
                        End If
                    Else
                        MsgBox(m_MensagemFinal, MsgBoxStyle.Information, "Criar SAFT-Facturação ")
                    End If
                Else
                    MsgBox(m_MensagemFinal, MsgBoxStyle.Critical, "Enviar SAFT-Facturação para AT")
                End If
            Else
                ' Self-billing and accounting files get this fixed message, not m_MensagemFinal.
                MsgBox("Fim de exportação SAF-T(PT)", MsgBoxStyle.Information, "Criar SAFT-Contabilidade ")
            End If

        Else
            ' bInterrompe is set by the close button while a run is in progress, and it selects
            ' the interruption message over the error text.
            If (bInterrompe = True) Then
                MsgBox("Processo interrompido pelo utilizador...", MsgBoxStyle.Information, "Criar Ficheiro SAFT")
            Else
                If (bAutoFacturacao = False And m_SaftFacturacao = True) Then
                    MsgBox(m_MensagemFinal, MsgBoxStyle.Critical, "Criar SAFT-Facturação ")
                Else
                    MsgBox(m_MensagemFinal, MsgBoxStyle.Critical, "Criar SAFT-Contabilidade ")
                End If
            End If
        End If

        ' Reached on every path except the two early exits above.
        ConcluirProcesso()


    End Sub

    ''' <summary>
    ''' Clicking close during a run only records whether the user wants to stop, while an idle form
    ''' closes at once.
    ''' </summary>
    Private Sub btn_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Close.Click
        If bWorkNow Then
            ' This click can be handled mid-run because the generation code calls
            ' Application.DoEvents between steps.
            bInterrompe = MsgBox("Interromper a criação do ficheiro?", MsgBoxStyle.YesNo, "Gerar ficheiro SAFT") = MsgBoxResult.Yes
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Chooses the self-billing totals generator or the standard one and returns its success flag.
    ''' </summary>
    Private Function GerarXML() As Boolean

        Dim ret As Boolean = False


        ' The chosen output path is stored as the default attachment before either generator runs.
        m_FicheiroAnexar = NomeFile.Text

        If (bAutoFacturacao = True) Then
            ' Gerar o SAF-T de totais para a AF
            ret = GerarFicheiroAF_XML()
        Else
            ' Gerar SAF-T pelo modelo normal (AT)
            ret = GerarFicheiro_XML()
        End If

        Return ret

    End Function


    ''' <summary>
    ''' Fills an AuditFile step by step and writes it with WriteXML. It returns True only when the
    ''' file was written and, for accounting files, no tax or NIF errors were counted. Any filler
    ''' that returns False jumps to the end without writing, leaving the result False.
    ''' </summary>
    Private Function GerarFicheiro_XML() As Boolean

        Dim myAudit As New AuditFile

        Dim Ano As Integer
        Dim Mes As Integer

        ' The counters and m_GerouComErros start in their failing state. Only a successful write
        ' below clears the flag.
        m_nErrosTax = 0
        m_nErrosNif = 0

        m_TotalErros = 0
        m_GerouComErros = True
        m_MensagemFinal = ""

        IniciarInfo()
        AddInfo("GERAR FICHEIRO SAFT")
        ClearValor(Me.lblBarraP)
        ClearValor(Me.lblBarraN)
        ClearValor(lblBarraP)

        ' ::::::::::::::::::::::::::::::   Barra Saft     ::::::::::::::::::::::::::::
        With BarraP
            ' The step bar is sized to 9 for invoicing and 7 for accounting. An annual invoicing
            ' run makes 9 increments: header, tax table, products, customers, sales, working
            ' documents, receipts, transport documents and the final write. A monthly summary
            ' skips products but adds the second customer pass, so it makes 8. An accounting run
            ' makes 5.
            .Value = .Minimum
            .Minimum = 0
            .Value = 0
            'Totalizar o n.º de etapas
            .Maximum = IIf(TypeFile = TipoDeFicheiroSAFT.Facturacao, 6 + 2, 6) + 1
            .Visible = True
            .Value += 1
            LblInfoP.Text = " Cabeçalho XML"
            MostraValor(lblBarraP)
            Application.DoEvents()
        End With

        ' :::::::::::::::::   VALIDAR A DATA DE EXPORTAÇÃO / PARÂMETROS   :::::::::::::
        Ano = Convert.ToInt32(Me.EspAno.Value)
        Mes = Convert.ToInt32(Me.EspMes.Value)

        ' A monthly summary covers the first day of the chosen month through the date LastDayMonth
        ' returns. Otherwise the start is DoDia, and the end is AoDia for the "FACT" application
        ' or LastDayMonth of AoDia's month for any other.
        If bResumoMensal Then
            ' Foi definido um resumo mensal de documentos
            dDataInf = DateSerial(Ano, Mes, 1)
            dDataSup = LastDayMonth(Ano, Mes)
        Else
            ' Datas definidas pelo utilizador
            dDataInf = Me.DoDia.Value
            If m_CodAPP <> "FACT" Then
                dDataSup = LastDayMonth(AoDia.Value.Year, Me.AoDia.Value.Month)
            Else
                dDataSup = Me.AoDia.Value
            End If
        End If
        ' These yyyy-MM-dd strings are the shared text form of the period bounds.
        sDataInf = Format(dDataInf, "yyyy-MM-dd")
        sDataSup = Format(dDataSup, "yyyy-MM-dd")

        ' The secondary bar counts the three header sub-steps.
        With BarraV
            .Value = .Minimum
            .Minimum = 0
            .Value = 0
            .Maximum = 3
            .Visible = True
        End With
        With myAudit

            .MasterFiles = New AuditFileMasterFiles
            .Header = New Header

            With .Header
                With BarraV
                    .Value += 1
                    lblOperacao.Text = " Versão..."
                    MostraValor(lblBarraV)
                    Application.DoEvents()
                End With
                ' The audit file version is a fixed literal written into every header.
                .AuditFileVersion = "1.04_01"

                'Validação dos acréscimos para conservatória (app de contab e de factu)

                If (dados.CSCity.Trim.Length = 0 Or dados.CSNumero.Trim.Length = 0) Then
                    ' Missing registration data is only warned about and logged, and the header is
                    ' still built with whatever values exist.
                    MsgBox("Verifique o preenchimento da Conservatória e/ou Nº de Registo", MsgBoxStyle.Critical, "Controlo de validade")
                    AddInfo("Erro na Conservatória e/ou Nº de Registo")
                End If

                ' CompanyID joins the registry city and number with one space.
                .CompanyID = dados.CSCity & " " & dados.CSNumero

                ' Spaces and dots are stripped from the NIF, so "123 456.789" becomes "123456789".
                .TaxRegistrationNumber = Replace(Replace(dados.NIF, " ", ""), ".", "")
                ' Invoicing files use P for a monthly summary or for any start date other than the
                ' first of January, and F for a start on that day. Accounting files always use C.
                ' This branch also sets bParcial, which later selects the partial-export path.
                If (TypeFile = TipoDeFicheiroSAFT.Facturacao) Then
                    If bResumoMensal Then
                        bParcial = True
                        .TaxAccountingBasis = TaxAccountingBasis.P
                    Else
                        bParcial = False
                        If DoDia.Value.Month <> 1 Or DoDia.Value.Day <> 1 Then
                            .TaxAccountingBasis = TaxAccountingBasis.P
                        Else
                            .TaxAccountingBasis = TaxAccountingBasis.F
                        End If
                    End If
                    ' A TipoSistema of 0 exports as "Global", and any other value uses the
                    ' establishment name.
                    If (dados.TipoSistema = 0) Then
                        .TaxEntity = "Global"
                    Else
                        .TaxEntity = dados.Estabelecimento
                    End If
                Else
                    .TaxAccountingBasis = TaxAccountingBasis.C
                    .TaxEntity = "Sede"
                End If
                With BarraV
                    .Value += 1
                    MostraValor(lblBarraV)
                    Application.DoEvents()
                End With
                .CompanyName = dados.Empresa
                .CompanyAddress = New AddressStructurePT
                With .CompanyAddress
                    .AddressDetail = dados.Morada
                    .PostalCode = CvPostalCode(dados.CPostal, "PT")
                    .City = dados.Cidade
                    .Country = dados.Pais
                End With
                With BarraV
                    .Value += 1
                    lblOperacao.Text = " Empresa..."
                    MostraValor(lblBarraV)
                    Application.DoEvents()
                End With

                ' The fiscal year comes from the start date, so a period crossing a year end is
                ' labelled with its first year.
                .FiscalYear = dDataInf.Year

                .StartDate = dDataInf
                .EndDate = dDataSup

                .CurrencyCode = "EUR"

                .DateCreated = Now

                .ProductCompanyTaxID = "504652346"
                .SoftwareCertificateNumber = 47
                If (TypeFile = TipoDeFicheiroSAFT.Facturacao) Then
                    .ProductID = "GESTAOCYRAREN/Cyraren"
                    ' The Space(30) padding lets Substring(0, 30) never run past the end. The
                    ' result is capped at 30 characters and trimmed, so version values "A" and "B"
                    ' give "A-B".
                    .ProductVersion = (dados.Versao & "-" & m_versaoAPP & Space(30)).Substring(0, 30).Trim
                Else
                    .ProductID = "Contabilidade/Cyraren"
                    .ProductVersion = dados.Versao & "/SAFTv" & m_versaoAPP
                End If
                .Telephone = "20000000"
                .Email = "suporte@software.example"
                .Website = "www.software.example"

            End With
            'Fim do Header
            'Dados mestre
            If (TypeFile = TipoDeFicheiroSAFT.Facturacao) Then

                '###################################################################
                ' TABELAS_BASE (Classificação das mercadorias)
                ' ...Definir tabela de codigos IVA/ISENÇÕES
                '###################################################################
                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de IVA..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                CriarTabelaIVA(myAudit)

                ' Products are exported only in a full (non-partial) file.
                If (Not bParcial) Then
                    With BarraP
                        .Value += 1
                        LblInfoP.Text = " Tabela Produtos..."
                        MostraValor(lblBarraP)
                        Application.DoEvents()
                    End With
                    If Not PreencherProdutos(myAudit.MasterFiles.Product) Then
                        GoTo FINALIZAR_PROCESSO
                    End If
                End If

                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Clientes..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                ' In a partial export, PrepararClientes runs before the documents. The customer
                ' table itself is filled only at the end, once the documents are known.
                If (bParcial = True) Then
                    If Not PrepararClientes() Then
                        GoTo FINALIZAR_PROCESSO
                    End If

                Else
                    If Not PreencherClientes(myAudit.MasterFiles.Customer, False) Then
                        GoTo FINALIZAR_PROCESSO
                    End If
                End If


                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Documentos..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With

                'Inserido Novo parametro de validação para resumo mensal 
                myAudit.SourceDocuments = New SourceDocuments
                myAudit.SourceDocuments.SalesInvoices = New SourceDocumentsSalesInvoices
                ' The customer collection is passed to each document filler along with its own
                ' section, and bParcial restricts the fillers to the summary case.
                If Not PreencherDocumentos(myAudit.MasterFiles.Customer, myAudit.SourceDocuments.SalesInvoices, bParcial) Then
                    GoTo FINALIZAR_PROCESSO
                End If

                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Entregas..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                If Not PreencherDocumentosWorking(myAudit.MasterFiles.Customer, myAudit.SourceDocuments.WorkingDocuments, bParcial) Then
                    GoTo FINALIZAR_PROCESSO
                End If

                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Recibos..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                ' When receipts are excluded, the bar still advanced above, so the step count
                ' stays the same.
                If bExcluirRecibos = False Then
                    If Not PreencherRecibosGerais(myAudit.MasterFiles.Customer, myAudit.SourceDocuments.Payments, bParcial) Then
                        GoTo FINALIZAR_PROCESSO
                    End If

                End If

                ' Partial exports end by filling the customers with the True argument and then
                ' calling RegistarExportacao with the period end date. A failure in either step
                ' skips writing the file.
                If (bParcial = True) Then
                    'A exportação deve ter informação sobre os clientes presentes
                    ' *** Ultima etapa do processo 
                    With BarraP
                        .Value += 1
                        LblInfoP.Text = " Tabela de Clientes..."
                        MostraValor(lblBarraP)
                        Application.DoEvents()
                    End With
                    If Not PreencherClientes(myAudit.MasterFiles.Customer, True) Then
                        GoTo FINALIZAR_PROCESSO
                    End If

                    '-Verificar se já existe alguma informação publicada relativa ao resumo mensal 
                    '  Se já houver, deve ser apagada  
                    '  Senao sobreposição apenas do mês em causa.

                    If (RegistarExportacao(dDataSup) = False) Then
                        GoTo FINALIZAR_PROCESSO
                    End If

                Else

                    With BarraP
                        .Value += 1
                        LblInfoP.Text = " Tabela de Guias..."
                        MostraValor(lblBarraP)
                        Application.DoEvents()
                    End With

                    ' Full invoicing exports add transport documents, which also receive the
                    ' supplier collection.
                    If Not PreencherDocTransporte(myAudit.MasterFiles.Customer, myAudit.MasterFiles.Supplier, myAudit.SourceDocuments.MovementOfGoods) Then
                        GoTo FINALIZAR_PROCESSO
                    End If
                End If

            Else

                'Exportação para Contabilidade
                'Definição das propriedades

                m_nErrosTax = 0
                m_nErrosNif = 0

                '###################################################################
                ' PLANO DE CONTAS
                '###################################################################

                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Contas..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                ' Accounting exports fill the chart of accounts, then the ledger entries, then
                ' customers and suppliers, and stop at the first filler that fails.
                If Not PreencherPlanoContas(myAudit.MasterFiles.GeneralLedgerAccounts) Then
                    GoTo FINALIZAR_PROCESSO
                End If

                '###################################################################
                ' MOVIMENTOS_POR_CONTAS
                ' Tabela dos movimentos
                '###################################################################
                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Movimentos..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                If Not PreencherMovimentos(myAudit.GeneralLedgerEntries) Then
                    GoTo FINALIZAR_PROCESSO
                End If

                With BarraP
                    .Value += 1
                    LblInfoP.Text = " Tabela de Entidades..."
                    MostraValor(lblBarraP)
                    Application.DoEvents()
                End With
                If Not PreencherCTB_Cli_For(myAudit.MasterFiles.Customer, myAudit.MasterFiles.Supplier) Then
                    GoTo FINALIZAR_PROCESSO
                End If

            End If

        End With

        'Converter o objecto AuditFile para XML
        'Serializar o Objecto para o Ficheiro de Output... 

        Me.BarraV.Value = Me.BarraV.Maximum
        ' Both secondary bars are forced full before the write, whatever count they reached.
        Me.BarraN.Value = Me.BarraN.Maximum

        ClearValor(Me.lblBarraV)
        ClearValor(Me.lblBarraN)

        'Serializar o Objecto para o ficheiro XML fisico...

        With BarraP
            .Value += 1
            LblInfoP.Text = " ..."
            lblOperacao.Text = " ..."
            ClearValor(Me.lblBarraP)
            ' Internal errors counted during filling stop the write entirely. m_GerouComErros then
            ' remains True, so the function returns False.
            If m_TotalErros > 0 Then
                m_MensagemFinal = "Verificar os erros internos da contabilidade."
            Else
                If WriteXML(Me.NomeFile.Text, myAudit) Then

                    If TypeFile = TipoDeFicheiroSAFT.Contabilidade Then
                        ' An accounting file is still written when tax or NIF errors were counted.
                        ' Only both counts at zero clears the error flag, and the message names
                        ' whichever counts are non-zero.
                        If m_nErrosTax = 0 And m_nErrosNif = 0 Then
                            m_GerouComErros = False
                        ElseIf m_nErrosTax <> 0 And m_nErrosNif <> 0 Then
                            m_MensagemFinal = "Ficheiro gerado mas com erro(s) nas taxonomias e Nifs..."
                        ElseIf m_nErrosTax <> 0 Then
                            m_MensagemFinal = "Ficheiro gerado mas com erro(s) nas taxonomias..."
                        Else
                            m_MensagemFinal = "Ficheiro gerado mas com erro(s) no(s) Nif(s)..."
                        End If
                    Else
                        m_GerouComErros = False
                        Dim sTotais As String = ""
                        ' The invoicing summary labels TotalCredit as sales and TotalDebit as
                        ' credits. The amounts are grouped with two decimals in the current
                        ' culture's separators.
                        sTotais = myAudit.SourceDocuments.SalesInvoices.NumberOfEntries.ToString _
                                 & " Documento(s) Vendas Exportado(s)" & vbNewLine
                        sTotais = sTotais & "Total de Vendas = " & myAudit.SourceDocuments.SalesInvoices.TotalCredit.ToString("#,##0.00") & "€" _
                                & " / Total de Créditos = " & myAudit.SourceDocuments.SalesInvoices.TotalDebit.ToString("#,##0.00") & "€"
                        m_MensagemFinal = sTotais
                    End If

                End If
            End If
        End With

' Every GoTo lands here with m_GerouComErros still True from the start of the function.
FINALIZAR_PROCESSO:

        Return Not m_GerouComErros

    End Function


#End Region

    Private Sub Tm_Load_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tm_Load.Tick

        ' The timer is disabled before Iniciar runs, so initialisation happens once, after the
        ' form has had a tick to show.
        Me.Tm_Load.Enabled = False
        Iniciar()

    End Sub

End Class
