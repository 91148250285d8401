''' <summary>
''' The invoicing data set and the helpers that the invoicing tests (Facturacao, Envio) share.
''' </summary>
Public MustInherit Class DadosFacturacao
    Inherits Base

    ''' <summary>
    ''' Shared folder for every file the tests write. Dados also stores it in ConfigBig as P010,
    ''' which is why the window's default names start with it, as in Saida &amp;
    ''' "\SAFT_500100200_Sede_2024.xml".
    ''' </summary>
    Protected Shared ReadOnly Saida As String = Path.Combine(Path.GetTempPath(), "saft-testes")
    ''' <summary>
    ''' The SAF-T namespace in the "{uri}" form that XName accepts, so NS &amp; "InvoiceNo" builds a
    ''' qualified name. Without the prefix, Descendants and Element would match nothing in the
    ''' generated files.
    ''' </summary>
    Protected Const NS As String = "{urn:OECD:StandardAuditFile-Tax:PT_1.01_01}"

    ''' <summary>
    ''' A company with customers, a supplier, products and, in March 2024, an invoice, a credit note,
    ''' a simplified invoice to a final consumer, a budget, a transport guide, a receipt and a
    ''' self-billing invoice; an invoice of April 2024 is outside the month.
    ''' </summary>
    <SetUp> Public Sub Dados()
        ' CreateDirectory does nothing when the folder already exists, so running it before every
        ' test is harmless.
        Directory.CreateDirectory(Saida)
        Esquema("gestao")
        ' Among the seeded rows, the NIF keeps its spaces ('500 100 200'). File names drop them,
        ' while the e-mail subject template SF_ASS shows them as written. A001 points at the local
        ' mail port, taken from SMTP_PORT or else 2525. Customer 3's NIF 'CONSUMIDOR' marks the
        ' final consumer. Document 6 is FT A/2, dated April, so it falls outside March. The
        ' receipt of 123 settles invoice 1 in full through LiquidaCC, and ReciboPorRegularizar
        ' changes that amount.
        Sql("gestao", "INSERT INTO Config VALUES (2, 'Empresa Teste, Lda', '500 100 200', '2024.1', 'Rua A, 1', '4000-001 Porto');" &
            "INSERT INTO ConfigBig VALUES ('P010', '" & Saida & "'); INSERT INTO ConfigBig VALUES ('SF_ASS', 'SAF-T ![C] ![M]/![A]');" &
            "INSERT INTO ConfigBig VALUES ('SF_MSG', 'Segue o ficheiro de ![N]'); INSERT INTO ConfigBig VALUES ('SF_PARA', 'contabilista@example.com');" &
            "INSERT INTO ConfigBig VALUES ('A001', '127.0.0.1:" & If(Environment.GetEnvironmentVariable("SMTP_PORT"), "2525") & "');" &
            "INSERT INTO ConfigParam VALUES ('SF_CY', 'Porto'); INSERT INTO ConfigParam VALUES ('SF_NU', '12345');" &
            "INSERT INTO ConfigParam VALUES ('SF_ES', 'Sede'); INSERT INTO ConfigParam VALUES ('SF_TE', '0');" &
            "INSERT INTO ConfigParam VALUES ('SF_ZIP', '1'); INSERT INTO ConfigParam VALUES ('SF_EMAIL', '1');" &
            "INSERT INTO TipoDocumento VALUES (1, 'FT', 'Fatura', 1, 1, 0, 1, 'A', 0);" &
            "INSERT INTO TipoDocumento VALUES (2, 'NC', 'Nota de crédito', 1, 2, 0, 4, 'A', 0);" &
            "INSERT INTO TipoDocumento VALUES (3, 'FS', 'Fatura simplificada', 1, 1, 0, 19, 'B', 0);" &
            "INSERT INTO TipoDocumento VALUES (4, 'OR', 'Orçamento', 1, 1, 0, 32, 'A', 0);" &
            "INSERT INTO TipoDocumento VALUES (5, 'GT', 'Guia de transporte', 1, 1, 0, 12, 'A', 0);" &
            "INSERT INTO TipoDocumento VALUES (6, 'RG', 'Recibo', 1, 5, 0, 9, 'A', 0);" &
            "INSERT INTO TipoDocumento VALUES (7, 'AF', 'Autofatura', 2, 3, 0, 24, 'F', 0);" &
            "INSERT INTO Cliente VALUES (1, 'Cliente Um', 'Rua B, 2', 'Lisboa', '1000001', '123 456 789', NULL, 0, 0);" &
            "INSERT INTO Cliente VALUES (2, 'Cliente Dois', 'Rua C', 'Faro', '8000-001', '234567890', NULL, 0, 0);" &
            "INSERT INTO Cliente VALUES (3, 'Consumidor final', '', '', '', 'CONSUMIDOR', NULL, 0, 0);" &
            "INSERT INTO Fornecedor VALUES (10, 'Fornecedor Dez', 'Rua D', 'Vila Real', '5000-001', '987 654 321', NULL, 0);" &
            "INSERT INTO Produto VALUES (1, 'PAR', 'Parafuso', NULL, '', 0); INSERT INTO Produto VALUES (2, 'SRV', 'Serviço', NULL, '560', 1);" &
            "INSERT INTO TipoIva VALUES (23, 0); INSERT INTO TipoIva VALUES (6, 0);" &
            "INSERT INTO TipoIvaIsencao VALUES ('I1', 'M07', 'Isento artigo 9.º', 0);" &
            Documento(1, 1, 1, 1, "2024-03-05", 123, 23) &
            "INSERT INTO LinhaDocumento VALUES (1, 1, 1, NULL, 'Parafuso', 10, 'UN', 100, 23, '');" &
            Documento(2, 2, 1, 1, "2024-03-10", 12.3, 2.3) &
            "INSERT INTO LinhaDocumento VALUES (2, 1, 1, 1, 'Devolução', -1, 'UN', -10, 23, '');" &
            "INSERT INTO DocumentoInfo VALUES (2, 0, 0, 1, 'Devolução de mercadoria');" &
            Documento(3, 3, 3, 1, "2024-03-12", 50, 0) &
            "INSERT INTO LinhaDocumento VALUES (3, 1, 2, NULL, 'Serviço', 1, 'UN', 50, 0, 'I1');" &
            Documento(4, 4, 2, 1, "2024-03-15", 61.5, 11.5) &
            "INSERT INTO LinhaDocumento VALUES (4, 1, 1, NULL, 'Parafuso', 5, 'UN', 50, 23, '');" &
            Documento(5, 5, 2, 1, "2024-03-20", 0, 0) &
            "INSERT INTO LinhaDocumento VALUES (5, 1, 1, NULL, 'Parafuso', 4, 'UN', 0, 23, '');" &
            "UPDATE Documento SET LocalCarga = 'Armazém Porto', LocalDescarga = 'Faro', DataCarga = '2024-03-20 09:00:00' WHERE IdDocumento = 5;" &
            Documento(6, 1, 2, 2, "2024-04-02", 246, 46) &
            "INSERT INTO LinhaDocumento VALUES (6, 1, 1, NULL, 'Parafuso', 20, 'UN', 200, 23, '');" &
            Documento(7, 7, 10, 1, "2024-03-25", 61.5, 11.5) &
            "INSERT INTO LinhaDocumento VALUES (7, 1, 2, NULL, 'Serviço', 1, 'UN', 50, 23, '');" &
            "INSERT INTO CCorrente VALUES (1, 1, 1, 1, 1, 'FT A/1', '2024-03-05', 0, 123, 0, NULL, '2024-03-05 10:00:00', 'Cliente Um', 'Rua B', 'Lisboa', '1000-001', '123456789', 'PT', 'ana', 'FT A/1', '', 0);" &
            "INSERT INTO CCorrente VALUES (2, 6, 1, NULL, 1, 'RG A/1', '2024-03-30', 0, 123, 0, NULL, '2024-03-30 10:00:00', 'Cliente Um', 'Rua B', 'Lisboa', '1000-001', '123456789', 'PT', 'ana', '', '', 0);" &
            "INSERT INTO LiquidaCC VALUES (1, 2, 1, 0, 123, 0);" &
            "INSERT INTO MOVIMENTOCONTAB VALUES (2, 1, '2024-03-30 10:00:00', 0, 123); INSERT INTO TIPOPAGAMENTO VALUES (1, 13)")
    End Sub

    ''' <summary>
    ''' Builds an INSERT ... SELECT that copies the name, address, postal code and NIF from
    ''' whichever of Cliente or Fornecedor has IdEntidade = Ent. The UNION ALL is what lets
    ''' Documento(7, 7, 10, ...) pick up 'Fornecedor Dez'. An id found in neither table inserts no
    ''' row, and one found in both inserts two.
    ''' </summary>
    Protected Shared Function Documento(ByVal Id As Integer, ByVal Tipo As Integer, ByVal Ent As Integer, ByVal Num As Integer, ByVal Data As String, ByVal Total As Decimal, ByVal Iva As Decimal) As String
        ' InvariantCulture keeps decimals such as 12.3 written with a dot inside the SQL under any
        ' thread culture. {4} is used twice, once as the issue date and once as InsertDate at
        ' noon. Every document starts closed (Facturado 1) and not yet exported (ExpDocSAFT 0).
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
            "INSERT INTO Documento (IdDocumento, IdTipoDoc, IdEntidade, NumDocumento, DataEmiDocumento, DataDisp1Documento, TotDoc, TotIva, InsertDate, Facturado, " &
            "NomeCliente, MoradaCliente, LocalidadeCliente, CPostalCliente, NContribuinteCliente, ControloUser, SAFT_Assinatura, ExpDocSAFT) " &
            "SELECT {0}, {1}, {2}, {3}, '{4}', '', {5}, {6}, '{4} 12:00:00', 1, NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, 'ana', '', 0 " &
            "FROM (SELECT NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, IdEntidade FROM Cliente UNION ALL " &
            "SELECT NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, IdEntidade FROM Fornecedor) AS E WHERE IdEntidade = {2};",
            Id, Tipo, Ent, Num, Data, Total, Iva)
    End Function

    ''' <summary>
    ''' Generates with btn_Saft into the given file (removed first) and returns the file read back,
    ''' or Nothing when no file was written.
    ''' </summary>
    Protected Function Gerar(ByVal F As frmSAFT, ByVal Ficheiro As String) As XDocument
        ' Removing the file first means a file left by an earlier run cannot make the File.Exists
        ' check below report success. File.Delete does not throw when the file is missing.
        File.Delete(Ficheiro)
        ' The label's text is the path the window writes to.
        CType(Campo(F, "NomeFile"), Label).Text = Ficheiro
        ' Setup turns SF_ZIP and SF_EMAIL on, so both boxes start checked and must be cleared to
        ' get only the XML.
        CType(Campo(F, "chkZIP"), CheckBox).Checked = False
        CType(Campo(F, "chkEmail"), CheckBox).Checked = False
        ' The file is read straight after the click. Unlike Exportar in Envio, there is no wait
        ' for the worker here.
        Clicar(F, "btn_Saft")
        ' Nothing is what the failure tests assert: an open document, a misconfigured type, an
        ' unsettled receipt or an interruption leave no file.
        Return If(File.Exists(Ficheiro), XDocument.Load(Ficheiro), Nothing)
    End Function

    ''' <summary>
    ''' Returns the text of every element with that local name at any depth, in document order. When
    ''' there are none the array is empty, which is what IsEmpty checks. Example: for "InvoiceNo"
    ''' the normal file gives {"FT A/1", "NC A/1", "FS B/1"}.
    ''' </summary>
    Protected Shared Function Valores(ByVal X As XDocument, ByVal Nome As String) As String()
        Return X.Descendants(NS & Nome).Select(Function(E) E.Value).ToArray()
    End Function

    Protected Shared Function Texto(ByVal F As frmSAFT, ByVal Controlo As String) As String
        ' Campo's result is cast to Control so that one helper reads the text of labels and
        ' buttons alike.
        Return CType(Campo(F, Controlo), Control).Text
    End Function

    ''' <summary>Shows the window as the caller does: its Load starts Tm_Load, whose tick runs Iniciar.</summary>
    Protected Shared Sub Mostrar(ByVal F As frmSAFT)
        ' Show raises Load, which starts Tm_Load. The controls are only set up once its tick has
        ' run Iniciar.
        F.Show()
        ' Waits for the timer to disable itself, with a limit of 10. The result is not checked, so
        ' a timeout here surfaces only in later assertions.
        Esperar(Function() Not CType(Campo(F, "Tm_Load"), Timer).Enabled, 10)
    End Sub
