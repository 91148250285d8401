Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

#Region "SAFT"

    ''' <summary>
    ''' Reads every line of document DocID in line-number order and builds one work-document line
    ''' per row, appending it to Linhas. When rows exist, Linhas is reallocated from scratch.
    ''' TotalMerc is only read, as the target for the final amount adjustment. aDebito decides which
    ''' element, debit or credit, carries a non-negative amount. The incoming TxIvaTexto is
    ''' overwritten for every row. On success the result is True and MercOK is set. On any exception
    ''' a message box is shown, the result is False and MercOK is left as the caller passed it.
    ''' </summary>
    Private Function PreencherLinhasWorking(ByRef Linhas() As SourceDocumentsWorkingDocumentsWorkDocumentLine, ByVal DocID As Integer, ByVal aDebito As Boolean, ByVal DataEntrega As Date, ByRef TotalMerc As Decimal, ByRef MercOK As Boolean, ByVal TxIvaTexto As Decimal, ByVal bDocCredito As Boolean) As Boolean
        ' The result starts as True, so only the Catch blocks can make it False.
        PreencherLinhasWorking = True
        '===================================================================================================================
        ' Function que preenche a estrutura de array de tipos Linhas
        '===================================================================================================================

        Dim ln As SourceDocumentsWorkingDocumentsWorkDocumentLine
        Dim SQLSt As String = ""
        Dim Sb As New SqlConnectionStringBuilder(m_Connect)
        ' The command timeout reuses the "Connect Timeout" key of the m_Connect connection string.
        ' Concatenating with "" turns the builder's object value into text, which is then
        ' implicitly converted to Integer.
        Dim _ConnTimeOut As Integer = "" & Sb.Item("Connect Timeout")
        Dim Rts As SqlDataReader = Nothing
        Dim IdProduto As Integer = 0
        Dim Liquido As Decimal = 0
        Dim TotLinha As Decimal = 0
        Dim CountL As Integer = 0
        ' -1 means no line has been stored yet. After the first row it holds the count of stored
        ' lines.
        Dim LinhaArray As Integer = -1
        ' Set to True as soon as any row becomes a line, whether product or text. It stays False
        ' only when the query returns no rows, and that case triggers the placeholder line after
        ' the loop.
        Dim PoemMerc As Boolean = False

        Dim RefSeriesNC As String = ""
        Dim sRegiao As String = ""

        ' Per-row working values, reassigned for each row before they are used. RefSeriesNC, OpNC
        ' and ObsNC are touched only for credit documents.
        Dim TaxRegW As Integer = 0
        Dim TaxCC As Integer = 0
        Dim ExemReason As String = ""
        Dim OpNC As Integer = 0
        Dim ObsNC As String = ""

        Try

            ' ExecuteReader needs m_ConnLin to be open already; this method never opens or closes
            ' the connection itself.
            Dim consult As SqlCommand = m_ConnLin.CreateCommand

            ' The unit price is worked out in SQL as net divided by quantity, or the net itself
            ' when quantity is zero. For example, net 30 over 4 units gives 7.5. A line with no
            ' matching product gets ProdID -1 and the description 'TEXTO LIVRE'. For exemption
            ' type, text and code, the line-level row IA is used when its value is not blank,
            ' otherwise the document-level row IB. Within either row, CodATIIva is preferred over
            ' CodIIva.
            SQLSt = " SELECT ISNULL(P.Idproduto,-1) AS ProdID, P.RefProduto, L.NumLinhaDoc, " _
                    & " ISNULL(P.DescProduto,'TEXTO LIVRE') As DescEfectiva, " _
                    & " L.DesProduto As DescLinha, L.QuantLinhaDoc, " _
                    & " L.UnidLinhaDoc, " _
                    & "CASE WHEN L.QuantLinhaDoc <> 0 THEN " _
                    & "   L.LiquidoLinhadoc / L.QuantLinhaDoc ELSE L.LiquidoLinhadoc END as UnitPrice, " _
                    & " L.LiquidoLinhaDoc AS Liquido, L.IvaLinhaDoc, ISNULL(D.IdDocumento,0) AS RefID, " _
                    & " D.SAFT_TxtNo, CONVERT(DateTime,D.DataEmiDocumento,120) AS DataEmissao, " _
                    & " ISNULL(TI.RegiaoIVA,0) as Regiao, " _
                    & " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(CAST(IA.TipoIseIVA AS NVARCHAR(10)),'')))) = 0 " _
                    & " THEN ISNULL(IB.TipoIseIVA,0) " _
                    & " ELSE ISNULL(IA.TipoIseIVA,0) END As Isencao, " _
                    & " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(IA.DescIIva,'')))) = 0 " _
                    & " THEN ISNULL(IB.DescIIva,'') " _
                    & " ELSE ISNULL(IA.DescIIva,'') END as MotivoIsencao, " _
                    & "  CASE WHEN LEN(RTRIM(LTRIM(ISNULL(IA.CodIIva,'')))) = 0 " _
                    & " THEN CASE WHEN LEN(RTRIM(LTRIM(ISNULL(IB.CodATIIva,'')))) = 0 THEN ISNULL(IB.CodIIva,'') ELSE ISNULL(IB.CodATIIva,'') END " _
                    & " ELSE CASE WHEN LEN(RTRIM(LTRIM(ISNULL(IA.CodATIIva,'')))) = 0 THEN ISNULL(IA.CodIIva,'') ELSE ISNULL(IA.CodATIIva,'') END END " _
                    & " AS CodIsencao  "
            ' TipoNC and ObsNC are selected only for credit documents, together with the
            ' DocumentoInfo join below. The row loop reads them only under bDocCredito, so the
            ' select list and those reads must stay in step.
            If bDocCredito Then
                SQLSt = SQLSt & ", " _
                        & " ISNULL(OpInfoDoc,0) AS TipoNC, ISNULL(ObsInfoDoc,'Correção preço/Devolução/Erro') AS ObsNC"
            End If
            ' Every join is LEFT, so a line still comes back when its product, origin document,
            ' exemption or rate row is missing. D is the document the line came from, used for
            ' references. DD is the document itself, used for its document-wide exemption. TI maps
            ' the line's rate percentage to a region.
            SQLSt = SQLSt & " FROM LinhaDocumento AS L (NOLOCK) " _
                & "LEFT JOIN Produto AS P (NOLOCK) ON L.IdProduto = P.IdProduto " _
                & " LEFT JOIN Documento AS D (NOLOCK) ON L.IdDocOrigem = D.IdDocumento " _
                & " LEFT JOIN Documento AS DD (NOLOCK) ON L.IdDocumento = DD.IdDocumento " _
                & " LEFT JOIN TipoIvaIsencao AS IA (NOLOCK) ON L.CodIIvaLinhaDoc = IA.CodIIva " _
                & " LEFT JOIN TipoIvaIsencao AS IB (NOLOCK) ON DD.CodIIvaDocumento = IB.CodIIva " _
                & " LEFT JOIN TipoIva AS TI (NOLOCK) ON L.IvaLinhaDoc = TI.PercTipoIva "
            If bDocCredito Then
                ' Only DocumentInfo rows of this document with TpDoc 0 and TpInfoDoc 0 supply the
                ' credit-note type and observation.
                SQLSt = SQLSt & " LEFT JOIN DocumentoInfo AS NC (NOLOCK) " _
                    & " ON ( L.IdDocumento = NC.IdDoc AND NC.TpDoc = 0 AND NC.TpInfoDoc = 0 )"
            End If
            ' DocID is an Integer, so only digits are concatenated into the text. Ordering by
            ' NumLinhaDoc makes the array follow document line order, which the backwards
            ' adjustment at the end relies on to change the last lines first.
            SQLSt = SQLSt & " WHERE L.IdDocumento = " & DocID.ToString & " ORDER BY L.NumLinhaDoc "

            consult.CommandText = SQLSt
            consult.CommandTimeout = _ConnTimeOut
            consult.CommandType = CommandType.Text

            Rts = consult.ExecuteReader

            LinhaArray = -1

            While Rts.Read

                ' Values are read with GetValue and prefixed with "" before implicit conversion.
                ' ProdID can never be null because the query defaults it to -1.
                IdProduto = "" & Rts.GetValue(Rts.GetOrdinal("ProdID"))
                Liquido = "" & Rts.GetValue(Rts.GetOrdinal("Liquido"))
                '==================================================================================================
                ' Linhas de Documento
                '==================================================================================================
                ln = New SourceDocumentsWorkingDocumentsWorkDocumentLine

                ' Only a positive product id produces a priced product line. ProdID -1 (no product
                ' joined) or 0 produces a zero-valued text line in the Else branch.
                If IdProduto > 0 Then
                    ' Campos de Referencia se a Doc Crédito

                    With ln
                        If bDocCredito Then
                            ' Obtem Numero da FAtura original e preenche informação se existir
                            ' SAF-T v1.03
                            Dim ConNCR As Long = CInt("" & Rts.GetValue(Rts.GetOrdinal("RefID")))
                            RefSeriesNC = Trim("" & Rts.GetValue(Rts.GetOrdinal("SAFT_TxtNo")))
                            OpNC = "" & Rts.GetValue(Rts.GetOrdinal("TipoNC"))
                            ObsNC = Trim("" & Rts.GetValue(Rts.GetOrdinal("ObsNC")))

                            If ObsNC.Length = 0 Then
                                ObsNC = "#Motivo não indicado#"
                            End If
                            ' A reference block is written when the line has an origin document
                            ' with a non-blank series text, or whenever TipoNC is 4. For example,
                            ' RefID 0 with TipoNC 4 still produces a reference that holds only a
                            ' Reason.
                            Dim CalcRef As Boolean = ((ConNCR > 0) And (RefSeriesNC.Length > 0)) Or (OpNC = 4)

                            If CalcRef Then
                                '<References></References>

                                ReDim .References(0)
                                .References(0) = New References

                                ' For TipoNC 4 the Reference element is left unset and only the
                                ' reason is kept.
                                If OpNC <> 4 Then
                                    '<Reference></Reference>
                                    .References(0).Reference = RefSeriesNC
                                End If

                                '<Reason></Reason>
                                .References(0).Reason = ObsNC

                            End If
                        End If

                        '<LineNumber></LineNumber>
                        'Este elemento é obrigatório, não sendo considerado como elemento único se 
                        'existir um elemento ProductCode, ProductDescription ou Quantity 

                        .LineNumber = "" & Rts.GetValue(Rts.GetOrdinal("NumLinhaDoc"))

                        '<ProductDescription></ProductDescription>
                        ' Se igual ao Produto preenche com descrição do Produto...
                        .ProductDescription = "" & Rts.GetValue(Rts.GetOrdinal("DescEfectiva"))
                        ' Blank descriptions get a placeholder text, so neither description
                        ' element is ever written empty.
                        If .ProductDescription.Trim.Length = 0 Then
                            .ProductDescription = "#Não preenchida#"
                        End If

                        'TEXTO linhas
                        .Description = "" & Rts.GetValue(Rts.GetOrdinal("DescLinha"))
                        If .Description.Trim.Length = 0 Then
                            .Description = "#Não Preenchida#"
                        End If

                        '<TaxPointDate></TaxPointDate>
                        .TaxPointDate = DataEntrega

                        '<Quantity></Quantity>
                        ' Valor superior a zeros, ou seja, este valor é positivo
                        .Quantity = "" & Rts.GetValue(Rts.GetOrdinal("QuantLinhaDoc"))
                        ' Quantity is stored unsigned, so -2 is written as 2. The sign of the line
                        ' survives only through the debit/credit choice below.
                        If .Quantity < 0 Then .Quantity *= -1


                        '<UnitOfMeasure></UnitOfMeasure>
                        .UnitOfMeasure = "" & Rts.GetValue(Rts.GetOrdinal("UnidLinhaDoc"))

                        '<UnitPrice></UnitPrice>
                        .UnitPrice = "" & Rts.GetValue(Rts.GetOrdinal("UnitPrice"))
                        ' The unit price is also kept non-negative, matching the unsigned quantity
                        ' and amount.
                        If .UnitPrice < 0 Then .UnitPrice *= -1

                        '<DebitAmount></DebitAmount>
                        Liquido = "" & Rts.GetValue(Rts.GetOrdinal("Liquido"))

                        '<ProductCode></ProductCode>
                        .ProductCode = "P:" & IdProduto

                        ' Item holds the absolute net amount, so -45.50 becomes 45.50. The signed
                        ' value stays in Liquido for the element choice and the running total
                        ' TotLinha.
                        .Item = Liquido

                        If Liquido < 0 Then
                            .Item = Liquido * -1
                        End If

                        ' With aDebito True, a non-negative amount goes out as CreditAmount and a
                        ' negative one as DebitAmount; with aDebito False it is the reverse. For
                        ' example, aDebito False with Liquido -10 gives CreditAmount 10.
                        If aDebito Then
                            If Liquido >= 0 Then
                                .ItemElementName = ItemChoiceType7.CreditAmount
                            Else
                                .ItemElementName = ItemChoiceType7.DebitAmount
                            End If
                        Else
                            If Liquido >= 0 Then
                                .ItemElementName = ItemChoiceType7.DebitAmount
                            Else
                                .ItemElementName = ItemChoiceType7.CreditAmount
                            End If
                        End If

                        'acumula total de mercadoria
                        TotLinha += Liquido

                        ' An empty unit of measure from the database defaults to "UN".
                        If Len(.UnitOfMeasure) = 0 Then
                            .UnitOfMeasure = "UN"
                        End If

                        PoemMerc = True

                        '<Tax>
                        TxIvaTexto = "" & Rts.GetValue(Rts.GetOrdinal("IvaLinhaDoc"))
                        '<TaxType>IVA</TaxType>
                        '<TaxCountryRegion>PT</TaxCountryRegion>
                        '<TaxCode></TaxCode>
                        '[UM] RED Taxa reduzida
                        '<TaxPercentage></TaxPercentage>
                        ' ISE Isenta
                        '<TaxExemptionReason></TaxExemptionReason>
                        '<TaxExemptionCode></TaxExemptionCode>
                        '<Item></Item>

                        ' LER IMPOSTO DA LINHA E NÃO DO DOC!!!

                        sRegiao = "PT"
                        ' The region code from TipoIva maps 0 to PT, 1 to PT-MA and 2 to PT-AC.
                        ' Any other value keeps PT, and so does a rate with no TipoIva row, since
                        ' ISNULL makes that 0.
                        TaxRegW = "" & Rts.GetValue(Rts.GetOrdinal("Regiao"))
                        Select Case TaxRegW
                            Case 0 : sRegiao = "PT"
                            Case 1 : sRegiao = "PT-MA"
                            Case 2 : sRegiao = "PT-AC"
                        End Select

                        ExemReason = "ISE"
                        ' Exemption type 0, 1 and 2 map to ISE, OUT and NS; any other value keeps
                        ' ISE. This text becomes the TaxCode only when the line rate is 0.
                        TaxCC = "" & Rts.GetValue(Rts.GetOrdinal("Isencao"))
                        Select Case TaxCC
                            Case 0 : ExemReason = "ISE"
                            Case 1 : ExemReason = "OUT"
                            Case 2 : ExemReason = "NS"
                        End Select

                        .Tax = New Tax

                        With .Tax

                            .TaxType = TaxType.IVA

                            ' The line's rate percentage chooses the TaxCode. 5 and 6 give RED, 12
                            ' and 13 give INT, and 0 gives the exemption code chosen above. 14,
                            ' 16, 17, 19, 20, 21, 23 and any unlisted rate give NOR. Every branch
                            ' sets the same region, so rate 13 with region 1 gives INT and PT-MA.
                            Select Case TxIvaTexto
                                Case 5
                                    .TaxCode = "RED"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 6
                                    .TaxCode = "RED"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 17
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 19
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 20
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 21
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 23
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 12
                                    .TaxCode = "INT"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 13
                                    .TaxCode = "INT"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 14
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 16
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case 0
                                    .TaxCode = ExemReason
                                    .TaxCountryRegion = sRegiao      ' Português
                                Case Else
                                    .TaxCode = "NOR"
                                    .TaxCountryRegion = sRegiao      ' Português
                            End Select

                            ' The percentage goes into Item, and ItemElementName marks it as
                            ' TaxPercentage rather than an amount.
                            .Item = TxIvaTexto
                            ' The TaxType is decided by the exemption type alone and replaces the
                            ' IVA set above. Type 2 gives NS even when the rate is non-zero.
                            If TaxCC = 2 Then
                                .TaxType = TaxType.NS
                            Else
                                .TaxType = TaxType.IVA
                            End If
                            .ItemElementName = ItemChoiceType1.TaxPercentage
                        End With

                        ' Exemption reason and code are filled only for zero-rate lines. The
                        ' ExemReason variable, used above as a tax code, is reused here for the
                        ' descriptive text. An empty code falls back to M99.
                        If TxIvaTexto = 0 Then
                            ' Exempção só se IVA Zero...
                            ExemReason = "" & Rts.GetValue(Rts.GetOrdinal("MotivoIsencao"))
                            If ExemReason.Trim.Length = 0 Then
                                ExemReason = "Linha de Texto/Motivo não indicado"
                            End If
                            .TaxExemptionReason = ExemReason
                            .TaxExemptionCode = "" & Rts.GetValue(Rts.GetOrdinal("CodIsencao"))
                            If .TaxExemptionCode.Length = 0 Then .TaxExemptionCode = "M99"

                        End If

                    End With
                Else

                    ' Text lines carry zero quantity, price and amount, and the ProductCode "P:-1"
                    ' that the adjustment loop skips. Their tax is always ISE in PT with a fixed
                    ' reason and M99, whatever region the rate maps to, while the row's rate is
                    ' still written as the percentage.
                    With ln
                        '<LineNumber></LineNumber>
                        'Este elemento é obrigatório, não sendo considerado como elemento único se 
                        'existir um elemento ProductCode, ProductDescription ou Quantity 

                        .LineNumber = "" & Rts.GetValue(Rts.GetOrdinal("NumLinhaDoc"))

                        '<ProductDescription></ProductDescription>
                        ' Se igual ao Produto preenche com descrição do Produto...
                        .ProductDescription = "" & Rts.GetValue(Rts.GetOrdinal("DescEfectiva"))
                        If .ProductDescription.Trim.Length = 0 Then
                            .ProductDescription = "#Não preenchida#"
                        End If

                        'TEXTO linhas
                        .Description = "" & Rts.GetValue(Rts.GetOrdinal("DescLinha"))
                        If .Description.Trim.Length = 0 Then
                            .Description = "#Não Preenchida#"
                        End If

                        '<TaxPointDate></TaxPointDate>
                        .TaxPointDate = DataEntrega

                        '<UnitOfMeasure></UnitOfMeasure>
                        .UnitOfMeasure = "" & Rts.GetValue(Rts.GetOrdinal("UnidLinhaDoc"))

                        '<Quantity></Quantity>
                        .Quantity = 0.0
                        '<UnitPrice></UnitPrice>
                        ' Sem Valor
                        .UnitPrice = 0.0

                        '<DebitAmount></DebitAmount>
                        Liquido = 0.0

                        '<ProductCode></ProductCode>
                        .ProductCode = "P:" & -1

                        .Item = Liquido

                        ' The zero amount takes the same element that a non-negative product
                        ' amount would take for this aDebito value.
                        If aDebito Then
                            .ItemElementName = ItemChoiceType7.CreditAmount
                        Else
                            .ItemElementName = ItemChoiceType7.DebitAmount
                        End If

                        If Len(.UnitOfMeasure) = 0 Then
                            .UnitOfMeasure = "UN"
                        End If

                        PoemMerc = True

                        '<Tax>
                        TxIvaTexto = "" & Rts.GetValue(Rts.GetOrdinal("IvaLinhaDoc"))
                        '<TaxType>IVA</TaxType>
                        '<TaxCountryRegion>PT</TaxCountryRegion>
                        '<TaxCode></TaxCode>
                        ' ISE Isenta
                        '<TaxPercentage></TaxPercentage>
                        '<TaxExemptionReason></TaxExemptionReason>
                        '<TaxExemptionCode></TaxExemptionCode>
                        '<Item></Item>

                        .Tax = New Tax

                        With .Tax

                            .TaxType = TaxType.IVA
                            .TaxCode = "ISE"
                            .TaxCountryRegion = "PT"      ' Português

                            .Item = TxIvaTexto
                            .ItemElementName = ItemChoiceType1.TaxPercentage

                        End With

                        .TaxExemptionReason = "Nao sujeito - linha de texto"
                        .TaxExemptionCode = "M99"

                    End With
                End If
                '==================================================================================================
                '==================================================================================================
                If LinhaArray = -1 Then
                    ' LinhaArray counts the lines stored, and the newest line always goes to index
                    ' LinhaArray - 1.
                    ReDim Linhas(0)
                    LinhaArray = 1
                Else
                    LinhaArray = LinhaArray + 1
                    ' Preserve keeps the lines already stored while the array grows by one slot,
                    ' and the new line always takes the last slot.
                    ReDim Preserve Linhas(LinhaArray - 1)
                End If
                Linhas(LinhaArray - 1) = ln
            End While

            ' CountL is the index of the last line read from the database, taken before any
            ' placeholder is added. With no rows it is -2, so the adjustment loop below makes no
            ' passes.
            CountL = LinhaArray - 1
            Rts.Close()

            ' Reached only when the query returned no rows. A single placeholder line numbered
            ' "1", with zero amount and exempt tax, is added so the document still has a line.
            If PoemMerc = False Then
                ' Nao preencheu mercadoria
                ' ---- Criar uma linha com a frase "Não Preenchida" ----------------------------------------------------------------------------------------------	
                ln = New SourceDocumentsWorkingDocumentsWorkDocumentLine

                '<LineNumber></LineNumber>
                'Este elemento é obrigatório, não sendo considerado como elemento único se 
                'existir um elemento ProductCode, ProductDescription ou Quantity 

                ln.LineNumber = "1"

                '<ProductDescription></ProductDescription>
                ln.ProductDescription = "#Não preenchida#"

                'TEXTO linhas
                ln.Description = "#Não Preenchida#"

                '<TaxPointDate></TaxPointDate>
                ln.TaxPointDate = DataEntrega

                '<UnitOfMeasure></UnitOfMeasure>
                ln.UnitOfMeasure = "UN"

                '<Quantity></Quantity>
                ln.Quantity = 0.0

                '<UnitPrice></UnitPrice>
                ' Sem Valor
                ln.UnitPrice = 0.0

                '<DebitAmount></DebitAmount>
                Liquido = 0.0

                '<ProductCode></ProductCode>
                ln.ProductCode = "P:" & -1

                ln.Item = Liquido

                If aDebito Then
                    ln.ItemElementName = ItemChoiceType7.CreditAmount
                Else
                    ln.ItemElementName = ItemChoiceType7.DebitAmount
                End If

                If Len(ln.UnitOfMeasure) = 0 Then
                    ln.UnitOfMeasure = "UN"
                End If

                PoemMerc = True

                '<Tax>
                TxIvaTexto = "0"
                '<TaxType>IVA</TaxType>
                '<TaxCountryRegion>PT</TaxCountryRegion>
                '<TaxCode></TaxCode>
                ' ISE Isenta
                '<TaxPercentage></TaxPercentage>
                '<TaxExemptionReason></TaxExemptionReason>
                '<TaxExemptionCode></TaxExemptionCode>
                '<Item></Item>

                ln.Tax = New Tax

                With ln.Tax

                    .TaxType = TaxType.IVA
                    .TaxCode = "ISE"
                    .TaxCountryRegion = "PT"      ' Português

                    .Item = TxIvaTexto
                    .ItemElementName = ItemChoiceType1.TaxPercentage

                End With

                ln.TaxExemptionReason = "Nao sujeito - linha não preenchida"
                ln.TaxExemptionCode = "M99"

                '==================================================================================================
                '==================================================================================================
                If LinhaArray = -1 Then
                    ' No rows were read, so LinhaArray is still -1 here and the placeholder goes
                    ' to index 0.
                    ReDim Linhas(0)
                    LinhaArray = 1
                Else
                    LinhaArray = LinhaArray + 1
                    ReDim Preserve Linhas(LinhaArray - 1)
                End If
                Linhas(LinhaArray - 1) = ln
            End If
            ' When the header total TotalMerc differs in size from the sum of the signed line
            ' amounts, the difference is absorbed by product lines from the last one backwards.
            ' Example: lines of 100 and 30 (or -100 and -30 in a credit note) against a header
            ' total of 120 give AC = 10, so the last line drops to 20 and the first stays at 100.
            ' The lines hold unsigned amounts, so the difference is taken between sizes too.
            If Math.Abs(TotalMerc) <> Math.Abs(TotLinha) Then
                ' A positive AC means the lines exceed the header and are reduced. A negative AC
                ' means the header is larger, and the last product line absorbs the whole gap. For
                ' example, lines of 100 and 30 against 140 give AC -10, so the 30 line becomes 40
                ' and the loop stops.
                Dim AC As Decimal = Math.Abs(TotLinha) - Math.Abs(TotalMerc)
                ' CountL is reused as the loop counter, walking from the last database line down
                ' to index 0.
                For CountL = CountL To 0 Step -1
                    Dim LTemp As SourceDocumentsWorkingDocumentsWorkDocumentLine = Linhas(CountL)

                    ' Text lines marked P:-1 keep their zero amount and take no part in the
                    ' adjustment.
                    If LTemp.ProductCode <> "P:-1" Then
                        Liquido = LTemp.Item
                        ' A line smaller than what remains is cut to zero, and the rest carries to
                        ' the line before it. For example, lines of 100 and 30 against 20 give AC
                        ' 110. The 30 line drops to 0, leaving 80, and the 100 line ends at 20.
                        If Liquido >= AC Then
                            Liquido -= AC
                            AC = 0
                        Else
                            AC -= Liquido
                            Liquido = 0
                        End If
                        LTemp.Item = Liquido
                        ' The unit price is recomputed from the new amount, rounded to three
                        ' decimals, so 20 over 3 units gives 6.667. With zero quantity the amount
                        ' itself becomes the price, as in the SQL rule.
                        If LTemp.Quantity > 0 Then
                            LTemp.UnitPrice = Math.Round(Liquido / LTemp.Quantity, 3)
                        Else
                            LTemp.UnitPrice = Liquido
                        End If
                        If AC = 0 Then Exit For
                    End If
                Next

            End If
            ' Set only after all lines and the adjustment finish without an exception.
            MercOK = True
        Catch exp As Data.SqlClient.SqlException
            PreencherLinhasWorking = False
            MsgBox("Erro SQL em Linhas DOC Working:" & exp.Message)
        Catch ed As Data.DataException
            PreencherLinhasWorking = False
            MsgBox("Erro DATA em Linhas DOC Working:" & ed.Message)
        Catch ex As Exception
            PreencherLinhasWorking = False
            MsgBox("Erro em Linhas DOC Working:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the text after the first "/", implicitly converted to Integer, so "FT A/57" gives
    ''' 57. The slash has to come after the first character; otherwise num keeps its empty start
    ''' value.
    ''' </summary>
    Public Function NumeroDocumento(ByVal s As String) As Integer

        Dim i As Integer = -1
        Dim num As String = ""
        i = s.IndexOf("/", 0)
        If i > 0 Then
            num = s.Substring(i + 1)
        End If
        Return num

    End Function

    ''' <summary>
    ''' Checks that a SAF-T code Saft fits the document class TipoCCDoc and, for classes 3 and 4,
    ''' also its TipoDoc. Codes 24 and 25 pass for any class. Codes outside 1–8, 19, 24, 25 and 27
    ''' always fail, and so does an unknown class. For example, class 2 passes with code 4 or 6 but
    ''' fails with code 1, and class 4 accepts code 5 only when TipoDoc is 0.
    ''' </summary>
    Public Function ValidoCFGDocSAFT(ByVal TipoDoc As Integer, ByVal TipoCCDoc As Integer, ByVal Saft As Integer) As Boolean
        ValidoCFGDocSAFT = True
        Select Case Saft
            Case 1 To 8, 19, 27

                Select Case TipoCCDoc
                    Case 1 ' Documentos Venda
                        Select Case Saft
                            Case 1 To 3, 19, 27
                                ' Ok
                            Case Else
                                ValidoCFGDocSAFT = False
                        End Select
                    Case 2 ' Notas de Credito
                        Select Case Saft
                            Case 4, 6
                                ' Ok
                            Case Else
                                ValidoCFGDocSAFT = False
                        End Select
                    Case 3 ' Documentos Compra
                        ' For class 3, TipoDoc 0 also allows code 8. Every other TipoDoc allows
                        ' only 1, 7, 19 and 27.
                        Select Case TipoDoc
                            Case 0 ' Factura
                                Select Case Saft
                                    Case 1, 7, 8, 19, 27
                                        ' Ok
                                    Case Else
                                        ValidoCFGDocSAFT = False
                                End Select
                            Case Else       ' Factura de Regularização...
                                Select Case Saft
                                    Case 1, 7, 19, 27
                                        ' Ok
                                    Case Else
                                        ValidoCFGDocSAFT = False
                                End Select
                        End Select
                    Case 4      ' Notas de Credito Compra
                        Select Case TipoDoc
                            Case 0      ' Factura
                                Select Case Saft
                                    Case 4, 5
                                        'Ok
                                    Case Else
                                        ValidoCFGDocSAFT = False
                                End Select
                            Case Else       ' Factura de Regularização...
                                Select Case Saft
                                    Case 4
                                        'Ok
                                    Case Else
                                        ValidoCFGDocSAFT = False
                                End Select
                        End Select
                    Case Else
                        ValidoCFGDocSAFT = False
                End Select
                ' Ok!
            Case 24, 25
                ValidoCFGDocSAFT = True
            Case Else
                ' Erro
                ValidoCFGDocSAFT = False
        End Select

    End Function

    ''' <summary>
    ''' Maps a SAF-T code to its two-letter series; 24 and 25 share the letters of 1 and 4. Unknown
    ''' codes show a message box and return an empty string.
    ''' </summary>
    Public Function GetSiglaDocSAFT(ByVal Saft As Integer) As String
        Dim Sigla As String = ""
        Select Case Saft
            Case 1 : Sigla = "FT"
            Case 2 : Sigla = "ND"
            Case 3 : Sigla = "AA"
            Case 4 : Sigla = "NC"
            Case 5 : Sigla = "TD"
            Case 6 : Sigla = "DA"
            Case 7 : Sigla = "VD"
            Case 8 : Sigla = "TV"
            Case 19 : Sigla = "FS"
            Case 24 : Sigla = "FT"
            Case 25 : Sigla = "NC"
            Case 27 : Sigla = "FR"
            Case Else
                MsgBox("GET SIGLA SAFT > " & Saft.ToString)
        End Select
        Return Sigla
    End Function

    ''' <summary>
    ''' Uses the same numbering as GetSiglaDocSAFT but returns InvoiceType. Unknown codes show a
    ''' message box and return -1 cast to InvoiceType.
    ''' </summary>
    Public Function GetInvoiceTypeDocSAFT(ByVal Saft As Integer) As InvoiceType
        Dim Tipo As InvoiceType = CType(-1, InvoiceType)
        Select Case Saft
            Case 1 : Tipo = InvoiceType.FT
            Case 2 : Tipo = InvoiceType.ND
            Case 3 : Tipo = InvoiceType.AA
            Case 4 : Tipo = InvoiceType.NC
            Case 5 : Tipo = InvoiceType.TD
            Case 6 : Tipo = InvoiceType.DA
            Case 7 : Tipo = InvoiceType.VD
            Case 8 : Tipo = InvoiceType.TV
            Case 19 : Tipo = InvoiceType.FS
            Case 24 : Tipo = InvoiceType.FT
            Case 25 : Tipo = InvoiceType.NC
            Case 27 : Tipo = InvoiceType.FR
            Case Else
                MsgBox("DOCUMENTO DESCONHECIDO PARA SAFT (" & Saft & ")")
        End Select
        Return Tipo
    End Function

    ''' <summary>
    ''' Handles work-document codes 28 to 36. Each label starts with its two-letter code, and only
    ''' those two characters are returned, so 32 gives "OR". Unknown codes show a message box and
    ''' give "ER", the first two letters of "ERRO".
    ''' </summary>
    Public Function GetSiglaWorkingDocSAFT(ByVal Saft As Integer) As String
        Dim Sigla As String = "ERRO"
        Select Case Saft
            Case 28 : Sigla = "DC - Conferencia de Entrega (off após 30-6-2016)"
            Case 29 : Sigla = "FC - Factura Consignação"
            Case 30 : Sigla = "CC - Crédito Consignação"
            Case 31 : Sigla = "NE - Nota de Encomenda"
            Case 32 : Sigla = "OR - Orçamento"
            Case 33 : Sigla = "PF - Pro-forma"
            Case 34 : Sigla = "CM - Consulta de Mesa"
            Case 35 : Sigla = "FO - Folha de Obra"
            Case 36 : Sigla = "OU - Outros"
            Case Else
                MsgBox("GET SIGLA SAFT > " & Saft.ToString)
        End Select
        Return Sigla.Substring(0, 2)
    End Function

    ''' <summary>
    ''' Uses the same 28 to 36 numbering as GetSiglaWorkingDocSAFT, mapped to WorkType. OR is
    ''' bracketed because Or is a Visual Basic keyword. Unknown codes give -1 cast to WorkType after
    ''' a message box.
    ''' </summary>
    Public Function GetWorkDocumentTypeDocSAFT(ByVal Saft As Integer) As WorkType
        Dim Tipo As WorkType = CType(-1, WorkType)
        Select Case Saft
            Case 28 : Tipo = WorkType.DC
            Case 29 : Tipo = WorkType.FC
            Case 30 : Tipo = WorkType.CC
            Case 31 : Tipo = WorkType.NE
            Case 32 : Tipo = WorkType.[OR]
            Case 33 : Tipo = WorkType.PF
            Case 34 : Tipo = WorkType.CM
            Case 35 : Tipo = WorkType.FO
            Case 36 : Tipo = WorkType.OU
            Case Else
                MsgBox("DOCUMENTO DESCONHECIDO PARA SAFT (" & Saft & ")")
        End Select
        Return Tipo
    End Function

    Private Sub btn_validar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_validar.Click
        ' Validates the file currently named in NomeFile.
        ValidarXML()
    End Sub

    ''' <summary>
    ''' Checks the file against the SAF-T PT 1.01 schema stored next to the executable. If the
    ''' schema fails to load, the method stops before the file is opened. Each validation problem
    ''' raises ValidationCallBack and reading carries on, so one run can show several messages
    ''' before the final one.
    ''' </summary>
    Private Sub ValidarXML()
        Dim settings As New XmlReaderSettings()
        Dim reader As XmlReader = Nothing

        Try
            ' The namespace passed must equal the schema file's target namespace, otherwise Add
            ' throws and the schema error message is shown.
            settings.Schemas.Add("urn:OECD:StandardAuditFile-Tax:PT_1.01_01", My.Application.Info.DirectoryPath & "\SAFTPT_1_01.xsd")
            settings.ValidationType = ValidationType.Schema
        Catch ex As Exception
            MsgBox("ERRO ESQUEMA:" & ex.Message)
            Exit Sub
        End Try

        ' Implement the ValidationEventHandler.
        AddHandler settings.ValidationEventHandler, AddressOf ValidationCallBack

        '=====================================================================
        '       Load and validate the XML.
        '=====================================================================
        reader = Nothing

        Try
            reader = XmlReader.Create(Me.NomeFile.Text, settings)
            '======================================================================
            '       In this example the code simply reads through the XML, 
            '       validating as it goes.
            '======================================================================
            BarraP.Maximum = 25
            BarraP.Value = 1
            BarraP.Visible = True
            MostraValor(lblBarraP)
            Application.DoEvents()


            ' Reading every node is what drives validation; nothing is taken from the document.
            While reader.Read()
                If BarraP.Value >= BarraP.Maximum Then
                    BarraP.Value = 1
                Else
                    BarraP.Value = BarraP.Value + 1
                End If
            End While
            BarraP.Visible = False
            ' The completion message appears whether or not validation problems were reported.
            MsgBox("Validação/Leitura Terminada.")
            reader.Close()
        Catch ex As Exception
            ' Malformed XML or a missing file lands here, and the reader is closed only if it was
            ' created.
            MsgBox("erro:" & ex.Message)
            If reader IsNot Nothing Then reader.Close()
        End Try

    End Sub

    ' Display any warnings or errors.
    Private Shared Sub ValidationCallBack(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        ' args.Severity is not consulted, so warnings and errors are shown the same way.
        MsgBox("Validation Error: " & args.Message)
    End Sub

#End Region

End Class
