''' <summary>
''' The rules the jobs rest on that need no database: document types, entity merging, the
''' constructor's modes, and the SAFTv6.txt file with its licence check.
''' </summary>
Public Class Regras
    Inherits Base

    Private Shared Function Form(Optional ByVal Cod As String = "FACT", Optional ByVal Tipo As String = "N") As frmSAFT
        ' The empty first argument and the "T1" passed here come back in ModosDoConstrutor, where
        ' only the "CTB" form keeps "T1" as m_Taxonomia and the lowercase "ctb" form has "".
        Return New frmSAFT("", Cod, Tipo, 2024, 3, "T1", 0, 0, 0, 0)
    End Function

    <Test> Public Sub TiposDeDocumento()
        Dim F As frmSAFT = Form()
        ' Sales (TipoCCDoc 1), credit notes (2), purchases (3) by TipoDoc, and self-billing codes.
        Assert.IsTrue(F.ValidoCFGDocSAFT(0, 1, 27))
        Assert.IsFalse(F.ValidoCFGDocSAFT(0, 1, 4))
        Assert.IsTrue(F.ValidoCFGDocSAFT(0, 2, 6))
        Assert.IsFalse(F.ValidoCFGDocSAFT(0, 2, 1))
        Assert.IsTrue(F.ValidoCFGDocSAFT(0, 3, 8))
        Assert.IsFalse(F.ValidoCFGDocSAFT(1, 3, 8))
        Assert.IsTrue(F.ValidoCFGDocSAFT(0, 4, 5))
        Assert.IsFalse(F.ValidoCFGDocSAFT(1, 4, 5))
        Assert.IsFalse(F.ValidoCFGDocSAFT(0, 9, 1))
        Assert.IsTrue(F.ValidoCFGDocSAFT(7, 9, 25))
        ' Code 30 falls outside every accepted range, even with the sales TipoCCDoc 1.
        Assert.IsFalse(F.ValidoCFGDocSAFT(0, 1, 30))
        ' Self-billing codes share the abbreviations and types of invoices and credit notes.
        Assert.AreEqual("FT", F.GetSiglaDocSAFT(24))
        Assert.AreEqual("NC", F.GetSiglaDocSAFT(25))
        Assert.AreEqual("FR", F.GetSiglaDocSAFT(27))
        Assert.AreEqual(InvoiceType.NC, F.GetInvoiceTypeDocSAFT(25))
        Assert.AreEqual(InvoiceType.FS, F.GetInvoiceTypeDocSAFT(19))
        Assert.AreEqual("OR", F.GetSiglaWorkingDocSAFT(32))
        Assert.AreEqual(WorkType.PF, F.GetWorkDocumentTypeDocSAFT(33))
        ' The number is taken from the text after the "/", so "FT A/123" gives 123.
        Assert.AreEqual(123, F.NumeroDocumento("FT A/123"))
        ' Without a "/" the whole string reaches the integer conversion and an
        ' InvalidCastException escapes to the caller.
        Assert.Throws(Of InvalidCastException)(Sub() F.NumeroDocumento("FT 123"))
        ' None of the known codes above may add a message.
        Assert.IsEmpty(Mensagens)
        ' Unknown codes are reported.
        Assert.AreEqual("", F.GetSiglaDocSAFT(12))
        ' An unknown code comes back as -1 cast to the enum rather than as an exception.
        Assert.AreEqual(CType(-1, InvoiceType), F.GetInvoiceTypeDocSAFT(12))
        ' Working-document code 1 still returns "ER" but is logged as well, which gives the third
        ' message.
        Assert.AreEqual("ER", F.GetSiglaWorkingDocSAFT(1))
        ' The wait allows for the messages arriving later than the calls; the expected order is
        ' the sigla lookup, then the invoice-type lookup, then the working-document lookup.
        Esperar(Function() Mensagens.Count = 3, 5)
        Assert.AreEqual({"GET SIGLA SAFT > 12", "DOCUMENTO DESCONHECIDO PARA SAFT (12)", "GET SIGLA SAFT > 1"}, Mensagens.ToArray())
    End Sub

    <Test> Public Sub MeiosDePagamento()
        Dim F As frmSAFT = Form()
        Assert.AreEqual(PaymentMechanism.CC, Chamar(F, "TipoPagamento", 1))
        Assert.AreEqual(PaymentMechanism.MB, Chamar(F, "TipoPagamento", 9))
        Assert.AreEqual(PaymentMechanism.TR, Chamar(F, "TipoPagamento", 14))
        Assert.AreEqual(PaymentMechanism.OU, Chamar(F, "TipoPagamento", 15))
    End Sub

    <Test> Public Sub EntidadesJuntadas()
        Dim F As frmSAFT = Form("CTB")
        ' TypeFichaEntidade is a private nested structure, so it is reached only by reflection.
        Dim Tipo As Type = GetType(frmSAFT).GetNestedType("TypeFichaEntidade", Reflection.BindingFlags.NonPublic)
        ' The list starts with one slot; returned positions start at 1, so slot 0 stays unused and
        ' the list must grow on insertion.
        Dim Lista As Array = Array.CreateInstance(Tipo, 1)
        Definir(F, "ListaEnt", Lista)
        Definir(F, "iCountEnt", 0L)
        Dim Nova = Function(NIF As String, Pais As String, Cli As Integer, Forn As Integer)
                       ' The entity is held boxed so that each SetValue changes this one copy,
                       ' which is then what gets inserted.
                       Dim E As ValueType = Activator.CreateInstance(Tipo)
                       Tipo.GetField("TaxID").SetValue(E, NIF)
                       Tipo.GetField("Country").SetValue(E, Pais)
                       Tipo.GetField("TipoCli").SetValue(E, Cli)
                       Tipo.GetField("TipoFor").SetValue(E, Forn)
                       Return Chamar(F, "InserirEntContabilidade", E)
                   End Function
        Assert.AreEqual(1, Nova("500100200", "PT", 1, 0))
        ' The same tax id with another country is a separate entity at position 2.
        Assert.AreEqual(2, Nova("500100200", "ES", 0, 1))
        ' The same tax id and country are one entity, customer and supplier at once.
        Assert.AreEqual(1, Nova("500100200", "PT", 0, 1))
        ' Slot 1 holds the first entity, now carrying both the customer and the supplier flag
        ' after the merge.
        Dim Primeira As Object = CType(Campo(F, "ListaEnt"), Array).GetValue(1)
        Assert.AreEqual(1, Tipo.GetField("TipoCli").GetValue(Primeira))
        Assert.AreEqual(1, Tipo.GetField("TipoFor").GetValue(Primeira))
        ' Three insertions with one merge leave two entities.
        Assert.AreEqual(2L, Campo(F, "iCountEnt"))
    End Sub

    <Test> Public Sub ModosDoConstrutor()
        ' Only "CTB" (case-sensitive) is accounting; the type code is read in any case.
        Dim F As frmSAFT = Form("CTB")
        Assert.AreEqual("SAF-T (PT 1.04_01) Contabilidade v3.0.2", F.Text)
        Assert.AreEqual("T1", Campo(F, "m_Taxonomia"))
        Assert.IsFalse(CType(Campo(F, "DoDia"), DateTimePicker).Enabled)
        ' The lowercase "ve" type code still selects the sales-export title.
        F = Form("ctb", "ve")
        Assert.AreEqual("Gestão Cyraren - Exportar Vendas v3.0.2", F.Text)
        Assert.AreEqual("", Campo(F, "m_Taxonomia"))
        ' The flags come back as Object, so And here is evaluated late-bound.
        Assert.IsTrue(Campo(F, "bExcluirRecibos") And Campo(F, "bResumoMensal") And Campo(F, "bLigaEspecial"))
        Assert.IsFalse(Campo(F, "bAutoFacturacao"))
        Assert.AreEqual(CType(Campo(F, "lblcor"), Label).BackColor, CType(Campo(F, "btn_Saft"), Button).BackColor)
        F = Form("FACT", "R")
        Assert.AreEqual("Gestão Cyraren - Vendas/Autofaturação v3.0.2", F.Text)
        Assert.IsTrue(Campo(F, "bResumoMensal") And Campo(F, "bAutoFacturacao"))
        F = Form("FACT", "a")
        Assert.AreEqual("SAF-T (PT 1.04_01) Autofacturação v3.0.2", F.Text)
        Assert.IsFalse(Campo(F, "bResumoMensal"))
        ' The month box shows 3, the same number passed to the constructor by Form.
        Assert.AreEqual(3D, CType(Campo(F, "EspMes"), NumericUpDown).Value)
    End Sub

    <Test> Public Sub FicheiroDaEmpresa()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "saftv6")
        Directory.CreateDirectory(Dir)
        ' Each line is "NN=" followed by a ten-character code, a space and the value; the comment
        ' line and the blank line must be skipped.
        File.WriteAllLines(Path.Combine(Dir, "SAFTv6.txt"), {
            "01=ABCDEFGHIJ Empresa Teste, Lda", "02=ABCDEFGHIJ Rua A, 1", "03=ABCDEFGHIJ Porto",
            "04=ABCDEFGHIJ 4000-001", "05=ABCDEFGHIJ 500 100 200", "08=ABCDEFGHIJ 1Loja 2",
            "# comentário", "", "99=ABCDEFGHIJ 2023"})
        ' The licence check: no line's security code is accepted.
        Dim L As New ClsRead("", "ctb", Dir)
        ' A failed check leaves Empresa empty and sets the fixed message.
        Assert.IsFalse(L.GetDados())
        Assert.AreEqual("Valores da Empresa Inválidos.", L.Mensagem)
        Assert.AreEqual("", L.Empresa)
        ' Behind the check every field is read; a blank line is passed over.
        L = New ClsRead("", "CTB", Dir)
        ' With Sempre set, ReadFile is called directly and the fields below are read from the
        ' file.
        L.Sempre = True
        Assert.IsTrue(L.ReadFile())
        Assert.AreEqual("Empresa Teste, Lda", L.Empresa)
        Assert.AreEqual("Porto", L.Cidade)
        ' The postal code is returned padded with twenty spaces.
        Assert.AreEqual("4000-001" & Space(20), L.CPostal)
        Assert.AreEqual("500 100 200", L.NIF)
        ' In "1Loja 2" the first character gives TipoSistema and the remainder gives
        ' Estabelecimento.
        Assert.AreEqual(1, L.TipoSistema)
        Assert.AreEqual("Loja 2", L.Estabelecimento)
        Assert.AreEqual(2023, L.AnoCTB)
        ' A folder without the file makes GetDados fail, with the open error in Mensagem.
        L = New ClsRead("", "CTB", Path.Combine(Dir, "nada"))
        Assert.IsFalse(L.GetDados())
        StringAssert.StartsWith("ERRO AO ABRIR SAFTv6.txt >", L.Mensagem)
    End Sub
End Class
