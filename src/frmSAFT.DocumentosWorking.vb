' Exports working documents to SAF-T. It reads the document types that have documents, and for
' each type copies the documents in the date range into a timestamped helper table. It then builds
' one WorkDocument per row, with its status, totals and lines, and adds a one-off Customer when
' the document's tax number differs from the customer record's. Once all types are done, it fills
' the entry count and credit and debit totals, flags the exported documents (and, in a partial
' export, the customers) in the database, and drops the helper table. Progress is shown on BarraV
' per type and on BarraN per document.
Imports System.Data.SqlClient
Imports SAFTv302.Cyraren

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

#Region "Exporta Working Documents"

    ''' <summary>
    ''' Replaces Docs with a new object, appends customers to Item (which may come in as Nothing),
    ''' and returns False when any step fails or the run is interrupted. With bParcial set, it also
    ''' flags the matching customers as exported.
    ''' </summary>
    Private Function PreencherDocumentosWorking(ByRef Item() As Customer, ByRef Docs As SourceDocumentsWorkingDocuments, ByVal bParcial As Boolean) As Boolean
        ' Only the Catch blocks set this to False. The early exits for an unknown work type, a
        ' failed line fill or an open document return False directly, and skip the totals, the
        ' flagging and the table drop in the Try body.
        Dim RetVal As Boolean = True
        ' Lists the types marked DestTipoDoc = 1 with SAF-T codes 30 to 34. The inner join and
        ' GROUP BY keep only types with at least one document, so a type is never processed for
        ' nothing.
        Dim Sql As String = "" & _
                "SELECT T.IdTipoDoc as TipoDocID, T.TipoDoc, " & _
                " T.TipoCCDoc, T.SAFTTipoDoc AS SAFT, T.DestTipoDoc " & _
                " FROM TipoDocumento AS T (NOLOCK) " & _
                " INNER JOIN Documento AS R (NOLOCK) ON T.IdTipoDoc = R.IdTipoDoc " & _
                " GROUP BY T.IdTipoDoc, T.TipoDoc, T.TipoCCDoc, T.SAFTTipoDoc, T.DestTipoDoc" & _
                " HAVING T.DestTipoDoc = 1 AND T.SAFTTipoDoc IN ( 30, 31, 32, 33, 34) "

        ' A fresh object per reader row. It is appended to Docs.WorkDocument, which grows by one
        ' element per document through ReDim Preserve.
        Dim DocWD As SourceDocumentsWorkingDocumentsWorkDocument = Nothing

        ' Holds each statement in turn: the type list, the drop, SELECT INTO, the document query
        ' and the two UPDATEs.
        Dim TmpSQL As String = ""

        ' Parses m_Connect only to read its connect timeout.
        Dim VSql As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(m_Connect)
        ' The connect timeout, taken as text and converted to Integer, is reused as the command
        ' timeout of every statement here.
        Dim TimeOutSQL As Integer = "" & VSql.Item("Connect Timeout")

        ' Counts every document added, cancelled ones included, and becomes NumberOfEntries.
        Dim NumDoc As Integer = 0
        ' The loop index for the type loop and for both IN lists built afterwards.
        Dim IAux As Integer

        ' Sums TotNET of documents that are neither cancelled nor open when the work type is CC,
        ' and becomes TotalDebit.
        Dim VlrDebito As Decimal = 0
        ' Same sum for every other work type, and becomes TotalCredit. Cancelled documents
        ' (Facturado = 2) add to neither total.
        Dim VlrCredito As Decimal = 0
        ' The document id links the lines, the one-off customer id and the exported list.
        Dim IdDoc As Integer = 0
        ' 2 marks the document cancelled (status A), and 0 stops the whole export with a message.
        ' Any other value gives status N and adds to the totals.
        Dim Facturado As Integer = 0
        ' Taken from DataEntrega, which the query sets to DataDisp1Documento when it is not blank
        ' and to the emission date otherwise. It is passed to the line fill.
        Dim DataDocumento As Date
        ' The SAFT code of the document type. It chooses WorkType and Sigla, and 30 is passed as a
        ' flag to the line fill.
        Dim TipoDoc As Integer
        ' Document-level tax number, with spaces removed by the query. An empty value, or one
        ' containing CONS, _____, CF or CS after its first character (the test is > 0, so a match
        ' at index 0 does not count), is replaced by 999999990.
        Dim NIFd As String = ""
        ' Customer-record tax number, cleaned the same way. When it equals NIFd, the document
        ' points at the customer's own id; otherwise a per-document customer is created.
        Dim NIFe As String = ""
        ' The one-off customer built when NIFd and NIFe differ. Its id is entity plus document,
        ' for example entity 15 and document 2031 give 15_2031, so each such document gets its own
        ' entry in Item.
        Dim Cliente As Customer = Nothing
        ' CustomerID of the document. In a partial export, entities used directly are collected
        ' for flagging, with duplicates possible and harmless in the IN list.
        Dim IdEntidade As Integer = 0
        ' True unless the work type is CC. It decides credit versus debit and is passed to the
        ' line fill.
        Dim ClienteSaft As Boolean
        ' Total minus rounded tax. It is passed to the line fill as the net amount its lines are
        ' checked against.
        Dim VlrLiquido As Decimal = 0
        ' TotIva rounded to two decimals. It is used for TaxPayable and in the net figures.
        Dim VlrImposto As Decimal = 0
        ' TotDoc as stored, used for GrossTotal without rounding.
        Dim VlrTotal As Decimal = 0
        ' The type ids from the first query, which drive the outer loop. BarraV gets two extra
        ' steps, one for flagging documents and one for flagging customers.
        Dim VctDocs As List(Of Integer) = New List(Of Integer)
        ' Ids of documents appended to Docs. They become the IN list, seeded with -1 so an empty
        ' list still gives valid SQL: ids 5 and 9 give IN ( -1, 5, 9 ).
        Dim VctExportados As List(Of Integer) = New List(Of Integer)
        ' Filled through CInt, so a value is limited to the Integer range before it widens to
        ' Long.
        Dim IdTipoDoc As Long = 0
        ' Set by the line fill. False only writes an <ERRO> block to the info log, and the
        ' document is still exported.
        Dim LinhasOK As Boolean = False
        ' Chosen by emission date: up to 30 Jun 2008 gives 21, up to 30 Jun 2010 gives 20, up to
        ' 31 Dec 2010 gives 21, and later gives 23. For example, a document of 1 Mar 2009 gets 20.
        Dim TaxaIva As Decimal = 0

        ' Each reader is closed before the next command runs on the connection, including on the
        ' early-return paths.
        Dim myRDR As SqlDataReader = Nothing
        ' sCMD and uCMD both come from the shared m_Conn. sCMD runs the reads, the SELECT INTO and
        ' the drops, and uCMD runs the UPDATEs.
        Dim sCMD As SqlCommand = m_Conn.CreateCommand
        Dim uCMD As SqlCommand = m_Conn.CreateCommand

        ' The last document number built. The error messages name the document being processed,
        ' and it stays empty when a failure comes before the first document.
        Dim sourceKey As String = ""
        ' The type's prefix for rebuilt document numbers and for nothing else.
        Dim Sigla As String = ""
        ' NewSerie when it is not blank, otherwise CodTipoDoc. For example, prefix OR, series A
        ' and number 12 give OR A/12.
        Dim Serie As String = ""
        ' The stored SAF-T number. It is used as DocumentNumber only when the number
        ' NumeroDocumento reads from it equals NumDocumento; otherwise the number is rebuilt.
        Dim TxtNumero As String = ""
        ' Assigned through a string, so a non-numeric NumDocumento raises an error caught by the
        ' outer handlers.
        Dim Numero As Integer = 0
        ' True when DocumentoSAFT has a row of nonzero type. Such documents get SourceBilling M
        ' and a reference appended to HashControl; the rest get P.
        Dim EstadoSaft As Boolean = False
        ' From the helper table: DESCST of the newest INFOBASE row (highest IDST) with LOCALST 1
        ' and ESTADOST 2, or empty. For a cancelled document it becomes Reason, cut to at most 50
        ' characters by padding with 50 spaces before Substring, so short text never fails.
        Dim NotasEstado As String = ""
        ' Built as DF_Sigla plus state letter, space, DF_Serie, slash and DF_Numero. For example
        ' FT, M, A and 7 give FTM A/7, so a HashControl of 1 becomes 1-FTM A/7.
        Dim RefDocSaft As String = ""
        ' Not reset between documents, so a DF_Tipo outside 0 to 3 keeps the previous document's
        ' letter.
        Dim LetraEstado As String = ""
        ' DF_Tipo: 1 adds M, 2 adds D, and 3 adds ? to the reference prefix.
        Dim DocEstado As Integer = 0
        ' Filled only when bParcial is set, and read only in that case.
        Dim ClientesExportados As New List(Of Integer)
        ' An empty ATCUD column is exported as 0.
        Dim ATCUD As String
        ' Rows inserted by SELECT INTO, used as BarraN's maximum. The document query inner-joins
        ' Cliente, so the counts can differ; the Try around BarraN.Value absorbs the out-of-range
        ' error when more rows are read.
        Dim InfoRecCount As Integer = 0
        ' The name is the prefix plus the current time to the second, for example
        ' Z_TAB_SAFT_20240105143012. Each type first drops the previous type's table, which also
        ' clears the name when two types are handled within the same second (SELECT INTO fails if
        ' the table already exists); the last table is dropped on the way out, however the
        ' function ends. The drop's error is ignored when there is no table.
        Dim NomeTabelaTmp As String = ""

        ' A failed SELECT INTO only shows a message, and the following query on the missing table
        ' then fails into the SqlException handler. When bInterrompe is set, each remaining type's
        ' reading loop ends at once and the function then leaves before the totals and flagging.
        ' It returns False, because the Return RetVal at the end is not reached.
        Try
100:        TmpSQL = Sql
102:        sCMD.CommandText = TmpSQL
104:        sCMD.CommandTimeout = TimeOutSQL
106:        sCMD.CommandType = CommandType.Text
108:        myRDR = sCMD.ExecuteReader
110:        While myRDR.Read
112:            IdTipoDoc = CInt("" & myRDR.GetValue(myRDR.GetOrdinal("TipoDocID")))
114:            VctDocs.Add(IdTipoDoc)
116:        End While
118:        myRDR.Close()

120:        With BarraV
122:            .Value = 0
124:            .Maximum = VctDocs.Count
126:            .Maximum += 2
128:        End With

130:        Docs = New SourceDocumentsWorkingDocuments()
            ' <WorkDocument>
132:        NumDoc = 0
134:        For IAux = 0 To VctDocs.Count - 1
136:            AddInfo("Passar (WD) TipoDocID = " & VctDocs(IAux).ToString)
138:            lblOperacao.Text = "Passar (WD) TipoDocID = "
140:            With BarraV
142:                .Value = .Value + 1
144:                MostraValor(lblBarraV)
146:            End With
150:            Try
152:                TmpSQL = "DROP TABLE " & NomeTabelaTmp
154:                sCMD.CommandText = TmpSQL
156:                sCMD.CommandTimeout = TimeOutSQL
158:                sCMD.CommandType = CommandType.Text
160:                sCMD.ExecuteNonQuery()
162:            Catch ex As Exception
                    ' Não existe …
164:            End Try
148:            NomeTabelaTmp = "Z_TAB_SAFT_" & Now().ToString("yyyyMMddHHmmss")
166:            TmpSQL = "SELECT IdDocumento AS IdDoc, " & _
                " ISNULL((SELECT TOP 1 DESCST " & _
                "  FROM INFOBASE As I" & _
                "  WHERE LOCALST = 1 And ESTADOST = 2 " & _
                " And I.IDREFST = D.IDDOCUMENTO ORDER BY IDST DESC) " & _
                " ,'') AS NotasEstado, " & _
                " CONVERT( DATETIME, " & _
                " ISNULL( " & _
                " (SELECT TOP 1 DATAST + ' ' + HORAST " & _
                " FROM INFOBASE AS I " & _
                " WHERE LOCALST = 1 AND ESTADOST = 2 " & _
                " AND I.IDREFST = D.IDDOCUMENTO ORDER BY IDST DESC) " & _
                " ,'1900-01-01 00:00') , 120) AS DataEstado" & _
                " INTO " & NomeTabelaTmp & _
                " FROM TipoDocumento AS T " & _
                " INNER JOIN Documento AS D ON T.IdTipoDoc = D.IdTipoDoc" & _
                " WHERE T.IdTipoDoc =" & VctDocs(IAux).ToString & _
                " AND D.DataEmiDocumento >= '" & dDataInf.ToString("yyyy-MM-dd") & "'" & _
                " AND D.DataEmiDocumento <= '" & dDataSup.ToString("yyyy-MM-dd") & "'"

170:            Try
172:                sCMD.CommandText = TmpSQL
174:                sCMD.CommandTimeout = TimeOutSQL
176:                sCMD.CommandType = CommandType.Text
178:                InfoRecCount = sCMD.ExecuteNonQuery()
180:            Catch ex As Exception
182:                MsgBox(ex.Message, MsgBoxStyle.Critical, "Controlo de exportação de ficheiro")
184:            End Try
186:            TmpSQL = "SELECT T.TipoDoc, T.TipoCCDoc, T.SAFTTipoDoc AS SAFT, T.CodTipoDoc AS Serie, " & _
                " T.SerieTipoDoc As NewSerie, T.UseSaftDoc, " & _
                " D.IdDocumento, D.IdEntidade, D.TxtNumDocumento, D.NumDocumento as Numero, " & _
                " CASE WHEN ISNULL(P.IdPais,-1) = -1 THEN 'PT' ELSE " & _
                " CASE WHEN LEN(ISNULL(P.ISOPais,'')) = 0 THEN P.CodPais " & _
                " ELSE P.ISOPais END END AS Country, " & _
                " D.TotDoc, D.TotIva, D.TotDoc - D.TotIva AS TotNET, " & _
                " CONVERT(DateTime,D.DataEmiDocumento,120) as DataEmissao, " & _
                " CONVERT(DateTime, CASE WHEN LEN(RTRIM(D.DataDisp1Documento)) > 0 " & _
                " THEN D.DataDisp1Documento ELSE D.DataEmiDocumento END, 120) As DataEntrega, " & _
                " InsertDate as RegistoSys, " & _
                " CONVERT(DateTime,D.DataCarga,120) as DtCarga, " & _
                " CONVERT(DateTime,D.DataDescarga,120) as DtDescarga, " & _
                " D.LocalCarga, D.LocalDescarga, D.Facturado, " & _
                "  D.NomeCliente, D.MoradaCliente, D.LocalidadeCliente, D.CPostalCliente, " & _
                " REPLACE(D.NContribuinteCliente,' ','') AS NIFD, REPLACE(E.NCTREntidade,' ','') As NIFE, " & _
                " D.SAFT_Assinatura AS Assinatura, D.SAFT_VersaoRSA AS HashControl, D.SAFT_TxtNo AS InvoiceNo, " & _
                " D.ControloUser AS UserID, " & _
                " G. NotasEstado, G.DataEstado, " & _
                " ISNULL(DF.IdDoc,-1) As DF_ID, ISNULL(DF.TpDoc,0) As DF_Tipo, " & _
                " ISNULL(DF.SerieDoc,'') AS DF_Serie, ISNULL(DF.SiglaDoc,'') AS DF_Sigla, " & _
                " ISNULL(DF.NumDoc,'') AS DF_Numero, ISNULL(D.ATCUD,'') AS CodeATCUD " & _
                " FROM " & NomeTabelaTmp & " AS G " & _
                " INNER JOIN Documento AS D (NOLOCK) ON G.IdDoc = D.IdDocumento " & _
                " INNER JOIN TipoDocumento AS T (NOLOCK) ON D.IdTipoDoc = T.IdTipoDoc " & _
                " INNER JOIN Cliente AS E (NOLOCK) ON D.IdEntidade = E.IdEntidade " & _
                " LEFT JOIN Paises AS P (NOLOCK) ON E.IdPais = P.IdPais " & _
                " LEFT JOIN DocumentoSAFT AS DF (NOLOCK) ON D.IdDocumento = DF.IdDoc " & _
                " WHERE D.DataEmiDocumento >= '" & CDate(dDataInf).ToString("yyyy-MM-dd") & "'" & " AND D.DataEmiDocumento <= '" & CDate(dDataSup).ToString("yyyy-MM-dd") & "'"

188:            sCMD.CommandText = TmpSQL
190:            sCMD.CommandTimeout = TimeOutSQL
192:            sCMD.CommandType = CommandType.Text
194:            myRDR = sCMD.ExecuteReader
196:            With BarraN
198:                .Value = 0
200:                .Maximum = InfoRecCount
202:            End With
204:            While myRDR.Read And Not bInterrompe
206:                Try
208:                    BarraN.Value += 1
210:                    MostraValor(lblBarraN)
212:                    Application.DoEvents()
214:                Catch ex As Exception
                    End Try
216:                NumDoc = NumDoc + 1
218:                DocWD = New SourceDocumentsWorkingDocumentsWorkDocument
220:                With DocWD
222:                    IdDoc = "" & myRDR.GetValue(myRDR.GetOrdinal("IdDocumento"))
228:                    TipoDoc = "" & myRDR.GetValue(myRDR.GetOrdinal("SAFT"))
240:                    NIFd = "" & myRDR.GetValue(myRDR.GetOrdinal("NIFD"))
242:                    If NIFd.Trim.Length = 0 Or NIFd.ToUpper.IndexOf("CONS") > 0 Or NIFd.ToUpper.IndexOf("_____") > 0 Or NIFd.ToUpper.IndexOf("CF") > 0 Or NIFd.ToUpper.IndexOf("CS") > 0 Then
244:                        NIFd = "999999990"
246:                    End If
248:                    NIFe = "" & myRDR.GetValue(myRDR.GetOrdinal("NIFE"))
250:                    If NIFe.Trim.Length = 0 Or NIFe.ToUpper.IndexOf("CONS") > 0 Or NIFe.ToUpper.IndexOf("_____") > 0 Or NIFe.ToUpper.IndexOf("CF") > 0 Or NIFe.ToUpper.IndexOf("CS") > 0 Then
252:                        NIFe = "999999990"
254:                    End If
256:                    IdEntidade = "" & myRDR.GetValue(myRDR.GetOrdinal("IdEntidade"))
258:                    If NIFd = NIFe Then
260:                        .CustomerID = IdEntidade.ToString
261:                        If bParcial Then ClientesExportados.Add(IdEntidade)
262:                    Else
264:                        .CustomerID = IdEntidade.ToString & "_" & IdDoc.ToString
266:                        Cliente = New Customer
268:                        With Cliente
270:                            .CustomerID = IdEntidade.ToString & "_" & IdDoc.ToString
272:                            .AccountID = "Desconhecido"
274:                            .CompanyName = "" & myRDR.GetValue(myRDR.GetOrdinal("NomeCliente"))
276:                            .CustomerTaxID = NIFd
278:                            .BillingAddress = New AddressStructure
280:                            With .BillingAddress
282:                                .City = "" & myRDR.GetValue(myRDR.GetOrdinal("LocalidadeCliente"))
284:                                .AddressDetail = "" & myRDR.GetValue(myRDR.GetOrdinal("MoradaCliente"))
286:                                .PostalCode = "" & myRDR.GetValue(myRDR.GetOrdinal("CPostalCliente"))
288:                                .Country = "" & myRDR.GetValue(myRDR.GetOrdinal("Country"))
290:                                If .Country.Length = 0 Then .Country = "PT"
296:                                .PostalCode = Rotinas.SubSTR(Rotinas.CvPostalCode(.PostalCode, .Country), 20)
298:                            End With
300:                            If .CompanyName.Trim.Length = 0 Then .CompanyName = "#Não preenchida no Ficheiro#"
310:                            .CompanyName = (.CompanyName & Space(50)).Substring(0, 50).Trim
312:                            If .BillingAddress.AddressDetail.Trim.Length = 0 Then .BillingAddress.AddressDetail = "#Não preenchido no Ficheiro#"
314:                            If .BillingAddress.City.Trim.Length = 0 Then .BillingAddress.City = "Desconhecido"
316:                            .SelfBillingIndicator = "0"
318:                        End With
320:                        If Item Is Nothing Then
322:                            ReDim Item(0)
324:                        Else
326:                            ReDim Preserve Item(Item.Length)
328:                        End If
330:                        Item(Item.Length - 1) = Cliente
332:                    End If
334:                    .SourceID = "" & myRDR.GetValue(myRDR.GetOrdinal("UserID"))
336:                    .WorkType = GetWorkDocumentTypeDocSAFT(TipoDoc)
338:                    If .WorkType = -1 Then
340:                        myRDR.Close()
342:                        Return False
344:                    End If
350:                    If .WorkType <> WorkType.CC Then
352:                        ClienteSaft = True
360:                    Else
369:                        ClienteSaft = False
372:                    End If
374:                    Sigla = GetSiglaWorkingDocSAFT(TipoDoc)
394:                    Serie = "" & myRDR.GetValue(myRDR.GetOrdinal("NewSerie"))
396:                    If Serie.Trim.Length = 0 Then Serie = "" & myRDR.GetValue(myRDR.GetOrdinal("Serie"))
398:                    TxtNumero = "" & myRDR.GetValue(myRDR.GetOrdinal("InvoiceNo"))
400:                    If TxtNumero.Trim.Length = 0 Then
402:                        .DocumentNumber = Sigla & " " & Serie & "/" & "" & myRDR.GetValue(myRDR.GetOrdinal("Numero"))
404:                    Else
406:                        Dim NumeroTxt As Integer = NumeroDocumento(TxtNumero)
408:                        Numero = "" & myRDR.GetValue(myRDR.GetOrdinal("Numero"))
410:                        If NumeroTxt = Numero Then
412:                            .DocumentNumber = TxtNumero
414:                        Else
416:                            .DocumentNumber = Sigla & " " & Serie & "/" & "" & myRDR.GetValue(myRDR.GetOrdinal("Numero"))
418:                        End If
420:                    End If
422:                    ATCUD = "" & myRDR.GetValue(myRDR.GetOrdinal("CodeATCUD"))
424:                    If ATCUD.Length = 0 Then ATCUD = "0"
426:                    .ATCUD = ATCUD

428:                    sourceKey = .DocumentNumber

430:                    .Period = CStr(CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEmissao"))).Month)
432:                    .WorkDate = CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEmissao")))
440:                    DataDocumento = CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEntrega")))
442:                    .SystemEntryDate = CDate("" & myRDR.GetValue(myRDR.GetOrdinal("RegistoSys")))
444:                    If ("" & myRDR.GetValue(myRDR.GetOrdinal("Assinatura"))).Trim.Length = 0 Then
446:                        .Hash = "0"
448:                    Else
450:                        .Hash = "" & myRDR.GetValue(myRDR.GetOrdinal("Assinatura"))
452:                        .HashControl = "" & myRDR.GetValue(myRDR.GetOrdinal("HashControl"))
454:                    End If
                        ' tipo de IVA em vigor
456:                    If CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEmissao"))) <= DateSerial(2008, 6, 30) Then
                            ' á taxa de 21%
458:                        TaxaIva = 21
460:                    ElseIf CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEmissao"))) <= DateSerial(2010, 6, 30) Then
                            ' á taxa de 20%
462:                        TaxaIva = 20
464:                    ElseIf CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEmissao"))) <= DateSerial(2010, 12, 31) Then
                            ' á taxa de 21%
466:                        TaxaIva = 21
468:                    Else
                            ' á taxa de 23%
470:                        TaxaIva = 23
472:                    End If
474:                    VlrImposto = Math.Round(CDec("" & myRDR.GetValue(myRDR.GetOrdinal("TotIva"))), 2)
476:                    VlrTotal = CDec("" & myRDR.GetValue(myRDR.GetOrdinal("TotDoc")))
478:                    VlrLiquido = VlrTotal - VlrImposto
480:                    If PreencherLinhasWorking(.Line, IdDoc, ClienteSaft, DataDocumento, VlrLiquido, LinhasOK, TaxaIva, TipoDoc = 30) = False Then
482:                        myRDR.Close()
484:                        Return False
486:                    End If
514:                    If LinhasOK = False Then
518:                        AddInfo("<ERRO>")
520:                        AddInfo("    Documento  :" & .DocumentNumber)
522:                        AddInfo("    Mercadoria :" & (VlrTotal - VlrImposto).ToString("#,##0.000") & "<>" & VlrLiquido.ToString("#,##0.000"))
530:                        AddInfo("</ERRO>")
536:                    End If
538:                    .DocumentTotals = New SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
540:                    With .DocumentTotals
542:                        .TaxPayable = VlrImposto
544:                        .NetTotal = VlrTotal - VlrImposto
546:                        .GrossTotal = VlrTotal
548:                    End With

549:                    DocEstado = "" & myRDR.GetValue(myRDR.GetOrdinal("DF_Tipo"))
                        ' adição de letra a indicar estado
550:                    Select Case DocEstado
                            ' DF_Tipo is 0 when the document has no DocumentoSAFT row, through the
                            ' ISNULL in the query.
                            Case 0  'Novo
552:                            LetraEstado = ""
554:                        Case 1  'Mensal
556:                            LetraEstado = "M"
558:                        Case 2  'Diário
560:                            LetraEstado = "D"
562:                        Case 3  'Desconhecido
564:                            LetraEstado = "?"
566:                    End Select
                        ' adição de documento com código de estado exportado
568:                    EstadoSaft = DocEstado <> 0

570:                    NotasEstado = Trim("" & myRDR.GetString(myRDR.GetOrdinal("NotasEstado")))
572:                    Facturado = "" & myRDR.GetValue(myRDR.GetOrdinal("Facturado"))
574:                    .DocumentStatus = New SourceDocumentsWorkingDocumentsWorkDocumentDocumentStatus
576:                    .DocumentStatus.WorkStatusDate = .SystemEntryDate
578:                    If Facturado = 2 Then
580:                        .DocumentStatus.WorkStatus = WorkStatus.A
582:                        If NotasEstado.Length > 0 Then
584:                            .DocumentStatus.Reason = (NotasEstado & Space(50)).Substring(0, 50).Trim
586:                            .DocumentStatus.WorkStatusDate = CDate("" & myRDR.GetValue(myRDR.GetOrdinal("DataEstado")))
588:                        End If
608:                    Else
612:                        If Facturado = 0 Then
614:                            MsgBox("O Documento " & .DocumentNumber & " está em aberto!" & vbCrLf & "Processo cancelado.")
616:                            myRDR.Close()
620:                            Return False
622:                        End If
626:                        .DocumentStatus.WorkStatus = WorkStatus.N
628:                        If ClienteSaft Then
630:                            VlrCredito = VlrCredito + CDec("" & myRDR.GetValue(myRDR.GetOrdinal("TotNet")))
634:                        Else
636:                            VlrDebito = VlrDebito + CDec("" & myRDR.GetValue(myRDR.GetOrdinal("TotNet")))
640:                        End If
642:                    End If
644:                    .DocumentStatus.SourceID = .SourceID
650:                    If EstadoSaft = False Then
                            ' Elemento Textual - Facturação Manual, Automática ou Desconhecida
652:                        .DocumentStatus.SourceBilling = SAFTPTSourceBilling.P
656:                    Else
662:                        .DocumentStatus.SourceBilling = SAFTPTSourceBilling.M
664:                        RefDocSaft = CStr(myRDR.GetValue(myRDR.GetOrdinal("DF_Sigla"))) & LetraEstado
668:                        RefDocSaft = RefDocSaft & " " & CStr(myRDR.GetValue(myRDR.GetOrdinal("DF_Serie")))
670:                        RefDocSaft = RefDocSaft & "/" & CStr(myRDR.GetValue(myRDR.GetOrdinal("DF_Numero")))
676:                        .HashControl += "-" & RefDocSaft
680:                    End If  ' EstadoSaft = False
682:                End With    ' With DocWD
694:                If Docs.WorkDocument Is Nothing Then
696:                    ReDim Docs.WorkDocument(0)
702:                Else
704:                    ReDim Preserve Docs.WorkDocument(Docs.WorkDocument.Length)
706:                End If
708:                Docs.WorkDocument(Docs.WorkDocument.Length - 1) = DocWD
710:                VctExportados.Add(IdDoc)
744:            End While
746:            myRDR.Close()
748:        Next    ' For IAux = 0
750:        ' </WorkDocument>

752:        BarraN.Value = BarraN.Maximum
754:        ClearValor(lblBarraN)
772:        If bInterrompe Then
774:            Exit Function
776:        End If
778:        With Docs
780:            .NumberOfEntries = CStr(NumDoc)
782:            .TotalCredit = VlrCredito
784:            .TotalDebit = VlrDebito
786:        End With

788:        lblOperacao.Text = " Marcar (WD) exportados "
790:        lblOperacao.Refresh()
792:        With BarraV
794:            .Value = .Value + 1
796:            MostraValor(lblBarraV)
798:            Application.DoEvents()
800:        End With
802:        TmpSQL = "UPDATE Documento SET ExpDocSAFT = 1 " & _
        " WHERE IdDocumento IN ( -1"
804:        For IAux = 0 To VctExportados.Count - 1
806:            TmpSQL = TmpSQL & ", " & VctExportados(IAux)
810:        Next
812:        TmpSQL = TmpSQL & " )"

814:        uCMD.CommandText = TmpSQL
816:        uCMD.CommandTimeout = TimeOutSQL
818:        uCMD.CommandType = CommandType.Text
820:        uCMD.ExecuteNonQuery()

822:        If bParcial Then
824:            lblOperacao.Text = " Marcar (WD) clientes "
826:            lblOperacao.Refresh()
828:            With BarraV
830:                .Value = .Value + 1
832:                MostraValor(lblBarraV)
834:                Application.DoEvents()
836:            End With
838:            TmpSQL = "UPDATE Cliente SET SaftExp = 1 " & _
            " WHERE IdEntidade IN ( -1"
840:            For IAux = 0 To ClientesExportados.Count - 1
842:                TmpSQL = TmpSQL & ", " & ClientesExportados(IAux)
844:            Next
846:            TmpSQL = TmpSQL & " )"

848:            uCMD.CommandText = TmpSQL
850:            uCMD.CommandTimeout = TimeOutSQL
852:            uCMD.CommandType = CommandType.Text
854:            uCMD.ExecuteNonQuery()
856:        End If

858:        BarraV.Value = BarraV.Maximum
860:        ClearValor(lblBarraV)
862:    Catch ex As SqlException
864:        RetVal = False
866:        MsgBox("Erro SQL em Working Document(" & sourceKey & "):" & ex.Message)
872:    Catch ex As DataException
874:        RetVal = False
876:        MsgBox("Erro DATA em Working Document(" & sourceKey & "):" & ex.Message)
882:    Catch ex As Exception
884:        RetVal = False
886:        MsgBox("Erro em Working Document(" & sourceKey & "):" & ex.Message)
    Finally
        ' After an error too, the reader leaves the shared m_Conn free for the drop and later steps.
        If myRDR IsNot Nothing Then myRDR.Close()
756:        Try
758:            TmpSQL = "DROP TABLE " & NomeTabelaTmp
760:            sCMD.CommandText = TmpSQL
762:            sCMD.CommandTimeout = TimeOutSQL
764:            sCMD.CommandType = CommandType.Text
766:            sCMD.ExecuteNonQuery()
768:        Catch ex As Exception
770:        End Try
902:    End Try

        ' retorno da função
904:    Return RetVal
    End Function

#End Region

End Class
