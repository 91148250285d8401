Imports System.Data.SqlClient
Imports SAFTv302.Cyraren

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

#Region "Tabelas e documentos de facturação"

    ''' <summary>
    ''' The command timeout of every step reuses the Connect Timeout of the connection string.
    ''' </summary>
    Private Function TempoComando() As Integer
        ' The builder parses the shared connection string m_Connect; if that string sets no
        ' Connect Timeout, the builder returns its own default for the keyword.
        Dim Sb As New SqlConnectionStringBuilder(m_Connect)
        ' Joining with "" turns the value into text, and the function's Integer return type
        ' converts that text back to a number. Every query in this region therefore gets the same
        ' limit as the connection's login.
        Return "" & Sb("Connect Timeout")
    End Function

    ''' <summary>
    ''' Runs a query on the given connection with its values as parameters @P0, @P1, ...
    ''' </summary>
    Private Function AbrirLeitor(ByVal Cn As SqlConnection, ByVal sSql As String, ByVal ParamArray Valores() As Object) As SqlDataReader
        ' The caller must pass an open connection and must close the returned reader. A connection
        ' without multiple active result sets allows only one open reader at a time.
        Dim Cmd As SqlCommand = Cn.CreateCommand
        Cmd.CommandText = sSql
        ' A CommandTimeout of 0 means the command never times out, so a Connect Timeout of 0
        ' disables the limit here too.
        Cmd.CommandTimeout = TempoComando()
        Cmd.CommandType = CommandType.Text
        ' Each value is bound by its position, so the SQL must use @P0 for the first value, @P1
        ' for the second, and so on. For example, AbrirLeitor(cn, "... WHERE IdEntidade = @P0",
        ' 42) binds 42 to @P0. AddWithValue takes the SQL type from the runtime type of the value.
        For i As Integer = 0 To Valores.Length - 1
            Cmd.Parameters.AddWithValue("@P" & i, Valores(i))
        Next
        ' The command is not disposed here, and the reader it returns stays tied to the connection
        ' until the caller closes it.
        Return Cmd.ExecuteReader
    End Function

    ''' <summary>
    ''' The final-consumer rule of the document steps: a blank tax id, or one holding CONS, CF, CS
    ''' or "_____", becomes 999999990.
    ''' </summary>
    Private Function NIFSaft(ByVal s As String) As String
        ' The text is upper-cased so that the marker tests ignore case; "cons", "Cf" and "cS" all
        ' match.
        Dim u As String = s.ToUpper
        ' The markers only have to appear somewhere in the text, so " 123 CF " and "CONSUMIDOR"
        ' both become 999999990, while "501234567" is returned unchanged. Or evaluates every test,
        ' so s must not be Nothing; every caller passes "" & value.
        If s.Trim.Length = 0 Or u.IndexOf("CONS") >= 0 Or u.IndexOf("_____") >= 0 Or u.IndexOf("CF") >= 0 Or u.IndexOf("CS") >= 0 Then
            Return "999999990"
        End If
        Return s
    End Function

    ''' <summary>
    ''' The stored SAF-T number is kept when its number equals NumDocumento; otherwise the number is
    ''' rebuilt as Sigla, space, series, "/", number, as the working documents do.
    ''' </summary>
    Private Function NumeroDocSAFT(ByVal Rdr As SqlDataReader, ByVal Sigla As String) As String
        ' SerieTipoDoc, read as NewSerie, takes priority. CodTipoDoc, read as Serie, is used only
        ' when SerieTipoDoc is blank or NULL.
        Dim Serie As String = "" & Rdr.GetValue(Rdr.GetOrdinal("NewSerie"))
        ' The "" & value idiom turns a DBNull field into an empty string, so a NULL series reaches
        ' the Trim test as "".
        If Serie.Trim.Length = 0 Then Serie = "" & Rdr.GetValue(Rdr.GetOrdinal("Serie"))
        Dim Numero As String = "" & Rdr.GetValue(Rdr.GetOrdinal("Numero"))
        Dim TxtNumero As String = "" & Rdr.GetValue(Rdr.GetOrdinal("InvoiceNo"))
        ' AndAlso skips NumeroDocumento for an empty stored number. CInt(Numero) needs
        ' NumDocumento to hold a number, or the conversion throws and the caller's Catch reports
        ' the error.
        If TxtNumero.Trim.Length > 0 AndAlso NumeroDocumento(TxtNumero) = CInt(Numero) Then
            Return TxtNumero
        End If
        ' For example, Sigla "FT", series "A" and number 12 give "FT A/12". The same rebuilt form
        ' is used when the stored number belongs to a different document number.
        Return Sigla & " " & Serie & "/" & Numero
    End Function

    ''' <summary>
    ''' Appends one Product for each distinct product on the period's exported documents, then one
    ''' closing free-text product. It shares the period bounds sDataInf and sDataSup with the
    ''' document steps, so that MasterFiles lists exactly the products their lines can reference. It
    ''' returns False after showing a message on any error.
    ''' </summary>
    Private Function PreencherProdutos(ByRef Prod() As Product) As Boolean
        Dim Rdr As SqlDataReader = Nothing
        Dim V As Product
        AddInfo("Passar Produtos")
        ' The products of the lines of every document type the file exports: invoices, working
        ' documents and transport guides.
        Dim sSql As String = "SELECT P.IdProduto, DescProduto, " &
                  " ISNULL(DescFamilia,'#Não Preenchida#') as Grupo, " &
                  " CASE WHEN LEN(LTRIM(RTRIM(CodBarraProduto))) = 0 THEN RefProduto ELSE CodBarraProduto END AS EAN, " &
                  " CASE SAFTProduto WHEN 0 THEN 'P' WHEN 1 THEN 'S' ELSE 'O' END AS SAFT " &
                  " FROM ( SELECT L.IdProduto FROM TipoDocumento AS T " &
                  "  INNER JOIN Documento AS D ON T.IdTipoDoc = D.IdTipoDoc " &
                  "  INNER JOIN LinhaDocumento AS L ON D.IdDocumento = L.IdDocumento " &
                  "  WHERE ( ( T.DestTipoDoc = 1 AND T.SAFTTipoDoc IN ( 1,2,3,4,5,6,7,8,19,27,30,31,32,33,34 ) ) OR T.SAFTTipoDoc IN ( 12, 13 ) ) " &
                  "  AND D.DataEmiDocumento >= @P0 AND D.DataEmiDocumento <= @P1 GROUP BY L.IdProduto ) AS R " &
                  " INNER JOIN Produto AS P ON R.IdProduto = P.IdProduto " &
                  " LEFT JOIN Familia AS F ON P.IdFamilia = F.IdFamilia ORDER BY P.IdProduto "
        Try
            ' @P0 and @P1 are the period bounds, compared with DataEmiDocumento inclusively at
            ' both ends.
            Rdr = AbrirLeitor(m_Conn, sSql, sDataInf, sDataSup)
            ' The loop ends only after the free-text product has been appended. When the query
            ' returns no rows, the list still gets that one entry.
            Do
                V = New Product
                If Rdr.Read() Then
                    ' The "P:" prefix keeps the real product codes apart from the closing "P:-1"
                    ' code that ends the loop. For example, IdProduto 57 becomes "P:57".
                    V.ProductCode = "P:" & CInt("" & Rdr.GetValue(Rdr.GetOrdinal("IdProduto"))).ToString
                    V.ProductDescription = "" & Rdr.GetValue(Rdr.GetOrdinal("DescProduto"))
                    V.ProductGroup = "" & Rdr.GetValue(Rdr.GetOrdinal("Grupo"))
                    V.ProductNumberCode = "" & Rdr.GetValue(Rdr.GetOrdinal("EAN"))
                    ' SAFTProduto 0 maps to P and 1 maps to S. Any other value, NULL included,
                    ' maps to O in both the SQL CASE and this Select.
                    Select Case CStr(Rdr.GetValue(Rdr.GetOrdinal("SAFT")))
                        Case "P" : V.ProductType = ProductType.P
                        Case "S" : V.ProductType = ProductType.S
                        Case Else : V.ProductType = ProductType.O
                    End Select
                    ' The SQL already falls back from a blank barcode to RefProduto. This line
                    ' covers a blank reference as well, so ProductNumberCode is never empty.
                    If V.ProductNumberCode.Trim.Length = 0 Then V.ProductNumberCode = V.ProductCode
                    If V.ProductDescription.Trim.Length = 0 Then V.ProductDescription = "#Não preenchida#"
                Else
                    ' The free-text product of the lines without a product closes the list.
                    V.ProductCode = "P:-1"
                    V.ProductDescription = "TEXTO LIVRE"
                    V.ProductGroup = "TEXTO LIVRE"
                    V.ProductNumberCode = "P:-1"
                    V.ProductType = ProductType.O
                End If
                ' Prod is passed ByRef and may already hold entries, so new products are added
                ' after them. Each append grows the array by exactly one slot.
                If Prod Is Nothing Then
                    ReDim Prod(0)
                Else
                    ReDim Preserve Prod(Prod.Length)
                End If
                Prod(Prod.Length - 1) = V
            Loop Until V.ProductCode = "P:-1"
            ' Closing a reader that is already closed has no effect, so the second Close in
            ' Finally is harmless on this path. That Finally Close is what closes the reader on
            ' the error returns.
            Rdr.Close()
        Catch ex As SqlException
            MsgBox("Erro SQL em Produtos:" & ex.Message)
            Return False
        Catch ex As Exception
            MsgBox("Erro em Produtos:" & ex.Message)
            Return False
        Finally
            ' Rdr stays Nothing when AbrirLeitor throws before returning, hence the check.
            If Rdr IsNot Nothing Then Rdr.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clears the SaftExp marks, so that a partial file lists only the customers its document
    ''' steps mark.
    ''' </summary>
    Private Function PrepararClientes() As Boolean
        ' ComandoSQL reports a failure through Falhou and Mensagem rather than by throwing, so its
        ' result is checked right after Execute.
        Dim oDb As New ComandoSQL(m_Conn, TempoComando())
        ' This must run before LerFacturas in partial mode. Otherwise marks left by an earlier
        ' export would add customers that none of the current documents uses.
        oDb.Execute("UPDATE Cliente SET SaftExp = 0 WHERE SaftExp <> 0")
        If oDb.Falhou Then
            MsgBox("FALHA AO PREPARAR CLIENTES:" & oDb.Mensagem)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends one Customer per customer record, after the one-off customers already in Item. With
    ''' bParcial only the customers marked by the document steps (SaftExp = 1) are listed.
    ''' </summary>
    Private Function PreencherClientes(ByRef Item() As Customer, ByVal bParcial As Boolean) As Boolean
        Dim Rdr As SqlDataReader = Nothing
        Dim C As Customer
        AddInfo("Passar Clientes")
        ' The spaces are removed from the tax id in SQL before NIFSaft applies the final-consumer
        ' rule. A customer with no country row gets 'PT'; otherwise ISOPais is used, falling back
        ' to CodPais.
        Dim sSql As String = "SELECT E.IdEntidade, E.NomeEntidade, E.MoraEntidade, E.LocaEntidade, E.CPostalEntidade, " &
                " REPLACE(E.NCTREntidade,' ','') AS NIF, " &
                " CASE WHEN ISNULL(P.IdPais,-1) = -1 THEN 'PT' ELSE " &
                " CASE WHEN LEN(ISNULL(P.ISOPais,'')) = 0 THEN P.CodPais ELSE P.ISOPais END END AS Country " &
                " FROM Cliente AS E (NOLOCK) LEFT JOIN Paises AS P (NOLOCK) ON E.IdPais = P.IdPais "
        ' In partial mode this depends on LerFacturas having already set SaftExp = 1 on the
        ' customers its documents use, so the document steps must run first.
        If bParcial Then sSql &= " WHERE E.SaftExp = 1 "
        sSql &= " ORDER BY E.IdEntidade "
        Try
            ' No parameters are passed, because this query uses none.
            Rdr = AbrirLeitor(m_Conn, sSql)
            While Rdr.Read()
                C = New Customer
                With C
                    .CustomerID = "" & Rdr.GetValue(Rdr.GetOrdinal("IdEntidade"))
                    .AccountID = "Desconhecido"
                    ' The tax id comes out as given, or as 999999990 when it is blank or holds a
                    ' final-consumer marker.
                    .CustomerTaxID = NIFSaft("" & Rdr.GetValue(Rdr.GetOrdinal("NIF")))
                    .CompanyName = "" & Rdr.GetValue(Rdr.GetOrdinal("NomeEntidade"))
                    If .CompanyName.Trim.Length = 0 Then .CompanyName = "#Não preenchida no Ficheiro#"
                    ' Padding with 50 spaces before Substring keeps a short name from throwing. A
                    ' 60-character name keeps its first 50 characters, and "ABC" stays "ABC" after
                    ' Trim.
                    .CompanyName = (.CompanyName & Space(50)).Substring(0, 50).Trim
                    .BillingAddress = New AddressStructure
                    With .BillingAddress
                        .AddressDetail = "" & Rdr.GetValue(Rdr.GetOrdinal("MoraEntidade"))
                        If .AddressDetail.Trim.Length = 0 Then .AddressDetail = "#Não preenchido no Ficheiro#"
                        .City = "" & Rdr.GetValue(Rdr.GetOrdinal("LocaEntidade"))
                        If .City.Trim.Length = 0 Then .City = "Desconhecido"
                        .Country = "" & Rdr.GetValue(Rdr.GetOrdinal("Country"))
                        ' The SQL gives an empty Country only when the country row exists but both
                        ' ISOPais and CodPais are empty or NULL. That case falls back to PT here.
                        If .Country.Length = 0 Then .Country = "PT"
                        .PostalCode = Rotinas.SubSTR(CvPostalCode("" & Rdr.GetValue(Rdr.GetOrdinal("CPostalEntidade")), .Country), 20)
                    End With
                    .SelfBillingIndicator = "0"
                End With
                ' The customer records are appended after the one-off "Id_IdDoc" customers that
                ' LerFacturas already placed in Item.
                If Item Is Nothing Then
                    ReDim Item(0)
                Else
                    ReDim Preserve Item(Item.Length)
                End If
                Item(Item.Length - 1) = C
            End While
            Rdr.Close()
        Catch ex As SqlException
            MsgBox("Erro SQL em Clientes:" & ex.Message)
            Return False
        Catch ex As Exception
            MsgBox("Erro em Clientes:" & ex.Message)
            Return False
        Finally
            If Rdr IsNot Nothing Then Rdr.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sales invoices: the SAFT codes 1–8, 19 and 27 with DestTipoDoc 1, read for every entity, so
    ''' supplier 0 means no filter.
    ''' </summary>
    Private Function PreencherDocumentos(ByRef Item() As Customer, ByRef Docs As SourceDocumentsSalesInvoices, ByVal bParcial As Boolean) As Boolean
        Return LerFacturas(Item, Docs, bParcial, "1,2,3,4,5,6,7,8,19,27", 1, 0)
    End Function

    ''' <summary>
    ''' The supplier's self-billing documents, built as PreencherDocumentos builds the sales
    ''' invoices, for the single customer "1" that CriarClienteUnico adds.
    ''' </summary>
    Private Function CarregarDocAutoFT(ByRef F As AuditFile, ByVal ID As Long) As Boolean
        ' A new SalesInvoices object is created, so any invoices already in F are replaced rather
        ' than added to.
        F.SourceDocuments.SalesInvoices = New SourceDocumentsSalesInvoices
        ' Destino 2 with the supplier ID adds the clause "D.IdEntidade = @P3". bParcial is False,
        ' so no customer is marked.
        Return LerFacturas(F.MasterFiles.Customer, F.SourceDocuments.SalesInvoices, False, "24,25", 2, ID)
    End Function

    ''' <summary>
    ''' Reads the documents of the types with the given SAFT codes and DestTipoDoc in the period, one
    ''' type at a time, each type checked with ValidoCFGDocSAFT. IdFornecedor 0 reads every entity;
    ''' another value reads that supplier's self-billing documents with CustomerID "1". Credit notes
    ''' go to TotalDebit and the other documents to TotalCredit; annulled ones add nothing. An open
    ''' document (Facturado = 0) or a wrongly set type stops the export.
    ''' </summary>
    Private Function LerFacturas(ByRef Item() As Customer, ByRef Docs As SourceDocumentsSalesInvoices, ByVal bParcial As Boolean, ByVal sCodigos As String, ByVal Destino As Integer, ByVal IdFornecedor As Long) As Boolean
        ' Rdr is reused, first for the list of types and then for each type's documents. Finally
        ' closes whichever reader is open when an error occurs.
        Dim Rdr As SqlDataReader = Nothing
        Dim Tipos As New List(Of Integer())
        Dim Exportados As New List(Of Integer)
        Dim Marcados As New List(Of Integer)
        Dim Doc As SourceDocumentsSalesInvoicesInvoice = Nothing
        Dim sourceKey As String = ""
        Dim VlrDebito As Decimal = 0
        Dim VlrCredito As Decimal = 0
        Dim NumDoc As Integer = 0
        ' These placeholders start at @P1 because @P0 is taken by the first filter of each query.
        ' The type query uses @P0 for DestTipoDoc and the document query uses it for IdTipoDoc.
        Dim sFiltro As String = " AND D.DataEmiDocumento >= @P1 AND D.DataEmiDocumento <= @P2 "
        ' Valores(0) is DestTipoDoc for the type query. It is overwritten with each type's id
        ' before that type's document query.
        Dim Valores() As Object = {Destino, sDataInf, sDataSup}
        ' The supplier filter adds @P3, so the array needs a fourth value in the same position.
        If IdFornecedor > 0 Then
            sFiltro &= " AND D.IdEntidade = @P3 "
            Valores = {Destino, sDataInf, sDataSup, IdFornecedor}
        End If
        Try
            ' sCodigos is placed directly in the IN list as a comma-separated list of SAFT codes.
            ' The grouping returns each document type once, and only when it has at least one
            ' document in the period.
            Rdr = AbrirLeitor(m_Conn, "SELECT T.IdTipoDoc, T.TipoDoc, T.TipoCCDoc, T.SAFTTipoDoc AS SAFT " &
                    " FROM TipoDocumento AS T (NOLOCK) INNER JOIN Documento AS D (NOLOCK) ON T.IdTipoDoc = D.IdTipoDoc " &
                    " WHERE T.DestTipoDoc = @P0 AND T.SAFTTipoDoc IN ( " & sCodigos & " ) " & sFiltro &
                    " GROUP BY T.IdTipoDoc, T.TipoDoc, T.TipoCCDoc, T.SAFTTipoDoc ORDER BY T.IdTipoDoc ", Valores)
            While Rdr.Read()
                ' TipoDoc and TipoCCDoc are read as text and then stored in an Integer array, so
                ' both columns must hold numeric values. Their conversion to Integer happens
                ' implicitly.
                Tipos.Add(New Integer() {Rdr.GetValue(0), "" & Rdr.GetValue(1), "" & Rdr.GetValue(2), Rdr.GetValue(3)})
            End While
            Rdr.Close()

            ' The bar advances one step per type. Its last step is reached only when the function
            ' ends successfully.
            With BarraV
                .Value = 0
                .Maximum = Tipos.Count + 1
            End With
            For Each T As Integer() In Tipos
                ' ValidoCFGDocSAFT receives TipoDoc, TipoCCDoc and the SAFT code. One rejected
                ' type stops the whole export before anything is marked as exported.
                If Not ValidoCFGDocSAFT(T(1), T(2), T(3)) Then
                    AddInfo("Erro: Tipo de documento mal configurado (TipoDocID = " & T(0) & ", SAFT = " & T(3) & ")")
                    MsgBox("O tipo de documento " & T(0) & " está mal configurado para o SAF-T (" & T(3) & ")." & vbCrLf & "Processo cancelado.")
                    Return False
                End If
                AddInfo("Passar (Facturas) TipoDocID = " & T(0).ToString)
                BarraV.Value += 1
                MostraValor(lblBarraV)
                Dim Sigla As String = GetSiglaDocSAFT(T(3))
                Dim Tipo As InvoiceType = GetInvoiceTypeDocSAFT(T(3))
                ' The credit-note flag decides both which way the lines' amounts are signed and
                ' which header total a document adds to.
                Dim bNC As Boolean = Tipo = InvoiceType.NC
                ' From here on, @P0 means the current type's id; @P1–@P3 keep the period and the
                ' supplier.
                Valores(0) = T(0)

                ' The two INFOBASE subqueries pick the same latest status-2 entry, by highest
                ' IDST: one returns its text and the other its date plus time. DataEntrega falls
                ' back to the issue date when DataDisp1Documento is blank.
                Rdr = AbrirLeitor(m_Conn, "SELECT D.IdDocumento, D.IdEntidade, D.NumDocumento AS Numero, D.SAFT_TxtNo AS InvoiceNo, " &
                    " T.CodTipoDoc AS Serie, T.SerieTipoDoc AS NewSerie, D.TotDoc, D.TotIva, D.Facturado, " &
                    " CONVERT(DateTime,D.DataEmiDocumento,120) as DataEmissao, " &
                    " CONVERT(DateTime, CASE WHEN LEN(RTRIM(D.DataDisp1Documento)) > 0 " &
                    " THEN D.DataDisp1Documento ELSE D.DataEmiDocumento END, 120) As DataEntrega, " &
                    " D.InsertDate as RegistoSys, D.NomeCliente, D.MoradaCliente, D.LocalidadeCliente, D.CPostalCliente, " &
                    " REPLACE(D.NContribuinteCliente,' ','') AS NIFD, REPLACE(E.NCTREntidade,' ','') As NIFE, " &
                    " CASE WHEN ISNULL(P.IdPais,-1) = -1 THEN 'PT' ELSE " &
                    " CASE WHEN LEN(ISNULL(P.ISOPais,'')) = 0 THEN P.CodPais ELSE P.ISOPais END END AS Country, " &
                    " D.SAFT_Assinatura AS Assinatura, D.SAFT_VersaoRSA AS HashControl, D.ControloUser AS UserID, " &
                    " ISNULL(D.ATCUD,'') AS CodeATCUD, ISNULL(DF.TpDoc,0) As DF_Tipo, " &
                    " ISNULL(DF.SerieDoc,'') AS DF_Serie, ISNULL(DF.SiglaDoc,'') AS DF_Sigla, ISNULL(DF.NumDoc,'') AS DF_Numero, " &
                    " ISNULL((SELECT TOP 1 DESCST FROM INFOBASE AS I WHERE LOCALST = 1 AND ESTADOST = 2 " &
                    "  AND I.IDREFST = D.IDDOCUMENTO ORDER BY IDST DESC),'') AS NotasEstado, " &
                    " ISNULL((SELECT TOP 1 DATAST + ' ' + HORAST FROM INFOBASE AS I WHERE LOCALST = 1 AND ESTADOST = 2 " &
                    "  AND I.IDREFST = D.IDDOCUMENTO ORDER BY IDST DESC),'') AS DataEstado " &
                    " FROM Documento AS D (NOLOCK) INNER JOIN TipoDocumento AS T (NOLOCK) ON D.IdTipoDoc = T.IdTipoDoc " &
                    " LEFT JOIN Cliente AS E (NOLOCK) ON D.IdEntidade = E.IdEntidade " &
                    " LEFT JOIN Paises AS P (NOLOCK) ON E.IdPais = P.IdPais " &
                    " LEFT JOIN DocumentoSAFT AS DF (NOLOCK) ON D.IdDocumento = DF.IdDoc " &
                    " WHERE D.IdTipoDoc = @P0 " & sFiltro & " ORDER BY D.NumDocumento ", Valores)
                While Rdr.Read() And Not bInterrompe
                    Application.DoEvents()
                    Dim IdDoc As Integer = Rdr.GetValue(Rdr.GetOrdinal("IdDocumento"))
                    Dim IdEntidade As Integer = Rdr.GetValue(Rdr.GetOrdinal("IdEntidade"))
                    ' Facturado is 0 for an open document, 2 for an annulled one, and any other
                    ' value for a normal one, as the checks below read it.
                    Dim Estado As Integer = "" & Rdr.GetValue(Rdr.GetOrdinal("Facturado"))
                    Doc = New SourceDocumentsSalesInvoicesInvoice
                    With Doc
                        .InvoiceNo = NumeroDocSAFT(Rdr, Sigla)
                        sourceKey = .InvoiceNo
                        ' An open document aborts the run and leaves every document read so far
                        ' unmarked, because ExpDocSAFT is updated only at the end.
                        If Estado = 0 Then
                            MsgBox("O Documento " & .InvoiceNo & " está em aberto!" & vbCrLf & "Processo cancelado.")
                            Rdr.Close()
                            Return False
                        End If
                        ' An empty ATCUD is written as "0".
                        .ATCUD = "" & Rdr.GetValue(Rdr.GetOrdinal("CodeATCUD"))
                        If .ATCUD.Length = 0 Then .ATCUD = "0"
                        .SourceID = "" & Rdr.GetValue(Rdr.GetOrdinal("UserID"))
                        .SystemEntryDate = CDate("" & Rdr.GetValue(Rdr.GetOrdinal("RegistoSys")))
                        .InvoiceDate = CDate("" & Rdr.GetValue(Rdr.GetOrdinal("DataEmissao")))
                        .Period = CStr(.InvoiceDate.Month)
                        .InvoiceType = Tipo
                        ' A document without a signature gets Hash "0" and no HashControl from the
                        ' database.
                        .Hash = ("" & Rdr.GetValue(Rdr.GetOrdinal("Assinatura"))).Trim
                        If .Hash.Length = 0 Then
                            .Hash = "0"
                        Else
                            .HashControl = "" & Rdr.GetValue(Rdr.GetOrdinal("HashControl"))
                        End If

                        .DocumentStatus = New SourceDocumentsSalesInvoicesInvoiceDocumentStatus
                        With .DocumentStatus
                            ' Estado 2 gives status A. Every other non-zero value gives N.
                            .InvoiceStatus = IIf(Estado = 2, "A", "N")
                            .InvoiceStatusDate = Doc.SystemEntryDate
                            Dim Notas As String = ("" & Rdr.GetValue(Rdr.GetOrdinal("NotasEstado"))).Trim
                            ' Only an annulled document with a note takes the reason, cut to 50
                            ' characters, and the note's date. An annulled document without a note
                            ' keeps the entry date as its status date.
                            If Estado = 2 And Notas.Length > 0 Then
                                .Reason = (Notas & Space(50)).Substring(0, 50).Trim
                                .InvoiceStatusDate = CDate("" & Rdr.GetValue(Rdr.GetOrdinal("DataEstado")))
                            End If
                            .SourceID = Doc.SourceID
                            ' A DocumentoSAFT row marks a document recovered from paper or another
                            ' program: source M, and its reference is appended to HashControl.
                            Dim TipoDF As Integer = Rdr.GetValue(Rdr.GetOrdinal("DF_Tipo"))
                            ' With no DocumentoSAFT row, DF_Tipo arrives as 0 through ISNULL.
                            If TipoDF = 0 Then
                                .SourceBilling = SAFTPTSourceBilling.P
                            Else
                                .SourceBilling = SAFTPTSourceBilling.M
                                ' Mid picks one letter by position: DF_Tipo 1 gives "M", 2 gives
                                ' "D" and 3 gives "?". For example, sigla "FT", type 1, series "A"
                                ' and number "5" append "-FTM A/5".
                                Doc.HashControl &= "-" & Rdr.GetValue(Rdr.GetOrdinal("DF_Sigla")) & Mid("MD?", TipoDF, 1) & " " &
                                    Rdr.GetValue(Rdr.GetOrdinal("DF_Serie")) & "/" & Rdr.GetValue(Rdr.GetOrdinal("DF_Numero"))
                            End If
                        End With

                        .SpecialRegimes = New SpecialRegimes
                        ' Only a supplier read, used for the self-billing documents, sets the
                        ' self-billing indicator.
                        .SpecialRegimes.SelfBillingIndicator = IIf(IdFornecedor > 0, "1", "0")
                        .SpecialRegimes.CashVATSchemeIndicator = "0"
                        .SpecialRegimes.ThirdPartiesBillingIndicator = "0"

                        If IdFornecedor > 0 Then
                            .CustomerID = "1"
                        Else
                            ' Both tax ids go through NIFSaft, so two different final-consumer
                            ' spellings both become 999999990 and count as equal.
                            Dim NIFd As String = NIFSaft("" & Rdr.GetValue(Rdr.GetOrdinal("NIFD")))
                            If NIFd = NIFSaft("" & Rdr.GetValue(Rdr.GetOrdinal("NIFE"))) Then
                                .CustomerID = IdEntidade.ToString
                                If bParcial Then Marcados.Add(IdEntidade)
                            Else
                                ' The document's own customer data get a one-off customer.
                                .CustomerID = IdEntidade.ToString & "_" & IdDoc.ToString
                                Dim Cliente As New Customer
                                With Cliente
                                    .CustomerID = Doc.CustomerID
                                    .AccountID = "Desconhecido"
                                    .CustomerTaxID = NIFd
                                    .CompanyName = "" & Rdr.GetValue(Rdr.GetOrdinal("NomeCliente"))
                                    If .CompanyName.Trim.Length = 0 Then .CompanyName = "#Não preenchida no Ficheiro#"
                                    .CompanyName = (.CompanyName & Space(50)).Substring(0, 50).Trim
                                    .BillingAddress = New AddressStructure
                                    .BillingAddress.AddressDetail = "" & Rdr.GetValue(Rdr.GetOrdinal("MoradaCliente"))
                                    If .BillingAddress.AddressDetail.Trim.Length = 0 Then .BillingAddress.AddressDetail = "#Não preenchido no Ficheiro#"
                                    .BillingAddress.City = "" & Rdr.GetValue(Rdr.GetOrdinal("LocalidadeCliente"))
                                    If .BillingAddress.City.Trim.Length = 0 Then .BillingAddress.City = "Desconhecido"
                                    .BillingAddress.Country = "" & Rdr.GetValue(Rdr.GetOrdinal("Country"))
                                    If .BillingAddress.Country.Length = 0 Then .BillingAddress.Country = "PT"
                                    .BillingAddress.PostalCode = Rotinas.SubSTR(CvPostalCode("" & Rdr.GetValue(Rdr.GetOrdinal("CPostalCliente")), .BillingAddress.Country), 20)
                                    .SelfBillingIndicator = "0"
                                End With
                                ' Item here is the same array that PreencherClientes appends to
                                ' later, so the one-off customers come first in the customer list.
                                If Item Is Nothing Then
                                    ReDim Item(0)
                                Else
                                    ReDim Preserve Item(Item.Length)
                                End If
                                Item(Item.Length - 1) = Cliente
                            End If
                        End If

                        ' The header totals are taken from TotDoc and TotIva, not from the lines.
                        ' NetTotal is also passed to the line step.
                        .DocumentTotals = TotaisDoc(Rdr)
                        Dim LinhasOK As Boolean = False
                        ' Sales are written as credit amounts and credit notes as debit amounts,
                        ' the credit notes with their lines' References.
                        If Not PreencherLinhasWorking(.Line, IdDoc, Not bNC, CDate("" & Rdr.GetValue(Rdr.GetOrdinal("DataEntrega"))), .DocumentTotals.NetTotal, LinhasOK, 0, bNC) Then
                            Rdr.Close()
                            Return False
                        End If
                        ' Annulled documents are still written and counted in NumberOfEntries, but
                        ' their net totals are left out of both sums.
                        If Estado <> 2 Then
                            If bNC Then
                                VlrDebito += .DocumentTotals.NetTotal
                            Else
                                VlrCredito += .DocumentTotals.NetTotal
                            End If
                        End If
                    End With
                    ' Docs.Invoice is passed ByRef and may already hold entries, so documents are
                    ' appended after them.
                    If Docs.Invoice Is Nothing Then
                        ReDim Docs.Invoice(0)
                    Else
                        ReDim Preserve Docs.Invoice(Docs.Invoice.Length)
                    End If
                    Docs.Invoice(Docs.Invoice.Length - 1) = Doc
                    Exportados.Add(IdDoc)
                    ' NumDoc counts only the documents read in this call, including annulled ones.
                    NumDoc += 1
                End While
                Rdr.Close()
            Next
            ' After an interruption, the function returns without setting the totals or marking
            ' anything as exported.
            If bInterrompe Then Return False

            ' These values replace any totals already in Docs and cover only the documents read
            ' here.
            Docs.NumberOfEntries = CStr(NumDoc)
            Docs.TotalDebit = VlrDebito
            Docs.TotalCredit = VlrCredito

            ' The exported documents, and in partial mode their customers, are marked. The leading
            ' -1 keeps the IN list valid when nothing was exported.
            Dim oDb As New ComandoSQL(m_Conn, TempoComando())
            ' For example, Exportados {7, 9} gives "IN ( -1, 7, 9 )". An empty list gives "IN ( -1
            ' )", which matches no document.
            oDb.Execute("UPDATE Documento SET ExpDocSAFT = 1 WHERE IdDocumento IN ( -1" & String.Concat(Exportados.Select(Function(n) ", " & n)) & " )")
            ' The customer marks are written only in partial mode and only when the document
            ' update succeeded. A duplicate id in Marcados just repeats a value in the IN list.
            If Not oDb.Falhou And bParcial Then
                oDb.Execute("UPDATE Cliente SET SaftExp = 1 WHERE IdEntidade IN ( -1" & String.Concat(Marcados.Select(Function(n) ", " & n)) & " )")
            End If
            If oDb.Falhou Then
                MsgBox("Erro SQL em Documentos(" & sourceKey & "):" & oDb.Mensagem)
                Return False
            End If
            ' The bar is filled and its label cleared only on success. The error returns leave
            ' both as they were.
            BarraV.Value = BarraV.Maximum
            ClearValor(lblBarraV)
        Catch ex As SqlException
            ' sourceKey names the last document that was read, or is empty when the error came
            ' before the first one.
            MsgBox("Erro SQL em Documentos(" & sourceKey & "):" & ex.Message)
            Return False
        Catch ex As Exception
            MsgBox("Erro em Documentos(" & sourceKey & "):" & ex.Message)
            Return False
        Finally
            If Rdr IsNot Nothing Then Rdr.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The transport guides (SAFT code 12, GT) and delivery notes (13, GR) of the period, to a
    ''' customer (DestTipoDoc 1) or from a supplier (DestTipoDoc 2, added to Forn from Fornecedor).
    ''' </summary>
    Private Function PreencherDocTransporte(ByRef Item() As Customer, ByRef Forn() As Supplier, ByRef Docs As SourceDocumentsMovementOfGoods) As Boolean
        Dim Rdr As SqlDataReader = Nothing
        Dim Doc As SourceDocumentsMovementOfGoodsStockMovement
        Dim Fornecedores As New List(Of Integer)
        Dim sourceKey As String = ""
        Dim NumLinhas As Integer = 0
        Dim Quantidade As Decimal = 0
        AddInfo("Passar Guias")
        Try
            ' A single query covers both the guides and the delivery notes. Ordering by type and
            ' then number lists all of one type before the next. It has no DestTipoDoc filter,
            ' because the direction is decided for each row.
            Rdr = AbrirLeitor(m_Conn, "SELECT D.IdDocumento, D.IdEntidade, D.NumDocumento AS Numero, D.SAFT_TxtNo AS InvoiceNo, " &
                " T.CodTipoDoc AS Serie, T.SerieTipoDoc AS NewSerie, T.SAFTTipoDoc AS SAFT, T.DestTipoDoc, " &
                " D.TotDoc, D.TotIva, D.Facturado, D.InsertDate as RegistoSys, " &
                " CONVERT(DateTime,D.DataEmiDocumento,120) as DataEmissao, " &
                " CONVERT(DateTime,D.DataCarga,120) as DtCarga, CONVERT(DateTime,D.DataDescarga,120) as DtDescarga, " &
                " ISNULL(D.LocalCarga,'') AS LocalCarga, ISNULL(D.LocalDescarga,'') AS LocalDescarga, " &
                " D.SAFT_Assinatura AS Assinatura, D.SAFT_VersaoRSA AS HashControl, D.ControloUser AS UserID, " &
                " ISNULL(D.ATCUD,'') AS CodeATCUD " &
                " FROM Documento AS D (NOLOCK) INNER JOIN TipoDocumento AS T (NOLOCK) ON D.IdTipoDoc = T.IdTipoDoc " &
                " WHERE T.SAFTTipoDoc IN ( 12, 13 ) AND D.DataEmiDocumento >= @P0 AND D.DataEmiDocumento <= @P1 " &
                " ORDER BY T.IdTipoDoc, D.NumDocumento ", sDataInf, sDataSup)
            ' As in LerFacturas, bInterrompe ends the loop, and the check after the loop returns
            ' False.
            While Rdr.Read() And Not bInterrompe
                Application.DoEvents()
                Dim IdDoc As Integer = Rdr.GetValue(Rdr.GetOrdinal("IdDocumento"))
                Dim IdEntidade As Integer = Rdr.GetValue(Rdr.GetOrdinal("IdEntidade"))
                Dim Estado As Integer = "" & Rdr.GetValue(Rdr.GetOrdinal("Facturado"))
                ' SAFT code 12 gives GT; every other row of this query, which can only be code 13,
                ' gives GR.
                Dim Sigla As String = IIf(CInt(Rdr.GetValue(Rdr.GetOrdinal("SAFT"))) = 12, "GT", "GR")
                Doc = New SourceDocumentsMovementOfGoodsStockMovement
                With Doc
                    .DocumentNumber = NumeroDocSAFT(Rdr, Sigla)
                    sourceKey = .DocumentNumber
                    ' An open guide cancels the whole step, in the same way as an open invoice.
                    If Estado = 0 Then
                        MsgBox("O Documento " & .DocumentNumber & " está em aberto!" & vbCrLf & "Processo cancelado.")
                        Rdr.Close()
                        Return False
                    End If
                    .ATCUD = "" & Rdr.GetValue(Rdr.GetOrdinal("CodeATCUD"))
                    If .ATCUD.Length = 0 Then .ATCUD = "0"
                    .SourceID = "" & Rdr.GetValue(Rdr.GetOrdinal("UserID"))
                    .SystemEntryDate = CDate("" & Rdr.GetValue(Rdr.GetOrdinal("RegistoSys")))
                    .MovementDate = CDate("" & Rdr.GetValue(Rdr.GetOrdinal("DataEmissao")))
                    .Period = CStr(.MovementDate.Month)
                    .MovementType = Sigla
                    .Hash = ("" & Rdr.GetValue(Rdr.GetOrdinal("Assinatura"))).Trim
                    If .Hash.Length = 0 Then
                        .Hash = "0"
                    Else
                        .HashControl = "" & Rdr.GetValue(Rdr.GetOrdinal("HashControl"))
                    End If
                    .DocumentStatus = New SourceDocumentsMovementOfGoodsStockMovementDocumentStatus
                    .DocumentStatus.MovementStatus = IIf(Estado = 2, "A", "N")
                    .DocumentStatus.MovementStatusDate = .SystemEntryDate
                    .DocumentStatus.SourceID = .SourceID
                    .DocumentStatus.SourceBilling = SAFTPTSourceBilling.P

                    ' DestTipoDoc 2 makes the guide point to a supplier. Every other value makes
                    ' it point to a customer by the same IdEntidade.
                    If CInt(Rdr.GetValue(Rdr.GetOrdinal("DestTipoDoc"))) = 2 Then
                        .ItemElementName = ItemChoiceType3.SupplierID
                        ' Fornecedores lists the suppliers added during this call, so each
                        ' supplier record is appended to Forn once, however many guides use it.
                        If Not Fornecedores.Contains(IdEntidade) Then
                            If Not AdicionarFornecedor(Forn, IdEntidade) Then
                                Rdr.Close()
                                Return False
                            End If
                            Fornecedores.Add(IdEntidade)
                        End If
                    Else
                        .ItemElementName = ItemChoiceType3.CustomerID
                    End If
                    ' The entity id is written as text in whichever element ItemElementName
                    ' selects.
                    .Item = IdEntidade.ToString

                    ' Loading and unloading places; without a loading time the issue date stands.
                    .ShipFrom = New ShippingPointStructure
                    .ShipFrom.Address = MoradaLocal("" & Rdr.GetValue(Rdr.GetOrdinal("LocalCarga")))
                    .ShipTo = New ShippingPointStructure
                    .ShipTo.Address = MoradaLocal("" & Rdr.GetValue(Rdr.GetOrdinal("LocalDescarga")))
                    ' The issue date stays the start time when DataCarga is NULL.
                    .MovementStartTime = .MovementDate
                    ' CDate is applied only after the DBNull check, because converting DBNull
                    ' would throw.
                    If Not IsDBNull(Rdr.GetValue(Rdr.GetOrdinal("DtCarga"))) Then .MovementStartTime = CDate(Rdr.GetValue(Rdr.GetOrdinal("DtCarga")))
                    ' MovementEndTimeSpecified has to be set for the XML serializer to write the
                    ' optional end time. When there is no unloading date, the element is left out.
                    If Not IsDBNull(Rdr.GetValue(Rdr.GetOrdinal("DtDescarga"))) Then
                        .MovementEndTime = CDate(Rdr.GetValue(Rdr.GetOrdinal("DtDescarga")))
                        .MovementEndTimeSpecified = True
                    End If

                    ' The guides share the same header-total rule as the invoices: the tax is
                    ' rounded and the net total is the gross total less that tax.
                    .DocumentTotals = TotaisDoc(Rdr)
                    Dim LinhasOK As Boolean = False
                    ' The movement lines have no tax point date.
                    If Not PreencherLinhasWorking(.Line, IdDoc, True, Nothing, .DocumentTotals.NetTotal, LinhasOK, 0, False) Then
                        Rdr.Close()
                        Return False
                    End If
                    ' Annulled guides count neither lines nor quantities.
                    If Estado <> 2 Then
                        ' Each line of a guide that is not annulled adds 1 to
                        ' NumberOfMovementLines and its Quantity to TotalQuantityIssued.
                        For Each L As SourceDocumentsWorkingDocumentsWorkDocumentLine In .Line
                            NumLinhas += 1 : Quantidade += L.Quantity
                        Next
                    End If
                End With
                ' Docs is created only when the first guide arrives. With no guides in the period,
                ' a Docs that was Nothing stays Nothing and gets no totals.
                If Docs Is Nothing Then Docs = New SourceDocumentsMovementOfGoods
                If Docs.StockMovement Is Nothing Then
                    ReDim Docs.StockMovement(0)
                Else
                    ReDim Preserve Docs.StockMovement(Docs.StockMovement.Length)
                End If
                Docs.StockMovement(Docs.StockMovement.Length - 1) = Doc
            End While
            Rdr.Close()
            If bInterrompe Then Return False
            ' The totals replace any earlier values and count only this call's guides.
            If Docs IsNot Nothing Then
                Docs.NumberOfMovementLines = CStr(NumLinhas)
                Docs.TotalQuantityIssued = Quantidade
            End If
        Catch ex As SqlException
            MsgBox("Erro SQL em Guias(" & sourceKey & "):" & ex.Message)
            Return False
        Catch ex As Exception
            MsgBox("Erro em Guias(" & sourceKey & "):" & ex.Message)
            Return False
        Finally
            If Rdr IsNot Nothing Then Rdr.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The header totals: the tax rounded to 2 places, and the net total the gross total less that tax.
    ''' </summary>
    Private Function TotaisDoc(ByVal Rdr As SqlDataReader) As SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
        Dim T As New SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
        T.GrossTotal = CDec("" & Rdr.GetValue(Rdr.GetOrdinal("TotDoc")))
        ' Math.Round on a Decimal uses banker's rounding. For example, TotDoc 123.00 and TotIva
        ' 23.004 give TaxPayable 23.00 and NetTotal 100.00, while a TotIva of 0.125 rounds to
        ' 0.12.
        T.TaxPayable = Math.Round(CDec("" & Rdr.GetValue(Rdr.GetOrdinal("TotIva"))), 2)
        ' GrossTotal is not rounded, so any extra decimals in TotDoc carry into NetTotal.
        T.NetTotal = T.GrossTotal - T.TaxPayable
        Return T
    End Function

    ''' <summary>
    ''' Builds a loading or unloading address from free text alone. The city and postal code are
    ''' always "Desconhecido" and the country is always PT.
    ''' </summary>
    Private Function MoradaLocal(ByVal sLocal As String) As AddressStructure
        Dim M As New AddressStructure
        ' A blank place becomes "Desconhecido". Any other text is kept, trimmed at both ends.
        M.AddressDetail = IIf(sLocal.Trim.Length = 0, "Desconhecido", sLocal.Trim)
        M.City = "Desconhecido"
        M.PostalCode = "Desconhecido"
        M.Country = "PT"
        Return M
    End Function

    ''' <summary>
    ''' Appends the supplier record IdEntidade of Fornecedor to Forn, with SupplierID = IdEntidade as
    ''' the guides reference it.
    ''' </summary>
    Private Function AdicionarFornecedor(ByRef Forn() As Supplier, ByVal IdEntidade As Integer) As Boolean
        Dim F As New Supplier
        ' The guides reader is still open on m_Conn when this runs from PreencherDocTransporte, so
        ' this lookup uses the separate connection m_ConnProc.
        Dim Rdr As SqlDataReader = AbrirLeitor(m_ConnProc, "SELECT * FROM Fornecedor WHERE IdEntidade = @P0", IdEntidade)
        With F
            .SupplierID = IdEntidade.ToString
            .AccountID = "Desconhecido"
            .CompanyName = "#Não preenchida no Ficheiro#"
            .SupplierTaxID = "999999990"
            .BillingAddress = New SupplierAddressStructure
            .BillingAddress.AddressDetail = "#Não preenchido no Ficheiro#"
            .BillingAddress.City = "Desconhecido"
            .BillingAddress.PostalCode = "Desconhecido"
            .BillingAddress.Country = "PT"
            ' When the supplier row is missing, all the defaults above are kept, including the tax
            ' id 999999990. Within the row, only the fields that are not blank replace the
            ' defaults.
            If Rdr.Read() Then
                .SupplierTaxID = NIFSaft(("" & Rdr.GetValue(Rdr.GetOrdinal("NCTREntidade"))).Replace(" ", ""))
                Dim s As String = "" & Rdr.GetValue(Rdr.GetOrdinal("NomeEntidade"))
                If s.Trim.Length > 0 Then .CompanyName = (s & Space(50)).Substring(0, 50).Trim
                s = "" & Rdr.GetValue(Rdr.GetOrdinal("MoraEntidade"))
                If s.Trim.Length > 0 Then .BillingAddress.AddressDetail = s
                s = "" & Rdr.GetValue(Rdr.GetOrdinal("LocaEntidade"))
                If s.Trim.Length > 0 Then .BillingAddress.City = s
                ' The postal code is always converted as Portuguese, whatever the supplier's
                ' country; the country itself stays PT.
                .BillingAddress.PostalCode = Rotinas.SubSTR(CvPostalCode("" & Rdr.GetValue(Rdr.GetOrdinal("CPostalEntidade")), "PT"), 20)
            End If
            .SelfBillingIndicator = "0"
        End With
        ' The reader is closed on every path that reaches this line. An exception from AbrirLeitor
        ' or from the reads goes to the caller's Catch.
        Rdr.Close()
        ' Forn is passed ByRef and grows by one slot for each supplier added.
        If Forn Is Nothing Then
            ReDim Forn(0)
        Else
            ReDim Preserve Forn(Forn.Length)
        End If
        Forn(Forn.Length - 1) = F
        Return True
    End Function

    ''' <summary>
    ''' Records the month that ends on dDataSup as exported: the month's earlier record is removed
    ''' and the new one written with the server's time.
    ''' </summary>
    Private Function RegistarExportacao(ByVal dDataSup As Date) As Boolean
        Try
            ' ExecuteReader also runs statements that return no rows; closing the reader releases
            ' the connection for the next statement.
            AbrirLeitor(m_Conn, "DELETE FROM SAFTExportacao WHERE AnoExportacao = @P0 AND MesExportacao = @P1",
                        dDataSup.Year, dDataSup.Month).Close()
            ' CONVERT style 120 writes the server time as the 19-character text yyyy-mm-dd
            ' hh:mi:ss. Together with the DELETE, this leaves one row per year and month.
            AbrirLeitor(m_Conn, "INSERT INTO SAFTExportacao ( AnoExportacao, MesExportacao, DtHrExportacao ) " &
                        "VALUES ( @P0, @P1, CONVERT(NVARCHAR(19), GETDATE(), 120) )", dDataSup.Year, dDataSup.Month).Close()
        Catch ex As Exception
            MsgBox("Falha a registar exportação: " & ex.Message, MsgBoxStyle.Critical, "Registo na BD")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The payment codes 1 to 14 follow the standard's mechanisms in its order; any other is OU.
    ''' </summary>
    Private Function TipoPagamento(ByVal TpMeioPagamento As Integer) As PaymentMechanism
        ' The array order gives the code mapping: 1 is CC, 3 is CH and 14 is TR, while code 11
        ' also maps to OU.
        Dim Meios() As PaymentMechanism = {PaymentMechanism.CC, PaymentMechanism.CD, PaymentMechanism.CH, PaymentMechanism.CI,
            PaymentMechanism.CO, PaymentMechanism.CS, PaymentMechanism.DE, PaymentMechanism.LC, PaymentMechanism.MB,
            PaymentMechanism.NU, PaymentMechanism.OU, PaymentMechanism.PR, PaymentMechanism.TB, PaymentMechanism.TR}
        ' Codes are 1-based while the array is 0-based, hence the "- 1". For example, code 3 reads
        ' Meios(2) = CH, and 0 or 15 fall through to OU.
        If TpMeioPagamento >= 1 And TpMeioPagamento <= 14 Then Return Meios(TpMeioPagamento - 1)
        Return PaymentMechanism.OU
    End Function

#End Region

End Class
