' Builds the SAF-T payments section from current-account receipts. It lists the document types
' whose SAF-T type is 9, then each type's receipts issued between dDataInf and dDataSup, then each
' receipt's settlement rows. Those rows are folded into one payment with one line per row. A
' payment is appended to Docs.Payment when the next receipt starts or after the last one, and a
' receipt whose tax number differs from the client record also adds a customer to Item; both
' arrays and the Docs totals are extended, not replaced. Exported receipts, and for partial
' exports their clients, are then flagged in the database.
Imports System.Text

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form


#Region "Pagamentos Gerais"

    ''' <summary>
    ''' Item and Docs are ByRef so the arrays can be created or regrown here and the caller sees
    ''' them. bParcial only decides whether clients that used their own tax number are collected and
    ''' flagged SaftExp at the end. The result is False on any exception, on a receipt with
    ''' EstadoREC -1, on a PreencherPagRecibo failure, or when a receipt's lines do not balance its
    ''' value.
    ''' </summary>
    Private Function PreencherRecibosGerais(ByRef Item As Customer(), ByRef Docs As SourceDocumentsPayments, ByVal bParcial As Boolean) As Boolean


        Dim RET As Boolean = True
        ' DISTINCT over CCorrente means a type with no current-account rows is never listed, so it
        ' costs no further queries.
        Dim Cmd As String = "SELECT DISTINCT R.IdTipoDocCC as IdTipoDoc, " & _
        " T.TipoCCDoc, T.SAFTTipoDoc AS SAFT, T.DestTipoDoc As TipoEnt " & _
        " FROM CCorrente AS R (NOLOCK) " & _
        " INNER JOIN TipoDocumento AS T (NOLOCK) ON R.IdTipoDocCC = T.IdTipoDoc " & _
        " WHERE SAFTTipoDoc = 9 "

        Dim oPayment As SourceDocumentsPaymentsPayment = Nothing

        Dim sCMD As String = ""
        Dim con As New SqlClient.SqlConnectionStringBuilder(m_Connect)
        ' Connect Timeout read from the connection string is reused as CommandTimeout for every
        ' query and update below.
        Dim iTimeOut As Integer = CInt("" & con.Item("Connect Timeout"))

        Dim IdRecibo As Integer = 0
        Dim TiposDOC As New List(Of Integer)
        Dim Recibos As New List(Of Integer)
        Dim codTipoDoc As Long = 0
        Dim codLinha As Long = 0
        Dim iRecibo As Long = 0


        Dim rsDb As SqlClient.SqlDataReader = Nothing

        Dim cmdDocs As SqlClient.SqlCommand = m_Conn.CreateCommand()

        ' Set when a receipt's lines do not add up to its value. It does not stop the export, but
        ' it makes the function return False and sets the final message.
        Dim HaValoresEmAberto As Boolean = False
        Dim NumRecibos As Integer = 0

        ' VLRRet, VLRCre and VLRDeb belong to the receipt being built and are checked when it is
        ' flushed. VLRCreDoc and VLRDebDoc accumulate across all receipts and are added to the
        ' Docs totals at the end.
        Dim VLRRet As Decimal = 0D
        Dim VLRDebDoc As Decimal = 0D
        Dim VLRCreDoc As Decimal = 0D
        Dim VLRDeb As Decimal = 0D
        Dim VLRCre As Decimal = 0D

        ' Still holds the previous receipt's status at flush time, because it is only reassigned
        ' on the first row of the next receipt, after the flush.
        Dim RecIsOpen As Boolean = False

        Dim ValorDeb As Decimal = 0D
        Dim ValorCre As Decimal = 0D
        Dim ValorDesc As Decimal = 0D
        Dim ValorRet As Decimal = 0D

        Dim iTipo As Integer = 0
        Dim sT As String = ""

        Dim iAux As Integer

        Dim IdReciboAnterior As Integer = 0
        Dim LinhaRec As Integer = 0 'Contador de linhas

        Dim oLine As SourceDocumentsPaymentsPaymentLine

        Dim iTipoSAFT As Integer = 0

        Dim sNIFC As String = ""
        Dim sNIFE As String = ""
        Dim Customer As Customer = Nothing
        Dim iEntidade As Integer = 0

        ' Filled only when bParcial. It may hold the same client ID several times, which the IN
        ' list below tolerates.
        Dim ClientesExportados As New List(Of Integer)
        ' IDs of receipts actually appended to Docs.Payment; only these get ExpDocSAFT = 1.
        Dim RecExportados As New List(Of Integer)

        Dim Upt As SqlClient.SqlCommand = m_Conn.CreateCommand()

        Dim NumRef As String = ""

        Dim iEstadoREC As Integer = 0

        Dim bOpen As Boolean = False

        Try

            sCMD = Cmd
            cmdDocs.CommandText = sCMD
            cmdDocs.CommandTimeout = iTimeOut
            cmdDocs.CommandType = CommandType.Text

            rsDb = cmdDocs.ExecuteReader()

            Do While rsDb.Read
                codTipoDoc = CInt("" & rsDb.GetValue(rsDb.GetOrdinal("IdTipoDoc")))
                TiposDOC.Add(codTipoDoc)
            Loop
            ' Closed before cmdDocs asks the shared connection for the next reader.
            rsDb.Close()

            '<SourceDocumentsPayments>  
            If Docs Is Nothing Then
                ' A fresh section starts with zero totals. When the caller passes an existing one,
                ' its payments and totals are extended instead.
                Docs = New SourceDocumentsPayments
                With Docs
                    .TotalCredit = 0D
                    .TotalDebit = 0D
                    .NumberOfEntries = 0
                End With

            End If

            ' Maximum starts at the type count and grows by each type's receipt count, while Value
            ' gains one per type and one per receipt, so the bar ends full. For example, 2 types
            ' holding 3 and 4 receipts end at Maximum 9.
            With BarraV
                .Value = 0
                .Maximum = TiposDOC.Count
            End With

            NumRecibos = 0

            VLRCreDoc = 0D
            VLRDebDoc = 0D

            IdReciboAnterior = -1

            bOpen = True

            For iAux = 0 To TiposDOC.Count - 1

                AddInfo("Passar (Recibos) TipoDocID = " & TiposDOC(iAux).ToString)
                lblOperacao.Text = "Passar (Recibos) TipoDocID = " & TiposDOC(iAux).ToString
                lblOperacao.Refresh()

                ' Receipt IDs of this type whose issue date lies between the two bounds, which are
                ' sent as yyyy-MM-dd text, ordered by IdCC.
                sCMD = "SELECT D.IdCC AS DocID " & _
                        " FROM TipoDocumento AS T (NOLOCK) " & _
                        " INNER JOIN CCorrente AS D (NOLOCK) ON T.IdTipoDoc = D.IdTipoDocCC " & _
                        " WHERE T.IdTipoDoc = " & TiposDOC(iAux).ToString & _
                        " AND D.DatEmiDocCC >= '" & dDataInf.ToString("yyyy-MM-dd") & _
                        "' AND D.DatEmiDocCC <= '" & dDataSup.ToString("yyyy-MM-dd") & _
                        "' ORDER BY T.IdTipoDoc, D.IdCC "

                BarraV.Value += 1

                Recibos.Clear()

                cmdDocs.CommandText = sCMD
                cmdDocs.CommandTimeout = iTimeOut
                cmdDocs.CommandType = CommandType.Text

                rsDb = cmdDocs.ExecuteReader()

                Do While rsDb.Read
                    codLinha = CInt("" & rsDb.GetValue(rsDb.GetOrdinal("DocID")))
                    Recibos.Add(codLinha)
                Loop
                rsDb.Close()

                BarraV.Maximum += Recibos.Count

                For iRecibo = 0 To Recibos.Count - 1

                    BarraV.Value += 1

                    ' Returns one row per settlement line, ordered by IdLiqCC so line numbers
                    ' follow settlement order. The LEFT JOINs keep an unsettled receipt as one row
                    ' with LinhaInvoiceNo 'Sem linhas' and zero amounts. The INNER JOIN to Cliente
                    ' drops a receipt whose entity has no Cliente row, so it is neither exported
                    ' nor counted. TipoLiqCC 1 fills DebitoLinha and any other value fills
                    ' CreditoLinha.
                    sCMD = "SELECT D.SAFT_TxtNo AS PaymentRefNo, D.TxtNumDocCC AS IdentREC, " & _
                        " D.IdCC AS DocID, D.DatEmiDocCC AS DataEmissao, T.SaftTipoDoc AS SAFT_Tipo, " & _
                        " T.SerieTipoDoc AS SerieSAFT, D.NumDocCC AS NumeroREC, D.SituacaoCC AS EstadoREC, " & _
                        " D.ValorCreCC AS ValorREC, D.InsertDate AS RegistoSys, D.ValorRetidoCC AS RetidoREC, " & _
                        " R.SimReterTipoCC AS TipoRET, R.ObsTipoCC AS DescRET, " & _
                        " CASE WHEN ISNULL(DL.IdDocumento,0) > 0 THEN ISNULL(F.SAFT_TxtNo,'') " & _
                        " ELSE ISNULL(DL.SAFT_TxtNo,'Sem linhas') END AS LinhaInvoiceNo, " & _
                        " ISNULL(DL.DatEmiDocCC,D.DatEmiDocCC) AS LinhaDataEmissao, " & _
                        " ISNULL(L.CreDescLiqCC,0) AS LinhaDesconto, " & _
                        " CASE WHEN L.TipoLiqCC = 1 THEN ISNULL(L.ValorLiqCC,0) ELSE 0 END AS DebitoLinha, " & _
                        " CASE WHEN L.TipoLiqCC = 1 THEN 0 ELSE ISNULL(L.ValorLiqCC,0) END AS CreditoLinha, " & _
                        " D.NomeEntidade, D.MoraEntidade, D.LocaEntidade, D.CPostalEntidade, " & _
                        " REPLACE(D.NCTREntidade,' ','') AS NIFD, REPLACE(E.NCTREntidade,' ','') As NIFE,  " & _
                        " D.IdEntidade AS EntidadeID, D.Registo AS UserID, " & _
                        " T.UseSaftDoc AS SAFT_Use, ISNULL(L.IdLiqCC,0) as LiqID, D.CodPaisCC as Country, " & _
                        " 'RG ' + T.SerieTipoDoc + '/' + RTRIM(LTRIM(CAST(D.NumDocCC AS nvarchar(10)))) AS NumDocSaft,  " & _
                        " ISNULL(D.ATCUD,'') AS CodeATCUD " & _
                        " FROM TipoDocumento AS T (NOLOCK) " & _
                        " INNER JOIN CCorrente AS D (NOLOCK) ON T.IdTipoDoc = D.IdTipoDocCC " & _
                        " INNER JOIN Cliente AS E (NOLOCK) ON D.IdEntidade = E.IdEntidade " & _
                        " LEFT JOIN LiquidaCC AS L (NOLOCK) ON D.IdCC = L.IdCCliquidador " & _
                        " LEFT JOIN CCorrente AS DL (NOLOCK) ON L.IdCCLiquidado = DL.IdCC " & _
                        " LEFT JOIN Documento AS F (NOLOCK) ON DL.IdDocumento = F.IdDocumento " & _
                        " LEFT JOIN TipoLinhaCC AS R (NOLOCK) ON D.IdTipoRetencaoCC = R.IdTipoCC " & _
                        " WHERE D.IdCC = " & Recibos(iRecibo).ToString & _
                        " ORDER BY T.IdTipoDoc, D.IdCC, L.IdLiqCC "

                    cmdDocs.CommandText = sCMD
                    cmdDocs.CommandTimeout = iTimeOut
                    cmdDocs.CommandType = CommandType.Text

                    '#################
                    '## LE LINHAS A SEREM EXPORTADAS

                    rsDb = cmdDocs.ExecuteReader()

                    ' The query returns one row per settlement line, so one receipt spans several
                    ' rows. With And both sides are evaluated, so Read still advances after bOpen
                    ' turns False. bOpen is never reset, so after a failed PreencherPagRecibo no
                    ' row of any later receipt is processed either, and the function fails.
                    Do While rsDb.Read And bOpen

                        ' ### Cria ddocumento cabeçalho ###
                        IdRecibo = CInt("" & rsDb.GetValue(rsDb.GetOrdinal("DocID")))

                        ' A new DocID means the previous receipt is complete and is flushed here.
                        ' The -1 sentinel keeps the very first row from flushing anything.
                        ' IdReciboAnterior carries over between queries, so each receipt is flushed
                        ' on the first row of the next one, and the last one after the loops.
                        If IdReciboAnterior <> IdRecibo Then
                            'Alterou Recibo/Documento..

                            If IdReciboAnterior <> -1 Then

                                'Primeiro verifica se já está pago na totalidade...
                                If Not RecIsOpen Then
                                    ' Balance rule for a status N receipt: its value must equal
                                    ' its credits minus its debits. A value of 100.00 with a
                                    ' 120.00 credit and a 20.00 debit passes, while a single 80.00
                                    ' credit is logged and flagged.
                                    If VLRRet <> VLRCre - VLRDeb Then

                                        AddInfo("Recibo/Documento " & oPayment.PaymentRefNo & " tem valores em aberto...")

                                        AddInfo(" Valor Recibo: " & VLRRet.ToString("#,##0.00") & " Cre: " _
                                        & VLRCre.ToString("#,##0.00") & " Deb: " & VLRDeb.ToString("#,##0.00"))

                                        HaValoresEmAberto = True

                                    End If
                                End If

                                If Docs.Payment Is Nothing Then
                                    ReDim Docs.Payment(0)
                                Else
                                    ' Redimensioning an array of Length n to upper bound n grows
                                    ' it by one element. From 3 elements (0..2) it becomes 4, and
                                    ' the new payment lands at index 3.
                                    ReDim Preserve Docs.Payment(Docs.Payment.Length)
                                End If

                                Docs.Payment(Docs.Payment.Length - 1) = oPayment

                                ' Recorded only once the payment is really in Docs.Payment, so the
                                ' ExpDocSAFT update matches what was exported.
                                RecExportados.Add(IdReciboAnterior)

                            End If

                            ' LinhaRec restarts so each receipt's lines begin at 1. NumRecibos
                            ' counts every receipt started, whatever its status.
                            oPayment = New SourceDocumentsPaymentsPayment
                            LinhaRec = 0
                            NumRecibos += 1

                            VLRCre = 0D
                            VLRDeb = 0D

                        End If

                        With oPayment

                            LinhaRec += 1

                            ' Header fields come only from the first row; later rows of the same
                            ' receipt repeat them and only add lines.
                            If LinhaRec = 1 Then

                                ' The stored SAF-T reference wins. When it is empty, the
                                ' query-built 'RG serie/number' text is used.
                                NumRef = Trim(rsDb.GetString(rsDb.GetOrdinal("PaymentRefNo")) & "")
                                If NumRef.Length = 0 Then
                                    NumRef = Trim(rsDb.GetString(rsDb.GetOrdinal("NumDocSaft")) & "")
                                End If

                                .PaymentRefNo = NumRef

                                Dim sATCUD As String = "" & rsDb.GetValue(rsDb.GetOrdinal("CodeATCUD"))
                                ' An empty ATCUD is exported as '0'.
                                If sATCUD.Length = 0 Then
                                    sATCUD = "0"
                                End If
                                .ATCUD = sATCUD

                                .TransactionDate = Cyraren.Rotinas.CVTextoData(Trim(rsDb.GetString(rsDb.GetOrdinal("DataEmissao")) & ""))

                                ' Period is the month number as text, for example '3' for a
                                ' transaction in March.
                                .Period = Month(.TransactionDate).ToString
                                .SystemID = IdRecibo.ToString

                                ' The text is converted implicitly to Integer; 9 gives RG and any
                                ' other value gives RC.
                                iTipoSAFT = ("" & rsDb.GetValue(rsDb.GetOrdinal("SAFT_Tipo")))
                                If iTipoSAFT = 9 Then
                                    .PaymentType = Global.SAFTv302.SAFTPTPaymentType.RG
                                Else
                                    .PaymentType = Global.SAFTv302.SAFTPTPaymentType.RC
                                End If

                                iEstadoREC = CInt(Trim("" & rsDb.GetValue(rsDb.GetOrdinal("EstadoREC"))))

                                ' A receipt with EstadoREC -1 aborts the whole export through
                                ' lbl_exit. The totals, NumberOfEntries and the ExpDocSAFT and
                                ' SaftExp updates are then not applied, while payments and
                                ' customers already appended to Docs and Item stay there.
                                If iEstadoREC = -1 Then
                                    NumRef = Trim(rsDb.GetString(rsDb.GetOrdinal("IdentREC")) & "")

                                    MsgBox("Recibo/Documento " & NumRef & " está em aberto!")
                                    GoTo lbl_exit
                                End If

                                .DocumentStatus = New SourceDocumentsPaymentsPaymentDocumentStatus
                                With .DocumentStatus
                                    .PaymentStatusDate = "" & rsDb.GetValue(rsDb.GetOrdinal("RegistoSys"))


                                    ' Since -1 has already left, the Else branch is reached only
                                    ' by values below -1. Those receipts get status A, skip the
                                    ' balance check and stay out of the section totals.
                                    If iEstadoREC >= 0 Then
                                        .PaymentStatus = PaymentStatus.N
                                        RecIsOpen = False
                                    Else
                                        .PaymentStatus = PaymentStatus.A
                                        RecIsOpen = True
                                    End If

                                    .SourceID = Trim(rsDb.GetString(rsDb.GetOrdinal("UserID")) & "")

                                    iTipoSAFT = ("" & rsDb.GetValue(rsDb.GetOrdinal("SAFT_Use")))


                                    ' Values outside 0 to 3 leave SourcePayment at its default.
                                    Select Case iTipoSAFT
                                        Case 0 : .SourcePayment = SAFTPTSourcePayment.P
                                        Case 1 : .SourcePayment = SAFTPTSourcePayment.M
                                        Case 2 : .SourcePayment = SAFTPTSourcePayment.M
                                        Case 3 : .SourcePayment = SAFTPTSourcePayment.I
                                    End Select


                                End With

                                .SourceID = Trim(rsDb.GetString(rsDb.GetOrdinal("UserID")) & "")
                                .SystemEntryDate = "" & rsDb.GetValue(rsDb.GetOrdinal("RegistoSys"))

                                iEntidade = CStr("" & rsDb.GetValue(rsDb.GetOrdinal("EntidadeID")))

                                'verifcaa se o cliente é consumidor final...
                                sNIFC = "" & rsDb.GetValue(rsDb.GetOrdinal("NIFD"))
                                ' An empty tax number, or one containing CONS, _____, CF or CS
                                ' anywhere, is treated as a final consumer and replaced by
                                ' 999999990. The client's own number gets the same rule so the two
                                ' compare alike.
                                If sNIFC.Trim.Length = 0 Or sNIFC.ToUpper.IndexOf("CONS") >= 0 Or sNIFC.ToUpper.IndexOf("_____") >= 0 Or sNIFC.ToUpper.IndexOf("CF") >= 0 Or sNIFC.ToUpper.IndexOf("CS") >= 0 Then
                                    sNIFC = "999999990"
                                End If

                                sNIFE = "" & rsDb.GetValue(rsDb.GetOrdinal("NIFE"))
                                If sNIFE.Trim.Length = 0 Or sNIFE.ToUpper.IndexOf("CONS") >= 0 Or sNIFE.ToUpper.IndexOf("_____") >= 0 Or sNIFE.ToUpper.IndexOf("CF") >= 0 Or sNIFE.ToUpper.IndexOf("CS") >= 0 Then
                                    sNIFE = "999999990"
                                End If

                                ' A differing tax number exports a separate customer built from
                                ' the name, address and number stored on the receipt row. Its ID
                                ' is entity-receipt, so entity 15 on receipt 2301 gives '15-2301'.
                                If sNIFC <> sNIFE Then

                                    .CustomerID = iEntidade.ToString & "-" & IdRecibo.ToString

                                    Customer = New Customer

                                    With Customer
                                        .CustomerID = iEntidade.ToString & "-" & IdRecibo.ToString
                                        .AccountID = "Desconhecido"
                                        .CompanyName = "" & rsDb.GetValue(rsDb.GetOrdinal("NomeEntidade"))
                                        .CustomerTaxID = sNIFC
                                        .BillingAddress = New AddressStructure
                                        With .BillingAddress
                                            .City = "" & rsDb.GetValue(rsDb.GetOrdinal("LocaEntidade"))
                                            .AddressDetail = "" & rsDb.GetValue(rsDb.GetOrdinal("MoraEntidade"))
                                            .PostalCode = "" & rsDb.GetValue(rsDb.GetOrdinal("CPostalEntidade"))
                                            .Country = "" & rsDb.GetValue(rsDb.GetOrdinal("Country"))

                                            .PostalCode = Cyraren.Rotinas.SubSTR(Cyraren.Rotinas.CvPostalCode(.PostalCode, .Country), 20)

                                        End With
                                        ' Blank name, address or city get placeholder texts so
                                        ' these three fields are not exported empty.
                                        If .CompanyName.Trim.Length = 0 Then
                                            .CompanyName = "#Não preenchida no Ficheiro#"
                                        End If
                                        If .BillingAddress.AddressDetail.Trim.Length = 0 Then
                                            .BillingAddress.AddressDetail = "#Não preenchido no Ficheiro#"
                                        End If
                                        If .BillingAddress.City.Trim.Length = 0 Then
                                            .BillingAddress.City = "Desconhecido"
                                        End If

                                        .SelfBillingIndicator = "0"
                                    End With

                                    If Item Is Nothing Then
                                        ReDim Item(0)
                                    Else
                                        ' Each differing receipt adds its own customer, so one
                                        ' entity can appear several times under different IDs.
                                        ReDim Preserve Item(Item.Length)
                                    End If

                                    Item(Item.Length - 1) = Customer


                                Else
                                    ' With matching numbers the payment points at the client's own
                                    ' ID, and with bParcial the client is queued for the SaftExp
                                    ' flag.
                                    .CustomerID = iEntidade.ToString
                                    If bParcial Then
                                        ClientesExportados.Add(iEntidade)
                                    End If

                                End If

                                ' The receipt's retained amount; zero or a negative value adds no
                                ' WithholdingTax element.
                                ValorRet = "" & rsDb.GetValue(rsDb.GetOrdinal("RetidoREC"))
                                If ValorRet > 0 Then
                                    .WithholdingTax = New WithholdingTax(0) {}
                                    .WithholdingTax(0) = New WithholdingTax

                                    iTipo = "" & rsDb.GetValue(rsDb.GetOrdinal("TipoRET"))

                                    With .WithholdingTax(0)

                                        .WithholdingTaxAmount = ValorRet
                                        ' TipoRET 2, 3 and 4 give IRC, IRS and IS. Any other value
                                        ' leaves WithholdingTaxTypeSpecified False, so no type is
                                        ' serialised.
                                        Select Case iTipo
                                            Case 2
                                                .WithholdingTaxTypeSpecified = True
                                                .WithholdingTaxType = WithholdingTaxType.IRC
                                            Case 3
                                                .WithholdingTaxTypeSpecified = True
                                                .WithholdingTaxType = WithholdingTaxType.IRS

                                            Case 4
                                                .WithholdingTaxTypeSpecified = True
                                                .WithholdingTaxType = WithholdingTaxType.[IS]

                                        End Select

                                        sT = "" & rsDb.GetValue(rsDb.GetOrdinal("DescRET"))
                                        If sT.Length > 0 Then
                                            .WithholdingTaxDescription = sT
                                        End If

                                    End With
                                End If

                                .DocumentTotals = New SourceDocumentsPaymentsPaymentDocumentTotals

                                With .DocumentTotals

                                    ' Gross and net are both the receipt value, and VLRRet keeps
                                    ' it for the balance check at flush.
                                    .GrossTotal = "" & rsDb.GetValue(rsDb.GetOrdinal("ValorREC"))
                                    .NetTotal = "" & rsDb.GetValue(rsDb.GetOrdinal("ValorREC"))
                                    .TaxPayable = 0D

                                    VLRRet = .GrossTotal

                                End With
                                'Preenche Pagamentos relacionados com o Recibo
                                If Not PreencherPagRecibo(oPayment, IdRecibo) Then
                                    bOpen = False
                                    RET = False
                                End If

                            End If

                            oLine = New SourceDocumentsPaymentsPaymentLine

                            With oLine

                                .LineNumber = LinhaRec
                                ReDim .SourceDocumentID(0)

                                .SourceDocumentID(0) = New SourceDocumentsPaymentsPaymentLineSourceDocumentID
                                With .SourceDocumentID(0)

                                    ' This is the settled invoice's SAF-T number when the settled
                                    ' entry links a Documento, or empty if that number is null.
                                    ' Otherwise it is the settled entry's own number, or 'Sem
                                    ' linhas' when nothing was settled. An empty result becomes
                                    ' 'Desconhecido'.
                                    .OriginatingON = Trim(rsDb.GetString(rsDb.GetOrdinal("LinhaInvoiceNo")) & "")
                                    If .OriginatingON.Length = 0 Then
                                        .OriginatingON = "Desconhecido"
                                    End If

                                    ' Falls back to the receipt's own date when no entry was
                                    ' settled.
                                    .InvoiceDate = rsDb.GetString(rsDb.GetOrdinal("LinhaDataEmissao")) & ""

                                End With

                                ValorDesc = "" & rsDb.GetValue(rsDb.GetOrdinal("LinhaDesconto"))
                                ValorCre = "" & rsDb.GetValue(rsDb.GetOrdinal("CreditoLinha"))
                                ValorDeb = "" & rsDb.GetValue(rsDb.GetOrdinal("DebitoLinha"))

                                ' A settlement discount is written only when it is positive.
                                If ValorDesc > 0 Then
                                    .SettlementAmount = ValorDesc
                                    .SettlementAmountSpecified = True
                                End If

                                ' A positive credit makes a CreditAmount line; otherwise the line
                                ' is a DebitAmount, which is also what an unsettled row produces,
                                ' with amount 0. Only status N receipts add to the section totals.
                                If ValorCre > 0 Then
                                    .ItemElementName = Global.SAFTv302.ItemChoiceType8.CreditAmount
                                    .Item = ValorCre
                                    VLRCre += ValorCre
                                    If Not RecIsOpen Then
                                        VLRCreDoc += ValorCre
                                    End If

                                Else
                                    .ItemElementName = Global.SAFTv302.ItemChoiceType8.DebitAmount
                                    .Item = ValorDeb
                                    VLRDeb += ValorDeb
                                    If Not RecIsOpen Then
                                        VLRDebDoc += ValorDeb

                                    End If

                                End If


                            End With

                            ' Lines are appended one element at a time, in row order.
                            If .Line Is Nothing Then
                                ReDim .Line(0)
                            Else
                                ReDim Preserve .Line(.Line.Length)
                            End If

                            .Line(.Line.Length - 1) = oLine

                        End With

                        IdReciboAnterior = IdRecibo


                    Loop
                    rsDb.Close()

                Next

            Next

            'Neste ponto acabou o último...
            If IdReciboAnterior <> -1 Then

                ' No later DocID change remains to trigger the flush, so the last receipt gets its
                ' balance check and append here.
                If Not RecIsOpen Then
                    If VLRRet <> VLRCre - VLRDeb Then

                        AddInfo("Recibo/Documento " & oPayment.PaymentRefNo & " tem valores em aberto...")

                        AddInfo(" Valor Recibo: " & VLRRet.ToString("#,##0.00") & " Cre: " _
                        & VLRCre.ToString("#,##0.00") & " Deb: " & VLRDeb.ToString("#,##0.00"))

                        HaValoresEmAberto = True

                    End If
                End If

                If Docs.Payment Is Nothing Then
                    ReDim Docs.Payment(0)
                Else
                    ReDim Preserve Docs.Payment(Docs.Payment.Length)
                End If

                Docs.Payment(Docs.Payment.Length - 1) = oPayment
                RecExportados.Add(IdReciboAnterior)

            End If


            ' Counts and totals are added to what Docs already held, so repeated calls accumulate.
            Docs.NumberOfEntries += NumRecibos
            Docs.TotalDebit += VLRDebDoc
            Docs.TotalCredit += VLRCreDoc

            ' The -1 seed keeps the IN list valid when nothing was exported; receipts 5 and 8 give
            ' IN ( -1, 5, 8 ).
            sCMD = "UPDATE CCorrente SET ExpDocSAFT = 1 " & _
                " WHERE IdCC IN ( -1"

            For iAux = 0 To RecExportados.Count - 1

                sCMD &= ", " & RecExportados(iAux)

            Next

            sCMD &= " )"

            Upt.CommandText = sCMD
            Upt.CommandTimeout = iTimeOut
            Upt.CommandType = CommandType.Text
            Upt.ExecuteNonQuery()

            ' Client flags are set only for partial exports, and only for the clients collected
            ' above.
            If bParcial Then
                sCMD = "UPDATE Cliente SET SaftExp = 1 " & _
                    " WHERE IdEntidade IN ( -1"

                For iAux = 0 To ClientesExportados.Count - 1

                    sCMD &= ", " & ClientesExportados(iAux)

                Next

                sCMD &= " )"

                Upt.CommandText = sCMD
                Upt.CommandTimeout = iTimeOut
                Upt.CommandType = CommandType.Text
                Upt.ExecuteNonQuery()
            End If

            ' Open balances do not undo the export: payments are written and flagged, yet the
            ' return value below is False.
            If HaValoresEmAberto Then m_MensagemFinal = "Existem recibos com valores por regularizar/em aberto..."


        Catch ex As SqlClient.SqlException
            RET = False
            ' IdRecibo is the last receipt ID read, which locates the receipt being processed when
            ' the error occurred.
            MsgBox("Erro SQL em Documentos (RG)(" & IdRecibo & "):" & ex.Message)
        Catch exDT As DataException
            RET = False
            MsgBox("Erro DATA em Documentos (RG) (" & IdRecibo & "):" & exDT.Message)
        Catch exc As Exception
            RET = False
            MsgBox("Erro em Documento (RG)(" & IdRecibo & "):" & exc.Message)
        End Try
        ' After an error the reader must not stay open on the shared m_Conn.
        If rsDb IsNot Nothing Then rsDb.Close()

        ' True only when no exception occurred, PreencherPagRecibo never failed, and every status
        ' N receipt balanced.
        Return (RET And (Not HaValoresEmAberto))

lbl_exit:

        ' Reached only by the GoTo for an EstadoREC -1 receipt, with that receipt's reader still
        ' open.
        rsDb.Close()

        Return False

    End Function

#End Region


End Class
