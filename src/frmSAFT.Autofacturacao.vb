' Builds one self-billing audit XML file per domestic supplier from the SQL database, for a chosen
' month or date range. The month and year buttons move the period and GerirNomeFile rebuilds the
' output name. GerarFicheiroAF_XML lists the suppliers and calls CriarFicheiroFornecedor for each
' one. That method fills an AuditFile through the header, CriarTabelaIVA, CriarClienteUnico,
' GerarProdutosAutoFT and CarregarDocAutoFT, stopping at the first step that returns False, then
' writes it with WriteXML. Every query runs on the form's shared m_Conn, so each reader is closed
' before the next command starts. The form fields dDataInf and dDataSup are set before the
' supplier loop and read again by the header and product steps.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Moves the period forward one month and wraps the year: month 12 of year N becomes month 1 of
    ''' year N+1. The file name is then rebuilt so NomeFile always matches the spinners.
    ''' </summary>
    Private Sub btMais_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btMais.Click
        If EspMes.Value < 12 Then
            EspMes.Value += 1
        Else
            EspMes.Value = 1
            EspAno.Value += 1
        End If
        GerirNomeFile()
    End Sub

    ''' <summary>
    ''' Picks one of four name patterns from two flags: VENDAS-AT for the monthly summary or SAFT
    ''' otherwise, and "_AF_$$$_" for self-billing or the company NIF with spaces removed otherwise.
    ''' Year is padded to four digits and month to two, so month 3 gives "_03". The literal "$$$" is
    ''' a placeholder that CriarFicheiroFornecedor replaces with each supplier's NIF, which gives
    ''' one file per supplier.
    ''' </summary>
    Private Sub GerirNomeFile()
        If bResumoMensal Then
            If bAutoFacturacao Then
                NomeFile.Text = sPathFile & "\VENDAS-AT_AF_$$$_" & dados.Estabelecimento.Trim & "_" & Format(EspAno.Value, "0000") & "_" & Format(EspMes.Value, "00") & ".xml"
            Else
                NomeFile.Text = sPathFile & "\VENDAS-AT_" & Replace(dados.NIF, " ", "") & "_" & dados.Estabelecimento.Trim & "_" & Format(EspAno.Value, "0000") & "_" & Format(EspMes.Value, "00") & ".xml"
            End If
        Else
            If bAutoFacturacao Then
                NomeFile.Text = sPathFile & "\SAFT_AF_$$$_" & dados.Estabelecimento.Trim & "_" & Format(EspAno.Value, "0000") & "_" & Format(EspMes.Value, "00") & ".xml"
            Else
                NomeFile.Text = sPathFile & "\SAFT_" & Replace(dados.NIF, " ", "") & "_" & dados.Estabelecimento.Trim & "_" & Format(EspAno.Value, "0000") & "_" & Format(EspMes.Value, "00") & ".xml"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of btMais_Click: month 1 of year N becomes month 12 of year N-1. The name is rebuilt
    ''' afterwards.
    ''' </summary>
    Private Sub btMenos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btMenos.Click
        If EspMes.Value > 1 Then
            EspMes.Value -= 1
        Else
            EspMes.Value = 12
            EspAno.Value -= 1
        End If
        GerirNomeFile()
    End Sub

    ''' <summary>
    ''' Entry point of the self-billing export. It returns True when the supplier search itself
    ''' succeeded, even if some supplier files then failed. Those failures only change the final
    ''' message box and the log.
    ''' </summary>
    Private Function GerarFicheiroAF_XML() As Boolean
        Dim sSqlCmd As String = ""
        Dim ID As Long = 0
        Dim vID As Long() = Nothing
        Dim dReader As SqlClient.SqlDataReader = Nothing

        ' The command timeout is taken from the connection string's "Connect Timeout" value. It is
        ' concatenated to "" and converted implicitly to Integer. The same pattern is repeated in
        ' the helper functions.
        Dim cbSql As New SqlClient.SqlConnectionStringBuilder(m_Connect)
        Dim iTimeOut As Integer
        iTimeOut = "" & cbSql.Item("Connect Timeout")

        Dim cmd As SqlClient.SqlCommand = m_Conn.CreateCommand
        Dim bRet As Boolean = False

        Dim nLidos As Integer = 0
        Dim nErros As Integer = 0

        Dim iAno As Integer = EspAno.Value
        Dim iMes As Integer = EspMes.Value

        ' In monthly-summary mode the range is the whole spinner month, from day 1 to
        ' LastDayMonth. Otherwise it comes from the two date pickers. These are form fields that
        ' the header of every supplier file reads later.
        If bResumoMensal Then
            dDataInf = DateSerial(iAno, iMes, 1)
            dDataSup = LastDayMonth(iAno, iMes)
        Else
            dDataInf = DoDia.Value
            dDataSup = AoDia.Value
        End If

        'Data de Emissão
        sDataInf = Format(dDataInf, "yyyy-MM-dd")
        sDataSup = Format(dDataSup, "yyyy-MM-dd")

        'Efetuar a limpeza
        ClearValor(lblBarraP)
        ' Both progress bars and their labels are reset before a run. BarraP counts suppliers and
        ' BarraV counts the steps inside one supplier.
        ClearValor(lblBarraV)
        BarraP.Value = 0
        BarraV.Value = 0

        IniciarInfo()

        ' The text built below selects each supplier entity once, through GROUP BY. A supplier
        ' qualifies when it has at least one document whose type has SAFTTipoDoc 24 or 25 and
        ' DestTipoDoc 2, dated inside the inclusive range, and whose NacionalidadeEntidade is 0 or
        ' NULL. The dates are inlined as yyyy-MM-dd text.
        AddInfo("Processar ficheiros de Autofactuaração....")

        '----------------------------------------------------------------------------
        '  Atenção estes codigos não podem ser corridos sem aviso prévio.
        '-------- Vai fazer confusão nas declarações do Imposto de Selo.
        '----------------------------------------------------------------------------

        '    SQL que pesquisa os Fornecedores com documentos no período escolhido

        sSqlCmd = "SELECT D.IdEntidade " & _
                  "FROM (  SELECT  IdTipoDoc FROM TipoDocumento  WHERE SAFTTipoDoc IN (24, 25)  AND DestTipoDoc = 2 ) AS T " & _
                  " INNER JOIN Documento AS D ON T.IdTipoDoc = D.IdTipoDoc " & _
                  " INNER JOIN Fornecedor AS F ON D.IdEntidade = F.IdEntidade " & _
                  " WHERE DataEmiDocumento >= '" & dDataInf.ToString("yyyy-MM-dd") & _
                  "' AND DataEmiDocumento <= '" & dDataSup.ToString("yyyy-MM-dd") & _
                  "' AND ISNULL(NacionalidadeEntidade,0) = 0 " & _
                  " GROUP BY D.IdEntidade "

        Try

            cmd.CommandText = sSqlCmd
            cmd.CommandTimeout = iTimeOut
            cmd.CommandType = CommandType.Text

            dReader = cmd.ExecuteReader

            ' The array starts with one slot. The first row then overwrites slot 0 through ReDim
            ' Preserve vID(0), so after k rows vID holds exactly k IDs.
            ReDim vID(0)

            nLidos = 0

            Do While dReader.Read()
                ' The column value goes through a string to CInt and is then widened into the Long
                ' ID.
                ID = CInt("" & dReader.GetValue(dReader.GetOrdinal("IdEntidade")))

                nLidos += 1
                ReDim Preserve vID(nLidos - 1)
                vID(nLidos - 1) = ID
            Loop

            dReader.Close()

            ' bRet is set only after the whole reader has been consumed. Any exception in the
            ' query or the loop leaves it False and writes the message to lblEmpresa.
            bRet = True

        Catch ex As Exception
            lblEmpresa.Text &= vbCrLf & "ERRO: " & ex.Message
            If dReader IsNot Nothing Then dReader.Close()
        End Try

        ' Three outcomes: the search failed, the search found no supplier, or one file is
        ' attempted per supplier found. Each outcome shows its own message box and log line.
        If bRet = False Then
            MsgBox("Falhas na pesquisa de fornecedores.", MsgBoxStyle.Critical, "Autofaturação")
            AddInfo("Erro: Falhas na pesquisa de fornecedores.")
        ElseIf nLidos = 0 Then
            MsgBox("Não existem documentos para exportar no período indicado!", MsgBoxStyle.Information, "Autofaturação")
            AddInfo("Nota: Não existem documentos para exportar no período indicado")
        Else
            Dim N As Integer

            ' The bar scale equals the supplier count, so incrementing it once per supplier ends
            ' exactly at Maximum.
            With BarraP
                .Value = 0
                .Minimum = 0
                .Maximum = nLidos
                .Visible = True
            End With

            For N = 0 To nLidos - 1
                BarraP.Value += 1
                MostraValor(lblBarraP)
                ' DoEvents lets the form repaint the bars and the log between suppliers, because
                ' the whole loop runs on the UI thread.
                Application.DoEvents()

                ID = vID(N)

                ' A failing supplier does not stop the loop. It only counts towards nErros, and
                ' the next supplier is still processed.
                If CriarFicheiroFornecedor(ID) = False Then
                    nErros += 1
                End If

            Next

            If nErros > 0 Then
                MsgBox("Processo concluído, verifique mensagens de erro.")
            Else
                MsgBox("Processo concluído com sucesso.")
            End If

        End If


        ' Returns the search result, not the per-supplier results.
        Return bRet

    End Function

    ''' <summary>
    ''' Builds and writes the audit file of one supplier. It returns True only when every fill step
    ''' and WriteXML succeed. Any exception inside the fill is logged and turns the result into
    ''' False, so no file is written.
    ''' </summary>
    Private Function CriarFicheiroFornecedor(ByVal ID As Long) As Boolean
        Dim sSqlCmd As String = ""
        Dim dReader As SqlClient.SqlDataReader = Nothing

        Dim cbSql As New SqlClient.SqlConnectionStringBuilder(m_Connect)
        Dim iTimeOut As Integer
        iTimeOut = "" & cbSql.Item("Connect Timeout")

        Dim cmd As SqlClient.SqlCommand = m_Conn.CreateCommand
        Dim bRet As Boolean = False

        ' F is a fresh AuditFile for every supplier, so no data carries over between the files of
        ' a run.
        Dim F As AuditFile = New AuditFile


        Dim sFornecedor As String = ""
        Dim sMora As String = ""
        Dim sLoca As String = ""
        Dim sCPostal As String = ""
        Dim sNIF As String = ""
        Dim sPais As String = ""

        ' The starting scale of 5 is replaced by CriarTabelaIVA, which rescales BarraV itself. The
        ' Maximum is adjusted again after that call.
        With BarraV
            .Value = 0
            .Minimum = 0
            .Maximum = 5
            .Visible = True
        End With

        AddInfo("Processar o Fornecedor com ID = " & ID.ToString)
        lblOperacao.Text = "Fornecedor ID = " & ID.ToString

        '   Efetuar a pesquisa este Fornecedor

        sSqlCmd = "SELECT * " & _
                  " FROM Fornecedor " & _
                  " WHERE IdEntidade = " & ID.ToString

        Try

            cmd.CommandText = sSqlCmd
            cmd.CommandTimeout = iTimeOut
            cmd.CommandType = CommandType.Text

            dReader = cmd.ExecuteReader

            ' The query is by IdEntidade, so one row is expected. If several rows came back, the
            ' last one would win. If none comes back, every field stays empty.
            Do While dReader.Read()

                sFornecedor = "" & dReader.GetValue(dReader.GetOrdinal("NomeEntidade"))
                sMora = "" & dReader.GetValue(dReader.GetOrdinal("MoraEntidade"))
                sLoca = "" & dReader.GetValue(dReader.GetOrdinal("LocaEntidade"))
                sCPostal = "" & dReader.GetValue(dReader.GetOrdinal("CPostalEntidade"))
                sNIF = "" & dReader.GetValue(dReader.GetOrdinal("NCTREntidade"))

                sPais = "PT" '--> Somente NIF Portugues o AT exige isto

            Loop

            dReader.Close()

            ' The NIF loses spaces, dots and commas. It then serves as TaxRegistrationNumber,
            ' inside CompanyID, and in place of "$$$" in the output file name.
            sNIF = sNIF.Replace(" ", "") 'Retirar espaços
            sNIF = sNIF.Replace(".", "") 'Retirar pontos
            sNIF = sNIF.Replace(",", "") 'Retirar virgulas

            lblOperacao.Text = "Fornecedor = " & sNIF

            ' Spaces are removed from the locality before it is used both as the CompanyID prefix
            ' and as the address City.
            sLoca = sLoca.Replace(" ", "") 'Retirar espaços

            BarraV.Value += 1

            '----------------------------------------------------------
            '  Prencher a classe
            '----------------------------------------------------------

            With F

                '----------------------------------------------------------
                ' ESPECIFICAÇÂO TECNICA        MASTERFILES
                '----------------------------------------------------------
                .MasterFiles = New AuditFileMasterFiles

                '----------------------------------------------------------
                '  Identificação do Ficheiro
                '----------------------------------------------------------

                .Header = New Header

                ' The header describes the supplier, taken from the Fornecedor row, and not the
                ' company running the program. The company itself appears as the single customer
                ' in CriarClienteUnico.
                With .Header

                    '----------------------------------------------------------
                    ' Versão do Standard Audit File for Tax 1.01_01
                    '         Foi atualizada para a 1.04_01
                    '----------------------------------------------------------
                    .AuditFileVersion = "1.04_01"

                    '----------------------------------------------------------
                    ' ID da Empresa
                    '----------------------------------------------------------
                    If sLoca.Length = 0 Then
                        ' An empty locality is only logged. The file is still built, with a
                        ' CompanyID that begins with a space.
                        AddInfo("Erro na Localidade do fornecedor = Conservatória")
                    End If

                    ' CompanyID is the locality and the NIF joined by a single space, for example
                    ' "Lisboa" and "500000000" give "Lisboa 500000000".
                    .CompanyID = sLoca & " " & sNIF
                    .TaxRegistrationNumber = sNIF

                    .TaxAccountingBasis = TaxAccountingBasis.S

                    .CompanyName = sFornecedor

                    .CompanyAddress = New AddressStructurePT

                    With .CompanyAddress
                        'Rua + Nº Porta
                        .AddressDetail = sMora

                        'Codigo Postal
                        .PostalCode = SAFTv302.Cyraren.Rotinas.CvPostalCode(sCPostal, "PT")

                        'Localidade
                        .City = sLoca

                        'Pais
                        .Country = sPais

                    End With

                    ' FiscalYear, StartDate and EndDate come from the form fields set in
                    ' GerarFicheiroAF_XML. The range can span two years, but FiscalYear takes the
                    ' start year.
                    .FiscalYear = dDataInf.Year


                    .StartDate = dDataInf
                    .EndDate = dDataSup

                    .CurrencyCode = "EUR"

                    ' DateCreated is the time this supplier's file is filled, so each file in one
                    ' run gets its own timestamp.
                    .DateCreated = Now

                    .TaxEntity = "Global"

                    .ProductCompanyTaxID = "999999990"

                    .SoftwareCertificateNumber = 47

                    .ProductID = "GESTÃOEMPRESA/Produtor"

                    ' Only the product version comes from dados. The other producer identification
                    ' fields below are fixed literals.
                    .ProductVersion = dados.Versao

                    .Telephone = "210000000"
                    .Email = "geral@produtor.example"
                    .Website = "www.produtor.example"

                End With

                ' Each later step runs only when the one before returned True. bRet therefore ends
                ' as the result of the first failing step, or of CarregarDocAutoFT when all of
                ' them succeed.
                BarraV.Value += 1
                ' CriarTabelaIVA leaves BarraV at its own Maximum of 10. The next line widens the
                ' scale by exactly the three increments that follow.
                bRet = CriarTabelaIVA(F)
                ' CriarTabelaIVA leaves BarraV full on its own scale; the three steps below go on it.
                BarraV.Maximum = BarraV.Value + 3

                ' CriarClienteUnico reads dados.CPostal.Substring(0, 8). A postal code shorter
                ' than 8 characters throws there, and the general Catch below logs it as a
                ' supplier search error.
                If bRet Then
                    BarraV.Value += 1
                    '----------------------------------------------------------
                    '  Tabela Geral de Entidades
                    '----------------------------------------------------------
                    bRet = CriarClienteUnico(F)

                    If bRet Then
                        BarraV.Value += 1
                        '----------------------------------------------------------
                        '  Gerar as Tabelas de Produtos
                        '----------------------------------------------------------
                        bRet = GerarProdutosAutoFT(F, ID)

                        ' SourceDocuments has to be created before CarregarDocAutoFT, which loads
                        ' this supplier's documents for the period into F.
                        If bRet Then
                            BarraV.Value += 1
                            '----------------------------------------------------------
                            '   Inicializar uma classe... 
                            '----------------------------------------------------------
                            .SourceDocuments = New SourceDocuments
                            '----------------------------------------------------------
                            '   CARREGAR DOCUMENTOS DO CONTRIBUINTE NO INTERVALO 
                            '       DE DATAS ESCOLHIDAS
                            '----------------------------------------------------------
                            bRet = CarregarDocAutoFT(F, ID)

                        End If
                    End If
                End If
            End With

        Catch Dex As DataException
            ' The handlers run from the most specific type to the most general: DataException,
            ' then SqlException, then any other exception. Each one logs its own prefix and sets
            ' the result to False.
            AddInfo("Erro Dados a pesquisar Fornecedor(" & Dex.Message & ")")
            bRet = False
        Catch SQLex As SqlException
            AddInfo("Erro SQL a pesquisar Fornecedor(" & SQLex.Message & ")")
            bRet = False
        Catch ex As Exception
            AddInfo("Erro a pesquisar Fornecedor(" & ex.Message & ")")
            bRet = False
        End Try
        ' After an error the reader must not stay open on the shared m_Conn.
        If dReader IsNot Nothing Then dReader.Close()

        '------------------------------------------------------------------------
        ' Chamar a rotina de criação do XML (ficheiro)
        '------------------------------------------------------------------------
        If bRet Then

            ' Replace changes the name only when it holds "$$$", which GerirNomeFile adds only in
            ' self-billing mode. A NIF of "500 000.000" would appear as "500000000".
            Dim sFileOut As String = NomeFile.Text
            sFileOut = sFileOut.Replace("$$$", sNIF)

            ' Whatever WriteXML returns decides the final result once the fill steps have all
            ' succeeded.
            If WriteXML(sFileOut, F) Then
                AddInfo("Criado com sucesso o ficheiro para a entidade: " & sNIF)
                bRet = True
            Else
                AddInfo("Problemas ao gerar o ficheiro para a entidade: " & sNIF)
                bRet = False
            End If

        End If

        ' The caller counts a False result as one error and moves on to the next supplier.
        Return bRet
    End Function

    ''' <summary>
    ''' Fills MasterFiles.TaxTable with eight fixed IVA entries, all for region PT, in this order:
    ''' RED 5 and 6, INT 12 and 13, NOR 20, 21 and 23, ISE 0. It always returns True. vF is passed
    ''' ByRef, but only members of the object are changed.
    ''' </summary>
    Private Function CriarTabelaIVA(ByRef vF As AuditFile) As Boolean
        Dim N As Integer = 0

        With vF

            ' The bar is rescaled to 10 for this step. The eight increments below leave it at 8,
            ' and it is then forced to 10 at the end.
            With BarraV
                .Value = 0
                .Maximum = 10
            End With

            lblOperacao.Text = " Taxas de Iva:"
            BarraV.Value += 1

            '----------------------------------------------------------
            '  Tabela de Taxas de IVA
            '----------------------------------------------------------
            N = 0

            ' ReDim Preserve starts from the array as it is and sets the last index to N. Each
            ' block below grows the table by one entry and fills that new slot, so after the last
            ' block the array has indices 0 to 7.
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "RED"
                .Description = "Taxa reduzida"
                .TaxExpirationDateSpecified = False
                ' ItemElementName tells the serializer that Item holds a percentage, so 5 means
                ' five percent.
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 5
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "RED"
                .Description = "Taxa reduzida"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 6
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                ' Entries with the same TaxCode differ only by percentage: RED appears with 5 and
                ' 6, INT with 12 and 13, NOR with 20, 21 and 23.
                .TaxCode = "INT"
                .Description = "Taxa Intermédia"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 12
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "INT"
                .Description = "Taxa Intermédia"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 13
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "NOR"
                .Description = "Taxa Normal"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 20
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "NOR"
                .Description = "Taxa Normal"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 21
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "NOR"
                .Description = "Taxa Normal"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                .Item = 23
            End With
            BarraV.Value += 1

            N += 1
            ReDim Preserve .MasterFiles.TaxTable(N)

            .MasterFiles.TaxTable(N) = New TaxTableEntry

            With .MasterFiles.TaxTable(N)
                .TaxType = TaxType.IVA
                .TaxCountryRegion = "PT"
                .TaxCode = "ISE"
                .Description = "Taxa Isenta"
                .TaxExpirationDateSpecified = False
                .ItemElementName = ItemChoiceType2.TaxPercentage
                ' ISE is the exempt entry, with a percentage of 0.
                .Item = 0
            End With

            ' The bar is forced to Maximum so the caller's BarraV.Value + 3 starts from a full
            ' bar.
            BarraV.Value = BarraV.Maximum

            Return True

        End With
    End Function

    ''' <summary>
    ''' Replaces MasterFiles.Customer with a single customer, CustomerID 1. It is filled from the
    ''' running company's own data in dados and marked with SelfBillingIndicator "1". It always
    ''' returns True unless an exception is raised.
    ''' </summary>
    Private Function CriarClienteUnico(ByRef vF As AuditFile) As Boolean

        Dim vC As Customer
        Dim sVar As String = ""

        '----------------------------------------------------------
        '  Venda Diversos
        '----------------------------------------------------------

        vC = New Customer
        With vC
            .CustomerID = 1

            '     Rubrica contabilistica
            .AccountID = "Desconhecido"

            '      Nome da Empresa ou nome do Cliente
            .CompanyName = dados.Empresa

            ' The customer NIF is copied exactly as stored, without the space removal
            ' GerirNomeFile applies to the same value.
            .CustomerTaxID = dados.NIF

            ' Each optional contact block below first loads sVar and sets the element only when
            ' the trimmed text is not empty.
            sVar = ""
            If sVar.Trim.Length > 0 Then
                .Telephone = SAFTv302.Cyraren.Rotinas.SubSTR(sVar, 20)
            End If

            sVar = ""
            If sVar.Trim.Length > 0 Then
                .Fax = SAFTv302.Cyraren.Rotinas.SubSTR(sVar, 20)
            End If

            sVar = ""
            If sVar.Trim.Length > 0 Then
                .Email = sVar
            End If

            sVar = ""
            If sVar.Trim.Length > 0 Then
                .Website = sVar
            End If

            '---------
            '     Endereço de Facturação
            '---------
            .BillingAddress = New AddressStructure

            With .BillingAddress
                ' An empty or blank city is replaced by "Desconhecido", so City is never empty.
                sVar = dados.CSCity
                If sVar.Trim.Length > 0 Then
                    .City = sVar
                Else
                    .City = "Desconhecido"
                End If

                .AddressDetail = dados.Morada

                '----> Somente PT
                sVar = dados.CPostal.Substring(0, 8)
                ' The country is fixed to PT, and that code is passed on to CvPostalCode together
                ' with the first 8 characters of the postal code.
                .Country = "PT"
                .PostalCode = SAFTv302.Cyraren.Rotinas.SubSTR(SAFTv302.Cyraren.Rotinas.CvPostalCode(sVar, .Country), 20)

            End With


            '-------------------------------------------------------------
            '----- Validar se existe conteúdo                      -------
            '-------------------------------------------------------------
            If .CompanyName.Trim.Length = 0 Then
                .CompanyName = "#Não preenchida no Ficheiro#"
            End If
            ' Placeholder texts replace an empty company name or address, so these elements are
            ' never written blank.
            If .BillingAddress.AddressDetail.Trim.Length = 0 Then
                .BillingAddress.AddressDetail = "#Não preenchido no Ficheiro#"
            End If
            .SelfBillingIndicator = "1"

        End With


        '----------------------------------------------------------
        '  Inserir no Vector Global (Classe)
        '----------------------------------------------------------
        ReDim vF.MasterFiles.Customer(0)
        ' ReDim without Preserve drops any earlier customer, so the array always holds just this
        ' one.
        vF.MasterFiles.Customer(0) = vC

        Return True
    End Function

    ''' <summary>
    ''' Adds to MasterFiles.Product every product that appears on this supplier's qualifying
    ''' documents in the period, in IdProduto order. It then appends a fixed "P:-1" free-text
    ''' product. It returns False, and logs the error, if the query or the read fails.
    ''' </summary>
    Private Function GerarProdutosAutoFT(ByRef vF As AuditFile, ByVal ID As Long) As Boolean
        Dim sSqlCmd As String = ""
        Dim dReader As SqlClient.SqlDataReader = Nothing

        Dim cbSql As New SqlClient.SqlConnectionStringBuilder(m_Connect)
        Dim iTimeOut As Integer
        iTimeOut = "" & cbSql.Item("Connect Timeout")

        Dim cmd As SqlClient.SqlCommand = m_Conn.CreateCommand

        Dim V As Product
        Dim bRet As Boolean = False

        Dim iAno As Integer = EspAno.Value
        Dim iMes As Integer = EspMes.Value

        ' The range is worked out again from the form controls in the same way as
        ' GerarFicheiroAF_XML, so the product list covers the same period as the supplier search.
        If bResumoMensal Then
            dDataInf = DateSerial(iAno, iMes, 1)
            dDataSup = LastDayMonth(iAno, iMes)
        Else
            dDataInf = DoDia.Value
            dDataSup = AoDia.Value
        End If

        'Data de Emissão
        sDataInf = Format(dDataInf, "yyyy-MM-dd")
        sDataSup = Format(dDataSup, "yyyy-MM-dd")

        '   Criar as Tabelas de Produtos
        AddInfo("Criar Ficheiros de produtos...")

        ' The inner query returns each distinct IdProduto from the document lines of this
        ' supplier. It uses the same document-type and date filters as the supplier search.
        sSqlCmd = "SELECT L.IdProduto " & _
                  " FROM (  SELECT  IdTipoDoc FROM TipoDocumento  WHERE SAFTTipoDoc IN (24, 25)  AND DestTipoDoc = 2 ) AS T " & _
                  " INNER JOIN Documento AS D ON T.IdTipoDoc = D.IdTipoDoc " & _
                  " INNER JOIN LinhaDocumento AS L ON D.IdDocumento = L.IdDocumento  " & _
                  " WHERE DataEmiDocumento >= '" & dDataInf.ToString("yyyy-MM-dd") & _
                  "' AND DataEmiDocumento <= '" & dDataSup.ToString("yyyy-MM-dd") & _
                  "' AND D.IdEntidade =  " & ID.ToString & " GROUP BY L.IdProduto "

        ' The inner text is wrapped as a subquery and joined to Produto. A LEFT JOIN to Familia
        ' keeps products that have no family and gives them a placeholder group. EAN falls back to
        ' RefProduto when the barcode is blank. SAFTProduto maps 0 to 'P', 1 to 'S' and any other
        ' value to 'O'.
        sSqlCmd = " SELECT P.IdProduto, " & _
                            "RefProduto, " & _
                            "DescProduto,  " & _
                            "ISNULL(DescFamilia,'#Não Preenchida#') as Grupo, " & _
                            " CASE WHEN LEN(LTRIM(RTRIM(CodBarraProduto))) = 0 THEN RefProduto ELSE CodBarraProduto END AS EAN, " & _
                            " CASE SAFTProduto WHEN 0 THEN 'P' WHEN 1 THEN 'S' ELSE 'O' END AS SAFT " & _
                  " FROM ( " & sSqlCmd & ") " & _
                  " AS R  INNER JOIN Produto AS P ON R.IdProduto = P.IdProduto " & _
                  " LEFT JOIN Familia AS T ON P.IdFamilia = T.IdFamilia " & _
                  " ORDER BY P.IdProduto "

        Try

            cmd.CommandText = sSqlCmd
            cmd.CommandTimeout = iTimeOut
            cmd.CommandType = CommandType.Text

            dReader = cmd.ExecuteReader

            Do While dReader.Read()

                V = New Product

                With V

                    ' The product code is "P:" followed by the numeric ID, for example ID 42 gives
                    ' "P:42".
                    .ProductCode = "P:" & CInt("" & dReader.GetValue(dReader.GetOrdinal("IdProduto"))).ToString
                    .ProductDescription = "" & dReader.GetValue(dReader.GetOrdinal("DescProduto"))
                    .ProductGroup = "" & dReader.GetValue(dReader.GetOrdinal("Grupo"))

                    .ProductNumberCode = "" & dReader.GetValue(dReader.GetOrdinal("EAN"))

                    Dim sTipo As String = CStr(dReader.GetValue(dReader.GetOrdinal("SAFT"))).ToUpper

                    ' The letter produced by the query selects the ProductType value.
                    Select Case sTipo
                        Case "O"
                            .ProductType = ProductType.O 'Outros
                        Case "P"
                            .ProductType = ProductType.P 'Produtos
                        Case "S"
                            .ProductType = ProductType.S 'Serviços
                        Case "I"
                            .ProductType = ProductType.I 'Impostos
                    End Select

                    '----------------------------------------------------------
                    '  Prencher campos
                    '----------------------------------------------------------
                    If .ProductNumberCode.Trim().Length = 0 Then .ProductNumberCode = .ProductCode
                    If .ProductDescription.Trim().Length = 0 Then
                        .ProductDescription = "#Não preenchida#"
                    End If

                End With

                ' The first product creates a one-slot array. Each later product grows the array
                ' by one and goes into the new last slot.
                With vF.MasterFiles
                    If .Product Is Nothing Then
                        ReDim Preserve .Product(0)
                    Else
                        ReDim Preserve .Product(.Product.Length)
                    End If
                    .Product(.Product.Length - 1) = V
                End With

            Loop
            dReader.Close()

            V = New Product

            ' The free-text product is appended even when no rows were read. Then it is the only
            ' product in the list.
            V.ProductCode = "P:-1"
            V.ProductDescription = "TEXTO LIVRE"
            V.ProductGroup = "TEXTO LIVRE"
            V.ProductNumberCode = "P:-1"

            V.ProductType = ProductType.O 'Outros

            ' Tipo de Produto - Outros
            With vF.MasterFiles
                If .Product Is Nothing Then
                    ReDim Preserve .Product(0)
                Else
                    ReDim Preserve .Product(.Product.Length)
                End If
                .Product(.Product.Length - 1) = V
            End With


            bRet = True

        Catch ex As Exception
            AddInfo("PRODUTOS ERRO: " & ex.Message)
            bRet = False
            ' On error the reader is closed here, so the shared m_Conn can still run the next
            ' supplier's queries.
            If dReader IsNot Nothing Then dReader.Close()
        End Try

        ' The caller, CriarFicheiroFornecedor, goes on to CarregarDocAutoFT only when this returns
        ' True.
        Return bRet

    End Function


End Class