End Class

''' <summary>
''' The invoicing jobs against the stand-in database: opening the window in each mode, choosing the
''' file, the SAF-T file, the monthly summary, self-billing and validation; and the rules of the
''' document steps that stop an export or shape its lines and customers.
''' </summary>
Public Class Facturacao
    Inherits DadosFacturacao

    <Test> Public Sub AbrirFacturacao()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim Empresa As String = CType(Campo(F, "lblEmpresa"), Label).Text
        ' The company block joins name, street, city and postal code with CrLf.
        StringAssert.StartsWith("Empresa Teste, Lda" & vbCrLf & "Rua A, 1" & vbCrLf & "Porto" & vbCrLf & "4000-001", Empresa)
        ' The NIPC is shown with its spaces, unlike in the file name.
        StringAssert.EndsWith("NIPC:500 100 200" & vbCrLf & "Sistema Unico/Centralizado", Empresa)
        ' Normal invoicing lists the types with DestTipoDoc 1 and a listed SAFT code.
        Dim Lista As ListView = Campo(F, "ListaDocs")
        ' Of the seven seeded types, GT, RG and AF are not listed in normal mode.
        Assert.AreEqual({"FT", "NC", "FS", "OR"}, Lista.Items.Cast(Of ListViewItem).Select(Function(I) I.Text).ToArray())
        ' The third column shows "Fatura Simplificada", not the table's 'Fatura simplificada', so
        ' the label does not come from the TipoDocumento description.
        Assert.AreEqual("Fatura Simplificada", Lista.Items(2).SubItems(2).Text)
        ' The normal-mode name is folder, NIF without spaces, SF_ES and year, with no month.
        Assert.AreEqual(Saida & "\SAFT_500100200_Sede_2024.xml", CType(Campo(F, "NomeFile"), Label).Text)
        ' The range runs from 1 January of the year to the last day of the given month: Abrir(...,
        ' 2024, 3) gives 1 January to 31 March.
        Assert.AreEqual(New Date(2024, 1, 1), CType(Campo(F, "DoDia"), DateTimePicker).Value)
        Assert.AreEqual(New Date(2024, 3, 31), CType(Campo(F, "AoDia"), DateTimePicker).Value)
        Assert.IsTrue(CType(Campo(F, "chkZIP"), CheckBox).Checked And CType(Campo(F, "chkEmail"), CheckBox).Checked)
        ' AT submission is disabled in normal mode; OpcoesDoEnvio shows it checked in mode "S"
        ' with SF_AUTO.
        Assert.IsFalse(CType(Campo(F, "chkEnvioAT"), CheckBox).Enabled)
        Assert.IsTrue(CType(Campo(F, "btn_Saft"), Button).Enabled And CType(Campo(F, "btn_File"), Button).Enabled)
    End Sub

    <Test> Public Sub FicheiroDeFacturacao()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim X As XDocument = Gerar(F, Path.Combine(Saida, "fact.xml"))
        ' "F" is the basis of the normal file; ResumoMensal expects "P" for the monthly summary.
        Assert.AreEqual("F", Valores(X, "TaxAccountingBasis")(0))
        Assert.AreEqual({"P:1", "P:2", "P:-1"}, Valores(X, "ProductCode").Take(3).ToArray())
        ' FT A/2 of April is left out by the date, and the self-billing AF by the mode.
        Assert.AreEqual({"FT A/1", "NC A/1", "FS B/1"}, Valores(X, "InvoiceNo"))
        ' The transport guide comes before the budget in the output, although the budget has the
        ' lower id.
        Assert.AreEqual({"GT A/1", "OR A/1"}, Valores(X, "DocumentNumber"))
        Assert.AreEqual({"RG A/1"}, Valores(X, "PaymentRefNo"))
        ' Only the transport guide becomes a StockMovement.
        Assert.AreEqual("GT A/1", X.Descendants(NS & "StockMovement").Single().Element(NS & "DocumentNumber").Value)
        Dim Faturas As XElement = X.Descendants(NS & "SalesInvoices").Single()
        ' Worked totals: the credit of 150 is FT net 100 (123 - 23) plus FS net 50, and the debit
        ' of 10 is the NC net, 12.3 - 2.3. Val parses the dot-decimal text whatever the culture.
        Assert.AreEqual("3", Faturas.Element(NS & "NumberOfEntries").Value)
        Assert.AreEqual(150D, CDec(Val(Faturas.Element(NS & "TotalCredit").Value)))
        Assert.AreEqual(10D, CDec(Val(Faturas.Element(NS & "TotalDebit").Value)))
        ' The final consumer's document gets a customer of its own with the final-consumer NIF.
        Assert.Contains("999999990", Valores(X, "CustomerTaxID"))
        ' The export marks each document it writes; the credit note is checked as one example.
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM Documento WHERE ExpDocSAFT = 1 AND IdDocumento = 2"))
        ' The final message starts with the count of the three sales invoices.
        StringAssert.StartsWith("3 Documento(s) Vendas Exportado(s)", Mensagens.Last())
    End Sub

    <Test> Public Sub AbrirResumoEAutofacturacao()
        ' Monthly summary: the month panel, no validate button, the month's file name, no submission yet.
        Dim F As frmSAFT = Abrir("FACT", "S", 2024, 3)
        ' Mostrar is needed because the panels' visibility is only settled once Iniciar has run on
        ' the timer tick.
        Mostrar(F)
        Assert.IsTrue(CType(Campo(F, "frESpecial"), Control).Visible)
        Assert.IsFalse(CType(Campo(F, "frNormal"), Control).Visible Or CType(Campo(F, "btn_validar"), Control).Visible)
        ' The summary's name adds the month as _2024_03 and uses the VENDAS-AT prefix.
        Assert.AreEqual(Saida & "\VENDAS-AT_500100200_Sede_2024_03.xml", Texto(F, "NomeFile"))
        Assert.AreEqual("Não existem envios registados", Texto(F, "LblMsg"))
        ' The last AT submission recorded is shown.
        Sql("gestao", "INSERT INTO SAFTEnvioAT (ECodeEnvio, DtHrEnvio, NIFEnvio, AnoEnvio, MesEnvio, IdATEnvio) VALUES ('200', '2024-03-05 10:00:00', '500100200', '2024', '02', '11');" &
            "INSERT INTO SAFTEnvioAT (ECodeEnvio, DtHrEnvio, NIFEnvio, AnoEnvio, MesEnvio, IdATEnvio) VALUES ('200', '2024-04-05 10:00:00', '500100200', '2024', '03', '22')")
        ' The window is reopened so the label reads the rows just inserted. The row shown is
        ' period 03 with ID 22, not the period 02 row.
        F = Abrir("FACT", "S", 2024, 3)
        Assert.AreEqual("Último envio em 2024-04-05 10:00:00, NIF nº 500100200, do período 2024/03 ( R = 200 ID da AT = 22)", Texto(F, "LblMsg"))
        ' Self-billing lists the purchase types 24/25 and leaves "$$$" for the supplier's NIF.
        F = Abrir("FACT", "A", 2024, 3)
        Dim Lista As ListView = Campo(F, "ListaDocs")
        ' Only AF appears, the one type whose fourth value is 2 rather than 1.
        Assert.AreEqual({"AF"}, Lista.Items.Cast(Of ListViewItem).Select(Function(I) I.Text).ToArray())
        Assert.AreEqual("AutoFT - Fatura", Lista.Items(0).SubItems(2).Text)
        ' "$$$" stays in the name; Autofacturacao shows it replaced by each supplier's NIF.
        Assert.AreEqual(Saida & "\SAFT_AF_$$$_2024.xml", Texto(F, "NomeFile"))
    End Sub

    <Test> Public Sub EscolherFicheiro()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim Escolha As String = Path.Combine(Saida, "escolhido.xml")
        File.Delete(Escolha)
        ' Under Mono the save dialog is a modal form; the timer types the name and accepts, or cancels.
        Dim Dialogo As FileDialog = Campo(F, "oSaveFile")
        ' Reads the dialog's private fields by reflection. The names are those of the Mono
        ' FileDialog, so this lookup fails on another implementation.
        Dim Membro = Function(Nome As String) GetType(FileDialog).GetField(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dialogo)
        Dim T As New Timer With {.Interval = 50}
        AddHandler T.Tick, Sub()
                               ' Ticks keep firing until a visible DialogForm exists. Clicar only
                               ' opens it, and its modal loop is what runs these ticks.
                               If Not Application.OpenForms.Cast(Of Form).Any(Function(D) D.GetType().Name = "DialogForm" And D.Visible) Then Return
                               ' Stopping the timer first makes a single tick act only once on the
                               ' dialog.
                               T.Stop()
                               ' Nothing in Escolha selects the cancel path used by the second
                               ' click.
                               If Escolha Is Nothing Then
                                   CType(Membro("cancelButton"), Button).PerformClick()
                               Else
                                   CType(Membro("fileNameComboBox"), ComboBox).Text = Escolha
                                   CType(Membro("openSaveButton"), Button).PerformClick()
                               End If
                           End Sub
        T.Start()
        Clicar(F, "btn_File")
        Assert.AreEqual(Escolha, Texto(F, "NomeFile"))
        ' A chosen name enables both generating and validating.
        Assert.IsTrue(CType(Campo(F, "btn_Saft"), Button).Enabled And CType(Campo(F, "btn_validar"), Button).Enabled)
        ' The restarted timer now cancels instead of typing a name.
        Escolha = Nothing
        T.Start()
        Clicar(F, "btn_File")
        ' Cancelling clears the name rather than keeping the previous one, and disables both
        ' buttons.
        Assert.AreEqual("", Texto(F, "NomeFile"))
        Assert.IsFalse(CType(Campo(F, "btn_Saft"), Button).Enabled Or CType(Campo(F, "btn_validar"), Button).Enabled)
        T.Dispose()
    End Sub

    <Test> Public Sub ResumoMensal()
        ' A customer without documents in March, still marked by an earlier export; an earlier record of the month.
        Sql("gestao", "INSERT INTO Cliente VALUES (4, 'Cliente Quatro', 'Rua E', 'Braga', '4700-001', '345678901', NULL, 0, 1);" &
            "INSERT INTO SAFTExportacao (AnoExportacao, MesExportacao, DtHrExportacao) VALUES (2024, 2, '2024-03-01 09:00:00');" &
            "INSERT INTO SAFTExportacao (AnoExportacao, MesExportacao, DtHrExportacao) VALUES (2024, 3, '2024-04-01 09:00:00')")
        ' Starting at January, one step back rolls the year over to December 2023.
        Dim F As frmSAFT = Abrir("FACT", "S", 2024, 1)
        Clicar(F, "btMenos")
        Assert.AreEqual(Saida & "\VENDAS-AT_500100200_Sede_2023_12.xml", Texto(F, "NomeFile"))
        ' Three steps forward go December, January, February, March.
        Clicar(F, "btMais")
        Clicar(F, "btMais")
        Clicar(F, "btMais")
        Assert.AreEqual(Saida & "\VENDAS-AT_500100200_Sede_2024_03.xml", Texto(F, "NomeFile"))
        Dim X As XDocument = Gerar(F, Path.Combine(Saida, "resumo.xml"))
        Assert.AreEqual("P", Valores(X, "TaxAccountingBasis")(0))
        Assert.AreEqual({"FT A/1", "NC A/1", "FS B/1"}, Valores(X, "InvoiceNo"))
        ' The summary keeps the budget but not the transport guide.
        Assert.AreEqual({"OR A/1"}, Valores(X, "DocumentNumber"))
        Assert.AreEqual({"RG A/1"}, Valores(X, "PaymentRefNo"))
        ' The summary carries no products.
        Assert.IsEmpty(Valores(X, "Product"))
        ' Only the customers the month's documents refer to.
        Assert.AreEqual({"1", "2", "3"}, X.Descendants(NS & "Customer").Select(Function(C) C.Element(NS & "CustomerID").Value).ToArray())
        ' Exactly one March record remains: the earlier March row, dated 2024-04-01, is gone,
        ' while February's is kept.
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM SAFTExportacao WHERE AnoExportacao = 2024 AND MesExportacao = 3"))
        Assert.AreEqual(0, Valor("gestao", "SELECT COUNT(*) FROM SAFTExportacao WHERE DtHrExportacao = '2024-04-01 09:00:00'"))
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM SAFTExportacao WHERE AnoExportacao = 2024 AND MesExportacao = 2"))
        ' "V" leaves the receipts out.
        X = Gerar(Abrir("FACT", "V", 2024, 3), Path.Combine(Saida, "resumo-v.xml"))
        Assert.AreEqual({"FT A/1", "NC A/1", "FS B/1"}, Valores(X, "InvoiceNo"))
        Assert.IsEmpty(Valores(X, "Payments"))
    End Sub

    <Test> Public Sub Autofacturacao()
        ' A second supplier with its own AF document, number 2, gives the export two suppliers to
        ' split by.
        Sql("gestao", "INSERT INTO Fornecedor VALUES (11, 'Fornecedor Onze', 'Rua F', 'Braga', '4700-002', '111 222 333', NULL, 0);" &
            Documento(8, 7, 11, 2, "2024-03-26", 123, 23) & "INSERT INTO LinhaDocumento VALUES (8, 1, 1, NULL, 'Parafuso', 10, 'UN', 100, 23, '')")
        Dim F As frmSAFT = Abrir("FACT", "A", 2024, 3)
        ' The expected names are "$$$" replaced by each supplier's NIF without spaces.
        Dim Ficheiros As String() = {Path.Combine(Saida, "af_987654321.xml"), Path.Combine(Saida, "af_111222333.xml")}
        Array.ForEach(Ficheiros, AddressOf File.Delete)
        CType(Campo(F, "NomeFile"), Label).Text = Path.Combine(Saida, "af_$$$.xml")
        Clicar(F, "btn_Saft")
        ' Contains rather than Single, since more messages than this one may be shown.
        Assert.Contains("Processo concluído com sucesso.", Mensagens)
        ' One file per supplier, each with its own invoice, to the company as customer "1".
        Dim X As XDocument = XDocument.Load(Ficheiros(0))
        ' In a self-billing file the header's tax number is the supplier's.
        Assert.AreEqual("987654321", Valores(X, "TaxRegistrationNumber")(0))
        ' The number uses FT and the series F, not the type code AF.
        Assert.AreEqual({"FT F/1"}, Valores(X, "InvoiceNo"))
        ' "1" appears twice, once in the customer list and once on the invoice.
        Assert.AreEqual({"1", "1"}, Valores(X, "CustomerID"))
        Assert.AreEqual({"1", "1"}, Valores(X, "SelfBillingIndicator"))
        ' The second supplier's file holds only its own invoice.
        Assert.AreEqual({"FT F/2"}, Valores(XDocument.Load(Ficheiros(1)), "InvoiceNo"))
    End Sub

    <Test> Public Sub Validacao()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim X As XDocument = Gerar(F, Path.Combine(Saida, "valida.xml"))
        Mensagens.Clear()
        Clicar(F, "btn_validar")
        ' A valid file yields only the end message.
        Assert.AreEqual({"Validação/Leitura Terminada."}, Mensagens.ToArray())
        ' A copy without the header's company name breaks the schema.
        X.Descendants(NS & "Header").Elements(NS & "CompanyName").Remove()
        X.Save(Path.Combine(Saida, "invalida.xml"))
        ' Validation reads whichever path the label holds.
        CType(Campo(F, "NomeFile"), Label).Text = Path.Combine(Saida, "invalida.xml")
        Mensagens.Clear()
        Clicar(F, "btn_validar")
        ' The schema error comes first, and the end message is still shown last.
        StringAssert.StartsWith("Validation Error: ", Mensagens(0))
        Assert.AreEqual("Validação/Leitura Terminada.", Mensagens.Last())
    End Sub

    <Test> Public Sub LinhasDasFacturas()
        ' Rates of the mainland, Madeira (region 1) and the Azores (region 2); exemptions with and
        ' without a code, one of a non-taxable kind; a text line without product carrying a value.
        ' Then lines of 100 and 30 under a header net of 120.
        Sql("gestao", "INSERT INTO TipoIva VALUES (22, 1); INSERT INTO TipoIva VALUES (16, 2);" &
            "INSERT INTO TipoIvaIsencao VALUES ('I2', 'M99', 'Não sujeito', 2);" & Documento(8, 1, 1, 2, "2024-03-06", 80, 0) &
            String.Concat({"1, 1, 23, ''", "2, 1, 6, ''", "3, 1, 13, ''", "4, 1, 22, ''", "5, 1, 16, ''", "6, 2, 0, 'I1'", "7, 2, 0, ''", "8, 2, 0, 'I2'", "9, NULL, 0, ''"}.Select(
                Function(L) "INSERT INTO LinhaDocumento (IdDocumento, NumLinhaDoc, IdProduto, IvaLinhaDoc, CodIIvaLinhaDoc, DesProduto, QuantLinhaDoc, UnidLinhaDoc, LiquidoLinhaDoc) VALUES (8, " & L & ", 'x', 1, 'UN', 10);")) &
            Documento(9, 1, 1, 3, "2024-03-07", 147.6, 27.6) &
            "INSERT INTO LinhaDocumento VALUES (9, 1, 1, NULL, 'Parafuso', 10, 'UN', 100, 23, '');" &
            "INSERT INTO LinhaDocumento VALUES (9, 2, 1, NULL, 'Parafuso', 3, 'UN', 30, 23, '');" &
            Documento(10, 1, 1, 4, "2024-03-08", 10, 0) & "UPDATE Documento SET CodIIvaDocumento = 'I2' WHERE IdDocumento = 10;" &
            "INSERT INTO LinhaDocumento VALUES (10, 1, 2, NULL, 'Serviço', 1, 'UN', 10, 0, '')")
        Dim X As XDocument = Gerar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "linhas.xml"))
        ' Single throws if the invoice number is absent, so a renumbered document fails here
        ' rather than in the comparison.
        Dim Linhas = Function(No As String) X.Descendants(NS & "Invoice").Single(Function(I) I.Element(NS & "InvoiceNo").Value = No).Elements(NS & "Line").ToArray()
        ' A missing element converts to Nothing, which String.Join writes as empty. A line without
        ' an exemption therefore ends in "|".
        Dim Campos = Function(L As XElement) String.Join("|", {"ProductCode", "TaxType", "TaxCountryRegion", "TaxCode", "TaxExemptionCode"}.Select(Function(N) CStr(L.Descendants(NS & N).FirstOrDefault())))
        ' Rate 23 maps to NOR, 6 to RED and 13 to INT; 22 in region 1 becomes PT-MA and 16 in
        ' region 2 becomes PT-AC. A line with no code takes M99, I2 gives NS, and the product-less
        ' line gets P:-1.
        Assert.AreEqual({"P:1|IVA|PT|NOR|", "P:1|IVA|PT|RED|", "P:1|IVA|PT|INT|", "P:1|IVA|PT-MA|NOR|", "P:1|IVA|PT-AC|NOR|",
                         "P:2|IVA|PT|ISE|M07", "P:2|IVA|PT|ISE|M99", "P:2|NS|PT|NS|M99", "P:-1|IVA|PT|ISE|M99"}, Linhas("FT A/2").Select(Campos).ToArray())
        ' The reasons start from the sixth line, the first exempt one.
        Assert.AreEqual({"Isento artigo 9.º", "Linha de Texto/Motivo não indicado", "Não sujeito", "Nao sujeito - linha de texto"},
                        Linhas("FT A/2").Skip(5).Select(Function(L) L.Element(NS & "TaxExemptionReason").Value).ToArray())
        Dim Livre As XElement = Linhas("FT A/2").Last()
        ' The text line keeps quantity, price and amount at zero, although its stored net is 10.
        Assert.AreEqual({0, 0, 0}, {"Quantity", "UnitPrice", "CreditAmount"}.Select(Function(N) Val(Livre.Element(NS & N).Value)).ToArray())
        ' The header total wins: the last product line gives up the difference of 10.
        Assert.AreEqual({100, 20}, Linhas("FT A/3").Select(Function(L) Val(L.Element(NS & "CreditAmount").Value)).ToArray())
        ' Its unit price follows the cut: 20 / 3 = 6.667.
        Assert.AreEqual(6.667, Val(Linhas("FT A/3")(1).Element(NS & "UnitPrice").Value))
        ' A credit note's negative line of 10 matches its header net of 10 and keeps its amount.
        Assert.AreEqual(10, Val(Linhas("NC A/1")(0).Element(NS & "CreditAmount").Value))
        ' A line without an exemption of its own takes the document's (a non-taxable kind).
        Assert.AreEqual({"P:2|NS|PT|NS|M99"}, Linhas("FT A/4").Select(Campos).ToArray())
    End Sub

    <Test> Public Sub ClienteDoDocumento()
        ' A document whose NIF differs from its customer's gets a customer of its own; a blank NIF
        ' and the customer's "CONSUMIDOR" are both the final consumer.
        Sql("gestao", "UPDATE Documento SET NContribuinteCliente = '111 111 111', NomeCliente = 'Outro Cliente' WHERE IdDocumento = 1;" &
            "UPDATE Documento SET NContribuinteCliente = '' WHERE IdDocumento = 3")
        Dim X As XDocument = Gerar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "clientes.xml"))
        ' Only FT A/1 moves to a new customer ID. NC A/1 keeps "1" and the consumer keeps "3".
        Assert.AreEqual({"1_1", "1", "3"}, X.Descendants(NS & "Invoice").Select(Function(I) I.Element(NS & "CustomerID").Value).ToArray())
        Dim Cliente As XElement = X.Descendants(NS & "Customer").Single(Function(C) C.Element(NS & "CustomerID").Value = "1_1")
        ' The new customer's NIF is written without spaces.
        Assert.AreEqual("111111111", Cliente.Element(NS & "CustomerTaxID").Value)
        Assert.AreEqual("Outro Cliente", Cliente.Element(NS & "CompanyName").Value)
        ' A blank NIF creates no separate customer for the consumer.
        Assert.IsFalse(Valores(X, "CustomerID").Contains("3_3"))
    End Sub

    <Test> Public Sub DocumentoEmAberto()
        ' An open credit note stops the export before any document is marked.
        Sql("gestao", "UPDATE Documento SET Facturado = 0 WHERE IdDocumento = 2")
        ' The export stops before writing any file.
        Assert.IsNull(Gerar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "aberto.xml")))
        Assert.AreEqual("O Documento NC A/1 está em aberto!" & vbCrLf & "Processo cancelado.", Mensagens(0))
        ' The check runs before any document is marked as exported.
        Assert.AreEqual(0, Valor("gestao", "SELECT COUNT(*) FROM Documento WHERE ExpDocSAFT = 1"))
        ' So does an open working document.
        Sql("gestao", "UPDATE Documento SET Facturado = 1 WHERE IdDocumento = 2; UPDATE Documento SET Facturado = 0 WHERE IdDocumento = 4")
        Mensagens.Clear()
        Assert.IsNull(Gerar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "aberto.xml")))
        Assert.AreEqual("O Documento OR A/1 está em aberto!" & vbCrLf & "Processo cancelado.", Mensagens(0))
    End Sub

    <Test> Public Sub TipoMalConfigurado()
        ' An invoice type set up as a credit-note account type.
        Sql("gestao", "UPDATE TipoDocumento SET TipoCCDoc = 2 WHERE IdTipoDoc = 1")
        Assert.IsNull(Gerar(Abrir("FACT", "N", 2024, 3), Path.Combine(Saida, "tipo.xml")))
        ' The message names the type's id.
        Assert.AreEqual("O tipo de documento 1 está mal configurado para o SAF-T (1)." & vbCrLf & "Processo cancelado.", Mensagens(0))
    End Sub

    <Test> Public Sub ReciboPorRegularizar()
        ' The receipt of 123 settles only 100.
        Sql("gestao", "UPDATE LiquidaCC SET ValorLiqCC = 100")
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        ' The same window F is reused below, so the second error and the final success come from
        ' one window.
        Assert.IsNull(Gerar(F, Path.Combine(Saida, "recibo.xml")))
        Assert.AreEqual({"Existem recibos com valores por regularizar/em aberto..."}, Mensagens.ToArray())
        StringAssert.Contains("Recibo/Documento RG A/1 tem valores em aberto...", Texto(F, "Info"))
        ' A receipt whose payment cannot be read stops the export; put right, it exports from the same window.
        Sql("gestao", "UPDATE LiquidaCC SET ValorLiqCC = 123; UPDATE TIPOPAGAMENTO SET TpMeioPagamento = NULL")
        Mensagens.Clear()
        Assert.IsNull(Gerar(F, Path.Combine(Saida, "recibo.xml")))
        StringAssert.StartsWith("Erro em Pag. Recibo:", Mensagens(0))
        ' Once TpMeioPagamento is restored, the same window exports without being reopened.
        Sql("gestao", "UPDATE TIPOPAGAMENTO SET TpMeioPagamento = 13")
        Assert.AreEqual({"RG A/1"}, Valores(Gerar(F, Path.Combine(Saida, "recibo.xml")), "PaymentRefNo"))
    End Sub
End Class
