''' <summary>
''' The accounting jobs against the stand-in database: opening the window in CTB mode (stopped by the
''' licence check), and, behind that check, the accounting SAF-T file with the rules it rests on:
''' grouping categories and taxonomies, entity merging, the accounting settings; and the invoicing
''' settings that ClsRead reads from the database.
''' </summary>
Public Class Contabilidade
    Inherits Base

    Private Shared ReadOnly Saida As String = Path.Combine(Path.GetTempPath(), "saft-ctb")
    Private Const NS As String = "{urn:OECD:StandardAuditFile-Tax:PT_1.01_01}"
    Private Shared ReadOnly Empresa As String() = {
        "01=ABCDEFGHIJ Empresa Contas, Lda", "02=ABCDEFGHIJ Rua B, 2", "03=ABCDEFGHIJ Lisboa", "04=ABCDEFGHIJ 1000-001",
        "05=ABCDEFGHIJ 501 200 300", "06=ABCDEFGHIJ Lisboa", "07=ABCDEFGHIJ 999", "08=ABCDEFGHIJ 0Sede", "99=ABCDEFGHIJ 2024"}

    ''' <summary>
    ''' A chart with classes 1, 2, 6, 7 and 9 (an account in class 0 is never read), a customer account
    ''' whose entity is in Entidade, a supplier account without one, a customer account never moved;
    ''' journal VD with a sales invoice (document with entity) and a journal entry without document,
    ''' journal CP with two supplier invoices (one with document, one with only the movement's NIF),
    ''' and movements the export leaves out (month 0, after the period, account '11').
    ''' </summary>
    <SetUp> Public Sub Dados()
        Directory.CreateDirectory(Saida)
        File.WriteAllLines(Path.Combine(Saida, "SAFTv6.txt"), Empresa)
        Esquema("contabilidade")
        Sql("contabilidade",
            "INSERT INTO TipoDocumento VALUES (1, 'FT', 'Fatura cliente', 1, 1); INSERT INTO TipoDocumento VALUES (2, 'FF', 'Fatura fornecedor', 2, 0);" &
            "INSERT INTO TipoDocumento VALUES (3, 'OP', 'Operações diversas', 0, 3);" &
            "INSERT INTO Diario VALUES (1, 'VD', 'Vendas'); INSERT INTO Diario VALUES (2, 'CP', 'Compras'); INSERT INTO Diario VALUES (3, 'DV', 'Diversos');" &
            Conta("01", 0, "", "Classe zero", 0, "", "", 0) & Conta("1", 0, "", "Meios financeiros", 0, "", "", 0) &
            Conta("11", 1, "1", "Caixa", 0, "", "", 0) & Conta("111", 2, "11", "Caixa sede", 0, "", "", 1) &
            Conta("21", 1, "2", "Clientes", 0, "", "", 0) & Conta("2111", 2, "21", "Cliente Norte", 1, "Portugal", "500100200", 10) &
            Conta("2121", 2, "21", "Cliente parado", 1, "PT", "700300400", 10) & Conta("2211", 2, "22", "Fornecedor Sul", 2, "", "600200300", 12) &
            Conta("622", 2, "62", "Serviços", 0, "", "", 20) & Conta("711", 2, "71", "Vendas", 0, "", "", 30) &
            Conta("9", 0, "", "Analítica", 0, "", "", 0) & Conta("91", 1, "9", "Centros", 0, "", "", 0) & Conta("911", 2, "91", "Centro 1", 0, "", "", 0) &
            "UPDATE Conta SET DebConta0 = 100, DebConta2 = 50, CreConta3 = 30, DebConta4 = 999 WHERE CodConta = '111';" &
            "INSERT INTO Entidade VALUES (1, '500100200', 'Portugal', 'Norte, SA', 'Rua N, 5', 'Braga', '4700-001');" &
            "INSERT INTO DocMovimento VALUES (1, '2024-02-09', '2024-02-10', '500100200', 'PT', 'FT A/1');" &
            "INSERT INTO DocMovimento VALUES (2, '', '2024-03-12', '600200300', 'PT', '');" &
            Movimento(1, 1, 1, "1", 1, 2, "2024-02-10", "2111", 123, 0, "") & Movimento(2, 1, 1, "1", 1, 2, "2024-02-10", "711", 0, 123, "") &
            Movimento(3, 1, 3, "NULL", 5, 3, "2024-03-05", "111", 50, 0, "") & Movimento(4, 1, 3, "NULL", 5, 3, "2024-03-05", "711", 0, 50, "") &
            Movimento(5, 2, 2, "2", 1, 3, "2024-03-12", "622", 80, 0, "") & Movimento(6, 2, 2, "2", 1, 3, "2024-03-12", "2211", 0, 80, "") &
            Movimento(7, 2, 2, "NULL", 2, 3, "2024-03-20", "622", 20, 0, "800900100") & Movimento(8, 2, 2, "NULL", 2, 3, "2024-03-20", "2211", 0, 20, "800900100") &
            Movimento(9, 1, 3, "NULL", 0, 0, "2024-01-01", "111", 7, 0, "") & Movimento(10, 1, 3, "NULL", 9, 4, "2024-04-02", "111", 7, 0, "") &
            Movimento(11, 1, 3, "NULL", 5, 3, "2024-03-05", "11", 7, 0, "") &
            "UPDATE Movimento SET DescMov = 'Acerto' WHERE IdMov IN (3, 4)")
    End Sub

    Private Shared Function Conta(ByVal Cod As String, ByVal Tipo As Integer, ByVal Sup As String, ByVal Desc As String, ByVal Saft As Integer, ByVal Pais As String, ByVal Nif As String, ByVal Tax As Integer) As String
        Return String.Format("INSERT INTO Conta VALUES ({0}, '{1}', {2}, '{3}', '{4}', {5}, '{6}', '{7}', '', {8}, {9});",
                             CInt(Cod), Cod, Tipo, Sup, Desc, Saft, Pais, Nif, Tax, String.Join(", ", Enumerable.Repeat("0", 34)))
    End Function

    Private Shared Function Movimento(ByVal Id As Integer, ByVal Diario As Integer, ByVal Tipo As Integer, ByVal Doc As String, ByVal Num As Integer, ByVal Mes As Integer, ByVal Data As String, ByVal Cod As String, ByVal Deb As Integer, ByVal Cre As Integer, ByVal Nif As String) As String
        Return String.Format("INSERT INTO Movimento VALUES ({0}, {1}, {2}, {3}, {4}, {5}, '{6}', '{7}', 'Mov {0}', {8}, {9}, '{10}', 'ana', '{6} 10:00:00');",
                             Id, Diario, Tipo, Doc, Num, Mes, Data, Cod, Deb, Cre, Nif)
    End Function

    Private Shared ReadOnly Nomes As String() = {"m_Conn", "m_ConnLin", "m_ConnPag", "m_ConnProc"}

    ''' <summary>Exports once from a new window (Preparar), then closes its connections.</summary>
    Private Function Exportar(ByVal Tax As String) As XDocument
        Dim F As frmSAFT = Preparar(Tax)
        Try
            Return Gerar(F)
        Finally
            Fechar(F)
        End Try
    End Function

    Private Shared Sub Fechar(ByVal F As frmSAFT)
        For Each N As String In Nomes
            CType(Campo(F, N), SqlConnection).Close()
        Next
    End Sub

    ''' <summary>
    ''' Opens the window in CTB mode, then puts it behind the licence check as Iniciar would with
    ''' accepted company data (SAFTv6.txt read with Sempre, the four connections, the document types),
    ''' and sets the period January to March 2024.
    ''' </summary>
    Private Function Preparar(ByVal Tax As String) As frmSAFT
        Dim F As frmSAFT = Abrir("CTB", "", 2024, 3, Tax)
        Dim L As New ClsRead(Ligacao("contabilidade"), "CTB", Saida)
        L.Sempre = True
        Assert.IsTrue(L.ReadFile())
        Definir(F, "dados", L)
        For Each N As String In Nomes
            Dim C As New SqlConnection(Ligacao("contabilidade"))
            C.Open()
            Definir(F, N, C)
        Next
        Chamar(F, "LoadDocumentosCTB")
        Dim Tipos As ListView = Campo(F, "ListaDocs")
        Assert.AreEqual({"FT:Anexo I/O", "FF:Anexo P", "OP:"}, Tipos.Items.Cast(Of ListViewItem).Select(Function(I) I.Text & ":" & I.SubItems(2).Text).ToArray())
        CType(Campo(F, "DoDia"), DateTimePicker).Value = New Date(2024, 1, 1)
        CType(Campo(F, "AoDia"), DateTimePicker).Value = New Date(2024, 3, 15)
        Return F
    End Function

    ''' <summary>Clicks btn_Saft; returns the file read back, or Nothing when none was written.</summary>
    Private Function Gerar(ByVal F As frmSAFT) As XDocument
        Dim Ficheiro As String = Path.Combine(Saida, "ctb.xml")
        File.Delete(Ficheiro)
        CType(Campo(F, "NomeFile"), Label).Text = Ficheiro
        Mensagens.Clear()
        Clicar(F, "btn_Saft")
        Esperar(Function() Mensagens.Count > 0, 5)
        Return If(File.Exists(Ficheiro), XDocument.Load(Ficheiro), Nothing)
    End Function

    Private Shared Function Valores(ByVal X As XContainer, ByVal Nome As String) As String()
        Return X.Descendants(NS & Nome).Select(Function(E) E.Value).ToArray()
    End Function

    ''' <summary>Each account as "AccountID GroupingCategory GroupingCode TaxonomyCode".</summary>
    Private Shared Function Contas(ByVal X As XDocument) As String()
        Return X.Descendants(NS & "Account").Select(Function(A) String.Join(" ", A.Elements().
            Where(Function(E) {"AccountID", "GroupingCategory", "GroupingCode", "TaxonomyCode"}.Contains(E.Name.LocalName)).Select(Function(E) E.Value))).ToArray()
    End Function

    ''' <summary>Each line of a transaction as "D|C AccountID Amount".</summary>
    Private Shared Function Linhas(ByVal T As XElement) As String()
        Return T.Descendants(NS & "DebitLine").Concat(T.Descendants(NS & "CreditLine")).
            Select(Function(L) L.Name.LocalName(0) & " " & L.Element(NS & "AccountID").Value & " " & CDec(Val(L.Elements().Last().Value)).ToString()).ToArray()
    End Function

    <Test> Public Sub AbrirContabilidade()
        ' CTB mode reads SAFTv6.txt from the program's folder, and the licence check refuses its lines.
        Dim Programa As String
        Using G As New frmSAFT("", "CTB", "", 2024, 3, "T1", 0, 0, 0, 0)
            Programa = Campo(G, "sPathFile")
        End Using
        Dim Txt As String = Path.Combine(Programa, "SAFTv6.txt")
        File.WriteAllLines(Txt, Empresa)
        Try
            Dim F As frmSAFT = Abrir("CTB", "", 2024, 3, "T1")
            Assert.AreEqual("Valores da Empresa Inválidos.", CType(Campo(F, "lblEmpresa"), Label).Text)
            Assert.IsFalse(CType(Campo(F, "btn_Saft"), Button).Enabled Or CType(Campo(F, "btn_File"), Button).Enabled)
            Assert.IsFalse(CType(Campo(F, "chkZIP"), CheckBox).Enabled Or CType(Campo(F, "chkEmail"), CheckBox).Enabled)
            Assert.IsTrue(CType(Campo(F, "btn_Close"), Button).Enabled)
            Assert.AreEqual(0, CType(Campo(F, "ListaDocs"), ListView).Items.Count)
        Finally
            File.Delete(Txt)
        End Try
    End Sub

    <Test> Public Sub FicheiroDeContabilidade()
        Dim X As XDocument = Exportar("T1")
        Assert.AreEqual({"Fim de exportação SAF-T(PT)"}, Mensagens.ToArray())
        Assert.AreEqual("C", Valores(X, "TaxAccountingBasis")(0))
        Assert.AreEqual("Lisboa 999", Valores(X, "CompanyID")(0))
        Assert.AreEqual("501200300", Valores(X, "TaxRegistrationNumber")(0))
        Assert.AreEqual({"2024-01-01", "2024-03-31"}, {Valores(X, "StartDate")(0), Valores(X, "EndDate")(0)})
        ' Chart: classes 1 to 9 by code; GR/GA/GM by TipoConta (AR/AA/AM in class 9); codes over two
        ' characters carry their parent; only GM accounts carry the taxonomy code.
        Dim Plano As XElement = X.Descendants(NS & "GeneralLedgerAccounts").Single()
        Assert.AreEqual("M", Plano.Element(NS & "TaxonomyReference").Value)
        Assert.AreEqual({"1 GR", "11 GA", "111 GM 11 1", "21 GA", "2111 GM 21 10", "2121 GM 21 10", "2211 GM 22 12",
                         "622 GM 62 20", "711 GM 71 30", "9 AR", "91 AA", "911 AM 91"}, Contas(X))
        ' Closing balances add the periods up to the end month (March), opening is period 0.
        Dim Caixa As XElement = Plano.Elements(NS & "Account").Single(Function(A) A.Element(NS & "AccountID").Value = "111")
        Assert.AreEqual({"100", "0", "150", "30"}, {"OpeningDebitBalance", "OpeningCreditBalance", "ClosingDebitBalance", "ClosingCreditBalance"}.
                        Select(Function(N) CDec(Val(Caixa.Element(NS & N).Value)).ToString()).ToArray())
        ' Journals with movements, by code descending; months 0, dates after March and account 11 are left out.
        Dim Lancamentos As XElement = X.Descendants(NS & "GeneralLedgerEntries").Single()
        Assert.AreEqual({"VD", "CP"}, Valores(Lancamentos, "JournalID"))
        Assert.AreEqual("4", Lancamentos.Element(NS & "NumberOfEntries").Value)
        Assert.AreEqual(273D, CDec(Val(Lancamentos.Element(NS & "TotalDebit").Value)))
        Assert.AreEqual(273D, CDec(Val(Lancamentos.Element(NS & "TotalCredit").Value)))
        Assert.AreEqual({"2024-02-09 VD FT1", "2024-03-05 VD OP5", "2024-03-12 CP FF1", "2024-03-20 CP FF2"}, Valores(Lancamentos, "TransactionID"))
        Dim Venda As XElement = Lancamentos.Descendants(NS & "Transaction").First()
        ' The document gives date, posting date, description and the customer.
        Assert.AreEqual({"2", "2024-02-09", "ana", "FT A/1", "FT1", "R", "2024-02-10", "1"},
                        {"Period", "TransactionDate", "SourceID", "Description", "DocArchivalNumber", "TransactionType", "GLPostingDate", "CustomerID"}.
                        Select(Function(N) Venda.Element(NS & N).Value).ToArray())
        Assert.AreEqual({"D 2111 123", "C 711 123"}, Linhas(Venda))
        ' Without a document: the movement's description and date, no entity.
        Dim Diversos As XElement = Lancamentos.Descendants(NS & "Transaction").ElementAt(1)
        Assert.AreEqual({"Acerto", "2024-03-05", "J"}, {"Description", "TransactionDate", "TransactionType"}.Select(Function(N) Diversos.Element(NS & N).Value).ToArray())
        Assert.IsNull(Diversos.Element(NS & "CustomerID"))
        Assert.AreEqual({"3", "4"}, Valores(Lancamentos, "SupplierID"))
        Assert.AreEqual({"D 111 50", "C 711 50"}, Linhas(Diversos))
        Assert.AreEqual({"D 622 80", "C 2211 80"}, Linhas(Lancamentos.Descendants(NS & "Transaction").ElementAt(2)))
        ' Entities: account entities (SAFTConta 1/2) merged with the movements' by NIF and country;
        ' an account entity no movement uses is not written.
        Dim Cliente As XElement = X.Descendants(NS & "Customer").Single()
        Assert.AreEqual({"1", "2111", "500100200", "Norte, SA", "Rua N, 5", "Braga", "4700-001", "PT"},
                        Cliente.Descendants().Where(Function(E) Not E.HasElements).Select(Function(E) E.Value).Take(8).ToArray())
        Assert.AreEqual({"3", "2211", "600200300", "Fornecedor Sul", "4", "Desconhecido", "800900100", "Desconhecido"},
                        X.Descendants(NS & "Supplier").SelectMany(Function(S) {"SupplierID", "AccountID", "SupplierTaxID", "CompanyName"}.
                        Select(Function(N) S.Element(NS & N).Value)).ToArray())
    End Sub

    <Test> Public Sub ErrosNasTaxonomiasENifs()
        ' With a taxonomy, a GM account with code 0 is an error; the file is still written.
        Sql("contabilidade", "UPDATE Conta SET CodeTax = 0 WHERE CodConta = '622'")
        Dim X As XDocument = Exportar("T1")
        Assert.AreEqual({"Ficheiro gerado mas com erro(s) nas taxonomias..."}, Mensagens.ToArray())
        Assert.Contains("622 GM 62 0", Contas(X))
        ' A customer's document without NIF is another.
        Sql("contabilidade", "UPDATE DocMovimento SET NifEntDoc = '' WHERE IdDoc = 1")
        Exportar("T1")
        Assert.AreEqual({"Ficheiro gerado mas com erro(s) nas taxonomias e Nifs..."}, Mensagens.ToArray())
        ' Without a taxonomy (O) every GM account has code 1, so only the NIF is wrong.
        X = Exportar("")
        Assert.AreEqual({"Ficheiro gerado mas com erro(s) no(s) Nif(s)..."}, Mensagens.ToArray())
        Assert.AreEqual("O", Valores(X, "TaxonomyReference")(0))
        Assert.AreEqual({"1"}, Valores(X, "TaxonomyCode").Distinct().ToArray())
    End Sub

    <Test> Public Sub EntidadesDosMovimentos()
        ' A customer document whose NIF and country are an Entidade's, on an account of another
        ' entity; a movement without document on a customer account whose entity is in Entidade.
        Sql("contabilidade", "INSERT INTO Entidade VALUES (2, '300400500', 'PT', 'Terceiro, Lda', 'Rua T, 3', 'Faro', '8000-001');" &
            "INSERT INTO Entidade VALUES (3, '700300400', 'PT', 'Parado, SA', 'Rua P, 7', 'Beja', '7800-001');" &
            "INSERT INTO DocMovimento VALUES (3, '2024-03-01', '2024-03-02', '300400500', 'PT', 'FT A/2');" &
            Movimento(12, 1, 1, "3", 2, 3, "2024-03-02", "2111", 10, 0, "") & Movimento(13, 1, 1, "3", 2, 3, "2024-03-02", "711", 0, 10, "") &
            Movimento(14, 1, 1, "NULL", 3, 3, "2024-03-03", "2121", 5, 0, "") & Movimento(15, 1, 1, "NULL", 3, 3, "2024-03-03", "711", 0, 5, ""))
        Dim X As XDocument = Exportar("T1")
        Assert.AreEqual({"Fim de exportação SAF-T(PT)"}, Mensagens.ToArray())
        Dim Clientes = X.Descendants(NS & "Customer").ToDictionary(Function(C) C.Element(NS & "CustomerID").Value, Function(C) C.Element(NS & "CustomerTaxID").Value & " " & C.Element(NS & "CompanyName").Value)
        Dim Cliente = Function(Transacao As String) Clientes(X.Descendants(NS & "Transaction").Single(Function(T) T.Element(NS & "TransactionID").Value = Transacao).Element(NS & "CustomerID").Value)
        Assert.AreEqual("300400500 Terceiro, Lda", Cliente("2024-03-01 VD FT2"))
        Assert.AreEqual("700300400 Parado, SA", Cliente("2024-03-03 VD FT3"))
    End Sub

    <Test> Public Sub DiarioOuContaIlegivel()
        ' A journal whose movement cannot be read stops the export: no file without its movements.
        Sql("contabilidade", "UPDATE Movimento SET InsertDate = NULL WHERE IdMov = 1")
        Assert.IsNull(Exportar("T1"))
        StringAssert.StartsWith("Erro em Linhas Movimentos:", Mensagens(0))
        ' An account without a type stops it too; put right, it exports from the same window.
        Sql("contabilidade", "UPDATE Movimento SET InsertDate = '2024-02-10 10:00:00' WHERE IdMov = 1; UPDATE Conta SET TipoConta = NULL WHERE CodConta = '622'")
        Dim F As frmSAFT = Preparar("T1")
        Try
            Assert.IsNull(Gerar(F))
            StringAssert.StartsWith("Erro no Plano de Contas:", Mensagens(0))
            Sql("contabilidade", "UPDATE Conta SET TipoConta = 2 WHERE CodConta = '622'")
            Assert.IsNotNull(Gerar(F))
            Assert.AreEqual({"Fim de exportação SAF-T(PT)"}, Mensagens.ToArray())
        Finally
            Fechar(F)
        End Try
    End Sub

    <Test> Public Sub DefinicoesDaContabilidade()
        ' ConfigParam codes: 1/2 and 101/102 mixed ranges, 10-51 customers, 110-151 suppliers (tens digit
        ' the slot, units 0 from and 1 to); unknown codes are ignored; absent codes keep the defaults.
        Sql("contabilidade", String.Join(";", {"1, '2781'", "2, '2789'", "10, '2111'", "11, '2119'", "51, '2159'", "101, '2782'",
            "102, '2788'", "110, '2211'", "151, '2259'", "99, '9999'"}.Select(Function(V) "INSERT INTO ConfigParam VALUES (" & V & ")")))
        Dim S As New ClsCtbStettings(Ligacao("contabilidade"), 30)
        Assert.IsTrue(S.ReadSettings())
        Assert.AreEqual({"2781", "2789", "2782", "2788"}, {S(1), S.ContaMista_A(1), S(2), S.ContaMista_A(2)})
        Assert.AreEqual({"2111", "2119", "", "2159"}, {S.ContaCli_DE(1), S.ContaCli_A(1), S.ContaCli_DE(5), S.ContaCli_A(5)})
        Assert.AreEqual({"2211", "22199999999999999999", "261", "2619999999999999999", "", "2259"},
                        {S.ContaForDE(1), S.ContaForA(1), S.ContaForDE(2), S.ContaForA(2), S.ContaForDE(5), S.ContaForA(5)})
        Assert.IsEmpty(Mensagens)
        ' A row without a code stops the reading with a message box; what was read is kept.
        Sql("contabilidade", "INSERT INTO ConfigParam VALUES (NULL, '1')")
        S = New ClsCtbStettings(Ligacao("contabilidade"), 30)
        Assert.IsFalse(S.ReadSettings())
        Esperar(Function() Mensagens.Count > 0, 5)
        StringAssert.StartsWith("Erro Genérico em Settings CTB:", Mensagens.Single())
        Assert.AreEqual("2259", S.ContaForA(5))
        ' No connection: False and the reason in Mensagem, without a message box.
        S = New ClsCtbStettings("Data Source=127.0.0.1,1;Initial Catalog=x;User ID=sa;Password=x;Connect Timeout=2", 30)
        Assert.IsFalse(S.ReadSettings())
        StringAssert.StartsWith("Erro na Abertura da Ligação:", S.Mensagem)
        Assert.AreEqual(1, Mensagens.Count)
    End Sub

    <Test> Public Sub ParametrosDaFacturacao()
        ' Invoicing mode reads the company from Config ID 2 and the settings from ConfigBig/ConfigParam.
        Esquema("gestao")
        Sql("gestao", "INSERT INTO Config VALUES (1, 'Outra', '1', '1', 'X', '1111-111 Outra');" &
            "INSERT INTO Config VALUES (2, 'Empresa Teste, Lda', '500 100 200', '2024.1', 'Rua A, 1', '4000-001 Porto');" &
            "INSERT INTO ConfigBig VALUES ('P010', ' /tmp/saft '); INSERT INTO ConfigBig VALUES ('SF_PARA', 'tc@example.com');" &
            "INSERT INTO ConfigBig VALUES ('SF_CC', 'cc@example.com'); INSERT INTO ConfigBig VALUES ('A001', 'smtp.example:25');" &
            "INSERT INTO ConfigBig VALUES ('A002', 'Empresa'); INSERT INTO ConfigBig VALUES ('A003', 'login'); INSERT INTO ConfigBig VALUES ('B001', '123');" &
            "INSERT INTO ConfigParam VALUES ('SF_CY', 'Porto'); INSERT INTO ConfigParam VALUES ('SF_NU', '12345');" &
            "INSERT INTO ConfigParam VALUES ('SF_ES', 'Loja 1'); INSERT INTO ConfigParam VALUES ('SF_TE', '1');" &
            "INSERT INTO ConfigParam VALUES ('SF_ZIP', '1'); INSERT INTO ConfigParam VALUES ('SF_EMAIL', '2'); INSERT INTO ConfigParam VALUES ('SF_AUTO', '1')")
        Dim L As New ClsRead(Ligacao("gestao"), "FACT", "/nada")
        Assert.IsTrue(L.GetDados())
        Assert.AreEqual({"Empresa Teste, Lda", "500 100 200", "2024.1", "4000-001" & Space(20), "Porto", "/tmp/saft"}, {L.Empresa, L.NIF, L.Versao, L.CPostal, L.Cidade, L.PathFile})
        Assert.AreEqual({"Porto", "12345", "Loja 1"}, {L.CSCity, L.CSNumero, L.Estabelecimento})
        Assert.AreEqual(1, L.TipoSistema)
        Assert.AreEqual({"tc@example.com", "cc@example.com", "smtp.example:25", "Empresa", "login"}, {L.EmailTO, L.EmailCC, L.EmailSMTP, L.EmailSendName, L.EmailLogin})
        Assert.AreEqual(123, L.UserATNumero)
        ' Only 1 turns an option on.
        Assert.AreEqual({True, False, True}, {L.FazZip, L.EnviaEmail, L.EnviaAutoAT})
        ' A postal code field without the city is refused.
        Sql("gestao", "UPDATE Config SET CodPostalEmpresa = '4000-001' WHERE ID = 2")
        L = New ClsRead(Ligacao("gestao"), "FACT", "/nada")
        Assert.IsFalse(L.GetDados())
        StringAssert.StartsWith("Carregar parametros:", L.Mensagem)
    End Sub
End Class
