''' <summary>
''' The invoicing jobs against the stand-in database: opening the window, the file, the SAF-T file,
''' the monthly summary, self-billing, validation, zip and e-mail.
''' </summary>
Public Class Facturacao
    Inherits Base

    Protected Shared ReadOnly Saida As String = Path.Combine(Path.GetTempPath(), "saft-testes")
    Private Const NS As String = "{urn:OECD:StandardAuditFile-Tax:PT_1.01_01}"

    ''' <summary>
    ''' A company with customers, a supplier, products and, in March 2024, an invoice, a credit note,
    ''' a simplified invoice to a final consumer, a budget, a transport guide, a receipt and a
    ''' self-billing invoice; an invoice of April 2024 is outside the month.
    ''' </summary>
    <SetUp> Public Sub Dados()
        Directory.CreateDirectory(Saida)
        Esquema("gestao")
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

    Protected Shared Function Documento(ByVal Id As Integer, ByVal Tipo As Integer, ByVal Ent As Integer, ByVal Num As Integer, ByVal Data As String, ByVal Total As Decimal, ByVal Iva As Decimal) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
            "INSERT INTO Documento (IdDocumento, IdTipoDoc, IdEntidade, NumDocumento, DataEmiDocumento, DataDisp1Documento, TotDoc, TotIva, InsertDate, Facturado, " &
            "NomeCliente, MoradaCliente, LocalidadeCliente, CPostalCliente, NContribuinteCliente, ControloUser, SAFT_Assinatura, ExpDocSAFT) " &
            "SELECT {0}, {1}, {2}, {3}, '{4}', '', {5}, {6}, '{4} 12:00:00', 1, NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, 'ana', '', 0 " &
            "FROM (SELECT NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, IdEntidade FROM Cliente UNION ALL " &
            "SELECT NomeEntidade, MoraEntidade, LocaEntidade, CPostalEntidade, NCTREntidade, IdEntidade FROM Fornecedor) AS E WHERE IdEntidade = {2};",
            Id, Tipo, Ent, Num, Data, Total, Iva)
    End Function

    ''' <summary>Generates with btn_Saft into the given file and returns the file read back.</summary>
    Protected Function Gerar(ByVal F As frmSAFT, ByVal Ficheiro As String) As XDocument
        CType(Campo(F, "NomeFile"), Label).Text = Ficheiro
        CType(Campo(F, "chkZIP"), CheckBox).Checked = False
        CType(Campo(F, "chkEmail"), CheckBox).Checked = False
        Clicar(F, "btn_Saft")
        Return XDocument.Load(Ficheiro)
    End Function

    Protected Shared Function Valores(ByVal X As XDocument, ByVal Nome As String) As String()
        Return X.Descendants(NS & Nome).Select(Function(E) E.Value).ToArray()
    End Function

    <Test> Public Sub AbrirFacturacao()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim Empresa As String = CType(Campo(F, "lblEmpresa"), Label).Text
        StringAssert.StartsWith("Empresa Teste, Lda" & vbCrLf & "Rua A, 1" & vbCrLf & "Porto" & vbCrLf & "4000-001", Empresa)
        StringAssert.EndsWith("NIPC:500 100 200" & vbCrLf & "Sistema Unico/Centralizado", Empresa)
        ' Normal invoicing lists the types with DestTipoDoc 1 and a listed SAFT code.
        Dim Lista As ListView = Campo(F, "ListaDocs")
        Assert.AreEqual({"FT", "NC", "FS", "OR"}, Lista.Items.Cast(Of ListViewItem).Select(Function(I) I.Text).ToArray())
        Assert.AreEqual("Fatura Simplificada", Lista.Items(2).SubItems(2).Text)
        Assert.AreEqual(Saida & "\SAFT_500100200_Sede_2024.xml", CType(Campo(F, "NomeFile"), Label).Text)
        Assert.AreEqual(New Date(2024, 1, 1), CType(Campo(F, "DoDia"), DateTimePicker).Value)
        Assert.AreEqual(New Date(2024, 3, 31), CType(Campo(F, "AoDia"), DateTimePicker).Value)
        Assert.IsTrue(CType(Campo(F, "chkZIP"), CheckBox).Checked And CType(Campo(F, "chkEmail"), CheckBox).Checked)
        Assert.IsFalse(CType(Campo(F, "chkEnvioAT"), CheckBox).Enabled)
        Assert.IsTrue(CType(Campo(F, "btn_Saft"), Button).Enabled And CType(Campo(F, "btn_File"), Button).Enabled)
    End Sub

    <Test> Public Sub FicheiroDeFacturacao()
        Dim F As frmSAFT = Abrir("FACT", "N", 2024, 3)
        Dim X As XDocument = Gerar(F, Path.Combine(Saida, "fact.xml"))
        Assert.AreEqual("F", Valores(X, "TaxAccountingBasis")(0))
        Assert.AreEqual({"P:1", "P:2", "P:-1"}, Valores(X, "ProductCode").Take(3).ToArray())
        Assert.AreEqual({"FT A/1", "NC A/1", "FS B/1"}, Valores(X, "InvoiceNo"))
        Assert.AreEqual({"GT A/1", "OR A/1"}, Valores(X, "DocumentNumber"))
        Assert.AreEqual({"RG A/1"}, Valores(X, "PaymentRefNo"))
        Assert.AreEqual("GT A/1", X.Descendants(NS & "StockMovement").Single().Element(NS & "DocumentNumber").Value)
        Dim Faturas As XElement = X.Descendants(NS & "SalesInvoices").Single()
        Assert.AreEqual("3", Faturas.Element(NS & "NumberOfEntries").Value)
        Assert.AreEqual(150D, CDec(Val(Faturas.Element(NS & "TotalCredit").Value)))
        Assert.AreEqual(10D, CDec(Val(Faturas.Element(NS & "TotalDebit").Value)))
        ' The final consumer's document gets a customer of its own with the final-consumer NIF.
        Assert.Contains("999999990", Valores(X, "CustomerTaxID"))
        Assert.AreEqual(1, Valor("gestao", "SELECT COUNT(*) FROM Documento WHERE ExpDocSAFT = 1 AND IdDocumento = 2"))
        StringAssert.StartsWith("3 Documento(s) Vendas Exportado(s)", Mensagens.Last())
    End Sub
End Class
