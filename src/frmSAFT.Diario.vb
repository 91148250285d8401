' Builds one SAF-T general-ledger journal from the accounting database for the form's date range,
' turning movement rows into transactions with debit and credit lines. PreencherDiario first
' counts the matching rows to size the progress bar. It then reads them in a fixed order and
' groups consecutive rows into transactions. It also registers each customer or supplier through
' InserirEntContabilidade and appends the finished journal to the caller's GeneralLedgerEntries.
' AddInfo and AddInfoLinha write messages into the Info box, IniciarInfo clears it, and
' LastDayMonth computes month-end dates.
Imports System.Data.SqlClient
Imports System.Math

Imports SAFTv302.Cyraren
Imports System.IO
Imports System.Xml.Serialization


Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    'Datas do File Cabecalho

    Private Function PreencherDiario(ByVal CtbSetts As ClsCtbStettings, ByRef Entrada As GeneralLedgerEntries, ByVal DiarioID As Integer, ByVal DiarioCod As String, ByVal DiarioDesc As String) As Boolean
        ' The result stays True unless the row count fails or an exception is caught below; the
        ' caller can use False to tell that this journal was not added to Entrada.
        PreencherDiario = True

        Dim RecebeEntrada As New GeneralLedgerEntriesJournal

        Dim SqlStr As String = ""

        Dim Timeout As Integer

        'Determinar o timeout da ligação
        Dim CtbSqlConnectionString As New SqlConnectionStringBuilder(Me.m_Connect)
        ' The timeout comes from the connection string's "Connect Timeout" value and is reused as
        ' the command timeout for both the count and the main query.
        Timeout = CInt("" & CtbSqlConnectionString("Connect Timeout"))
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim Command As SqlCommand

        Dim sTransactionID As String = "" 'NumMov

        Dim VDC As Decimal
        Dim VCC As Decimal

        Dim LastIdDiario As Integer = 0
        Dim LastTipoDoc As Integer = 0
        Dim LastIdTrans As Integer = 0
        Dim LastNumMov As String = ""
        Dim IdTrans As Integer = 0
        Dim IdDiario As Integer = 0
        Dim TipoDoc As Integer = 0
        Dim TmpNumMov As String
        Dim DataSistema As Date
        Dim EntEhCliente As Boolean = False
        Dim EntEhFornecedor As Boolean = False
        Dim sUserID As String = ""
        Dim NomeDiario As String = ""
        Dim NomeTipoDoc As String = ""

        Dim TmpEntidade As TypeFichaEntidade = Nothing
        Dim Iden As Integer = 0

        Dim STmp As String
        Dim sDiario As String = ""
        Dim sDiarioTipo As String = ""
        Dim sDiarioTrans As String = ""
        Dim DocTransaction As GeneralLedgerEntriesJournalTransaction
        Dim RecebeEntradaDebito As GeneralLedgerEntriesJournalTransactionLinesDebitLine
        Dim RecebeEntradaCredito As GeneralLedgerEntriesJournalTransactionLinesCreditLine
        Dim cmd As New ComandoSQL(m_ConnLin, Timeout)
        Dim NumLed As Integer = 0

        ' The UPDATE sets NumMov to its own value, so no data changes. It uses the same joins and
        ' filters as the SELECT below, so the number of rows it affects matches the number of rows
        ' the loop will read.
        SqlStr = " UPDATE Movimento SET NumMov = M.NumMov " & _
        " FROM Diario AS D " & _
        " INNER JOIN Movimento AS M ON D.IdDiario = M.IdDiario " & _
        " INNER JOIN TipoDocumento AS T ON M.IdTipoDoc = T.IdTipoDoc " & _
        " INNER JOIN Conta AS C ON M.CodConta = C.CodConta " & _
        " LEFT JOIN DocMovimento AS DC ON M.IdDoc = DC.IdDoc " & _
        " LEFT JOIN Entidade AS ED ON ( DC.NIfEntDoc = ED.NifEnt AND DC.PaisEntDoc = ED.PaisEnt AND LEN(RTRIM(LTRIM(ED.NifEnt))) > 0  ) " & _
        " LEFT JOIN Entidade AS EC ON ( C.NCtrConta = EC.NifEnt AND C.PaisConta = EC.PaisEnt AND LEN(RTRIM(LTRIM(EC.NifEnt))) > 0  ) " & _
        " WHERE D.IdDiario = " & DiarioID.ToString & " AND M.MesMov >= 1 AND " & _
        " M.DataMov >= " & Rotinas.CVTextoSQL(sDataInf) & " AND M.DataMov <= " & Rotinas.CVTextoSQL(sDataSup) & " AND M.CodConta > '11' AND M.CodConta < 'zzz' "

        ' The value returned by Execute is used as the row count and only feeds the progress bar.
        NumLed = cmd.Execute(SqlStr)
        ' On failure the function returns before Entrada is touched, so no journal is appended for
        ' this DiarioID.
        If cmd.Falhou Then
            MsgBox("FALHA AO CONTAR Nº DE MOVIMENTOS:" & cmd.Mensagem)
            PreencherDiario = False
            Exit Function
        End If
        ' Maximum grows by this journal's row count, so several journals filled in turn share one
        ' progress bar.
        BarraV.Maximum += NumLed

        With RecebeEntrada
            .Description = DiarioDesc
            ' An empty or blank journal description is replaced by a placeholder so the field is
            ' never empty.
            If .Description.Trim.Length = 0 Then
                .Description = "#Não preenchido#"
            End If
            .JournalID = DiarioCod

            'Modificado 2011.04.13
            .Transaction = Nothing
            'FIm da modificação

        End With

        Try
            Command = m_ConnLin.CreateCommand

            ' The LEFT JOINs keep rows with no document or no matching entity, and ISNULL supplies
            ' defaults: DocID -1, IdEntConta -1, and the posting date falls back to M.DataMov.
            ' Each CASE takes entity data from the document's entity (ED) when one matched,
            ' otherwise from the account's entity (EC). The ORDER BY places the rows of one
            ' transaction next to each other, which the grouping in the loop relies on.
            SqlStr = " SELECT M.IdMov, D.CodDiario, T.CodTipoDoc, T.DescTipoDoc, " & _
          " M.CodConta, M.NumMov, M.DescMov, M.DebitoMov, M.CreditoMov, M.NCtrMov,  " & _
          " D.IdDiario, T.IdTipoDoc, M.MesMov, M.DataMov, " & _
          " T.SaftTipoDoc, M.InsertDate, M.UserMov, " & _
          " C.SaftConta, C.NCtrConta, C.PaisConta, T.SAFTMovTipoDoc As TipoMoV, T.SAFTTipoDoc As TipoEnt, " & _
          " ISNULL(M.IdDoc,-1) AS DocID, ISNULL(DC.DataEmiDoc,'') AS TransactionDate, " & _
          " ISNULL(DC.DataMov, M.DataMov) AS GLPostingDate, " & _
    " ISNULL(DC.NifEntDoc,'') as DocTaxID, ISNULL(DC.PaisEntDoc,'') AS DocCountry, " & _
            " ISNULL(DC.DescDoc,'') as Description, " & _
            " ISNULL(EC.IdEnt,-1) as IdEntConta, ISNULL(ED.IdEnt,0) as IdEntDoc, " & _
            " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.NifEnt ELSE ED.NifEnt END AS NifEnt, " & _
            " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.PaisEnt ELSE ED.PaisEnt END AS PaisEnt, " & _
            " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.NomeEnt ELSE ED.NomeEnt END AS NomeEnt, " & _
            " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.MoraEnt ELSE ED.MoraEnt END AS MoraEnt, " & _
            " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.LocaEnt ELSE ED.LocaEnt END AS LocaEnt, " & _
             " CASE WHEN ISNULL(ED.IdEnt,-1) = -1 THEN EC.CPostalEnt ELSE ED.CpostalEnt END AS CpostalEnt " & _
          " FROM Diario AS D " & _
          " INNER JOIN Movimento AS M ON D.IdDiario = M.IdDiario " & _
          " INNER JOIN TipoDocumento AS T ON M.IdTipoDoc = T.IdTipoDoc " & _
          " INNER JOIN Conta AS C ON M.CodConta = C.CodConta " & _
          " LEFT JOIN DocMovimento AS DC ON M.IdDoc = DC.IdDoc " & _
            " LEFT JOIN Entidade AS ED ON ( DC.NIfEntDoc = ED.NifEnt AND DC.PaisEntDoc = ED.PaisEnt AND LEN(RTRIM(LTRIM(ED.NifEnt))) > 0  " & _
            " ) " & _
        " LEFT JOIN Entidade AS EC ON ( C.NCtrConta = EC.NifEnt AND C.PaisConta = EC.PaisEnt AND LEN(RTRIM(LTRIM(EC.NifEnt))) > 0 " & _
            " ) " & _
            " WHERE D.IdDiario = " & DiarioID.ToString & " AND M.MesMov >= 1 AND " & _
            " M.DataMov >= " & Rotinas.CVTextoSQL(sDataInf) & " AND M.DataMov <= " & Rotinas.CVTextoSQL(sDataSup) & " AND M.CodConta > '11' AND M.CodConta < 'zzz' " & _
            " ORDER BY M.IdDiario, M.MesMov, M.DataMov, ISNULL(DC.IdDoc,0), M.IdTipoDoc, M.NumMov, C.SaftConta DESC "

            Command.CommandText = SqlStr

            'Modificado 2011.03.31
            Command.CommandTimeout = Timeout
            'Fim da modificação

            Command.CommandType = CommandType.Text
            Reader = Command.ExecuteReader
            ' LastIdDiario and LastTipoDoc start at -1, so the first row read always opens a new
            ' transaction.
            LastNumMov = ""
            LastIdDiario = -1
            LastTipoDoc = -1
            DataSistema = DateSerial(1900, 1, 1)
            DocTransaction = Nothing
            While Reader.Read

                ' Maximum is raised whenever Value would pass it, since a ProgressBar rejects a
                ' Value above Maximum; this covers rows added after the count ran. DoEvents keeps
                ' the form responsive during long reads.
                If BarraV.Maximum < (BarraV.Value + 1) Then
                    BarraV.Maximum += 1
                End If
                BarraV.Value += 1
                MostraValor(Me.lblBarraV)
                Application.DoEvents()

                ' The concatenation with "" gives a string that is then implicitly converted to
                ' Integer; a row without a document gives IdTrans = -1.
                IdTrans = "" & Reader.GetValue(Reader.GetOrdinal("DocID"))
                TipoDoc = "" & Reader.GetValue(Reader.GetOrdinal("IdTipoDoc"))
                IdDiario = "" & Reader.GetValue(Reader.GetOrdinal("IdDiario"))
                TmpNumMov = "" & Reader.GetValue(Reader.GetOrdinal("NumMov"))

                sDiario = "" & Reader.GetValue(Reader.GetOrdinal("CodDiario"))
                sDiarioTipo = "" & Reader.GetValue(Reader.GetOrdinal("CodTipoDoc"))
                sDiarioTrans = TmpNumMov

                ' A change in NumMov, document type, journal or document ID closes the current
                ' transaction and starts another, so each run of rows sharing all four keys
                ' becomes one transaction.
                If LastNumMov <> TmpNumMov Or (LastTipoDoc <> TipoDoc) Or (LastIdDiario <> IdDiario) Or (LastIdTrans <> IdTrans) Then

                    ' The previous transaction is complete and is appended, growing the array by
                    ' one. NumberOfEntries counts transactions, not lines.
                    If Not DocTransaction Is Nothing Then
                        With RecebeEntrada
                            If .Transaction Is Nothing Then
                                ReDim .Transaction(0)
                            Else
                                ReDim Preserve .Transaction(.Transaction.Length)
                            End If
                            .Transaction(.Transaction.Length - 1) = DocTransaction
                        End With
                        With Entrada
                            .NumberOfEntries = .NumberOfEntries + 1
                        End With
                    End If

                    ' TipoEnt 1 marks the transaction as a customer one and 2 as a supplier one;
                    ' any other value links no entity.
                    EntEhCliente = CInt(Reader.GetValue(Reader.GetOrdinal("TipoEnt"))) = 1
                    EntEhFornecedor = CInt(Reader.GetValue(Reader.GetOrdinal("TipoEnt"))) = 2
                    ' Codes are made compact for use in identifiers: hyphens and spaces are
                    ' removed, "." becomes "x" and "/" becomes "z". For example, "V-1.2" becomes
                    ' "V1x2" and "FT/A" becomes "FTzA".
                    NomeTipoDoc = "" & Reader.GetValue(Reader.GetOrdinal("CodTipoDoc"))
                    NomeTipoDoc = NomeTipoDoc.Replace("-", "")
                    NomeTipoDoc = NomeTipoDoc.Replace(".", "x")
                    NomeTipoDoc = NomeTipoDoc.Replace("/", "z")
                    NomeTipoDoc = NomeTipoDoc.Replace(" ", "")
                    NomeDiario = "" & Reader.GetValue(Reader.GetOrdinal("CodDiario"))
                    NomeDiario = NomeDiario.Replace("-", "")
                    NomeDiario = NomeDiario.Replace(".", "x")
                    NomeDiario = NomeDiario.Replace("/", "z")
                    NomeDiario = NomeDiario.Replace(" ", "")

                    ' A document date is used only when its text is exactly 10 characters long;
                    ' otherwise the posting date is used.
                    STmp = "" & Reader.GetValue(Reader.GetOrdinal("TransactionDate"))
                    If STmp.Length <> 10 Then
                        STmp = "" & Reader.GetValue(Reader.GetOrdinal("GLPostingDate"))
                    End If

                    ' The ID is date, space, journal code, space, then document-type code with
                    ' NumMov appended without hyphens. For example, journal "V-1.2", type "FT/A"
                    ' and NumMov "-15" give "<date> V1x2 FTzA15".
                    sTransactionID = STmp & " " & NomeDiario & " " & NomeTipoDoc & ("" & Reader.GetValue(Reader.GetOrdinal("NumMov"))).Replace("-", "")
                    DocTransaction = New GeneralLedgerEntriesJournalTransaction

                    With DocTransaction
                        .TransactionID = sTransactionID
                        ' The description falls back from the document description to the movement
                        ' description, and then to a placeholder.
                        .Description = "" & Reader.GetValue(Reader.GetOrdinal("Description"))
                        If .Description.Trim.Length = 0 Then
                            .Description = "" & Reader.GetValue(Reader.GetOrdinal("DescMov"))
                        End If
                        If .Description.Trim.Length = 0 Then
                            .Description = "#Não preenchida#"
                        End If
                        ' Period is the movement month (MesMov), which the query restricts to 1 or
                        ' more.
                        .Period = CInt("" & Reader.GetValue(Reader.GetOrdinal("MesMov")))
                        'Modificado 2011.06.02
                        'Nos casos dos usuários 536 e 28 a data está nula. Coloquei uma validação no campo para
                        'evitar erros

                        STmp = "" & Reader.GetValue(Reader.GetOrdinal("TransactionDate"))
                        If STmp.Length = 10 Then
                            .TransactionDate = STmp
                        Else
                            .TransactionDate = "" & Reader.GetValue(Reader.GetOrdinal("GLPostingDate"))
                        End If

                        'FiM DA ALTERAÇÃO 
                        'Modificado 2013.03.26
                        sUserID = "" & Reader.GetValue(Reader.GetOrdinal("UserMov"))
                        ' SourceID is set only when the movement has a user, so an empty UserMov
                        ' leaves it unset.
                        If sUserID.Length > 0 Then
                            .SourceID = sUserID
                        End If
                        ' DocArchivalNumber repeats the type-and-number tail of TransactionID,
                        ' without the date and journal code.
                        .DocArchivalNumber = NomeTipoDoc & ("" & Reader.GetValue(Reader.GetOrdinal("NumMov"))).Replace("-", "")

                        ' SAFTMovTipoDoc values 1, 2 and 3 map to types R, A and J, and anything
                        ' else maps to N. GetOrdinal falls back to a case-insensitive match, which
                        ' is how "TipoMov" finds the "TipoMoV" alias and "DociD" finds "DocID".
                        Select Case CInt("" & Reader.GetValue(Reader.GetOrdinal("TipoMov")))
                            Case 1
                                .TransactionType = TransactionType.R
                            Case 2
                                .TransactionType = TransactionType.A
                            Case 3
                                .TransactionType = TransactionType.J
                            Case Else
                                .TransactionType = TransactionType.N
                        End Select

                        .GLPostingDate = "" & Reader.GetValue(Reader.GetOrdinal("GLPostingDate"))
                        ' Entity data is collected only for customer or supplier document types.
                        If EntEhCliente Or EntEhFornecedor Then
                            ' With a document, TaxID and Country come from the document. Name and
                            ' address come from the entity matched by the query, which may be the
                            ' account's entity when the document's NIF matched nobody.
                            If CInt("" & Reader.GetValue(Reader.GetOrdinal("DociD"))) > 0 Then
                                'Era uma entidade transmitida pelo documento
                                TmpEntidade.TaxID = "" & Reader.GetValue(Reader.GetOrdinal("DocTaxID"))
                                TmpEntidade.Country = "" & Reader.GetValue(Reader.GetOrdinal("DocCountry"))
                                TmpEntidade.CompanyName = "" & Reader.GetValue(Reader.GetOrdinal("NomeEnt"))
                                TmpEntidade.AddressDetail = "" & Reader.GetValue(Reader.GetOrdinal("MoraEnt"))
                                TmpEntidade.City = "" & Reader.GetValue(Reader.GetOrdinal("LocaEnt"))
                                TmpEntidade.PostalCode = "" & Reader.GetValue(Reader.GetOrdinal("CPostalEnt"))
                                ' Postal codes longer than 20 characters are cut to their first
                                ' 20.
                                If TmpEntidade.PostalCode.Length > 20 Then
                                    TmpEntidade.PostalCode = TmpEntidade.PostalCode.Substring(0, 20)
                                End If
                            Else
                                ' Without a document, the account's linked entity is used when one
                                ' matched (IdEntConta > 0).
                                Iden = CInt("" & Reader.GetValue(Reader.GetOrdinal("IdEntConta")))
                                If Iden > 0 Then
                                    TmpEntidade.TaxID = "" & Reader.GetValue(Reader.GetOrdinal("NifEnt"))
                                    TmpEntidade.Country = "" & Reader.GetValue(Reader.GetOrdinal("PaisEnt"))
                                    TmpEntidade.CompanyName = "" & Reader.GetValue(Reader.GetOrdinal("NomeEnt"))
                                    TmpEntidade.AddressDetail = "" & Reader.GetValue(Reader.GetOrdinal("MoraEnt"))
                                    TmpEntidade.City = "" & Reader.GetValue(Reader.GetOrdinal("LocaEnt"))
                                    TmpEntidade.PostalCode = "" & Reader.GetValue(Reader.GetOrdinal("CPostalEnt"))
                                    If TmpEntidade.PostalCode.Length > 20 Then
                                        TmpEntidade.PostalCode = TmpEntidade.PostalCode.Substring(0, 20)
                                    End If
                                Else
                                    ' With no entity at all, NCtrMov becomes the TaxID and every
                                    ' other field gets the fixed "Desconhecido" with country "PT".
                                    TmpEntidade.TaxID = "" & Reader.GetValue(Reader.GetOrdinal("NCtrMov"))
                                    TmpEntidade.Country = "PT"
                                    TmpEntidade.CompanyName = "Desconhecido"
                                    TmpEntidade.AddressDetail = "Desconhecido"
                                    TmpEntidade.City = "Desconhecido"
                                    TmpEntidade.PostalCode = "Desconhecido"
                                End If
                            End If
                            TmpEntidade.AccountID = "" 'Não vamos passar a conta aqui
                            ' TipoCli and TipoFor are passed as 1 or 0 from the two flags.
                            TmpEntidade.TipoCli = IIf(EntEhCliente, 1, 0)
                            TmpEntidade.TipoFor = IIf(EntEhFornecedor, 1, 0)
                            ' A blank TaxID is logged in the Info box with journal, type and
                            ' number so it can be checked, and m_nErrosNif is incremented. The
                            ' entity is still inserted.
                            If TmpEntidade.TaxID.Trim.Length = 0 Then
                                AddInfo("Verificar NIF do documento: " & sDiario & "/" & sDiarioTipo & " " & sDiarioTrans & ":" & DocTransaction.Description)
                                'Modificado 2013.03.04
                                m_nErrosNif += 1
                            End If

                            ' InserirEntContabilidade returns the entity's ID. Only a positive ID
                            ' links the transaction, as CustomerID for customer types and as
                            ' SupplierID otherwise.
                            Iden = InserirEntContabilidade(TmpEntidade)
                            If Iden > 0 Then
                                If EntEhCliente Then
                                    DocTransaction.ItemElementName = ItemChoiceType3.CustomerID
                                Else
                                    DocTransaction.ItemElementName = ItemChoiceType3.SupplierID
                                End If
                                DocTransaction.Item = Iden
                            End If
                        End If
                        ' Each new transaction gets an empty Lines object, which every row of the
                        ' group then fills.
                        .Lines = New GeneralLedgerEntriesJournalTransactionLines
                    End With
                End If

                ' The four keys are remembered for every row, not only on a new transaction, so
                ' the next row is compared with this one.
                LastIdDiario = IdDiario
                LastNumMov = TmpNumMov
                LastTipoDoc = TipoDoc
                LastIdTrans = IdTrans

                ' The flags only matter inside the new-transaction block, where they are computed
                ' again before use.
                EntEhCliente = False
                EntEhFornecedor = False
                ' InsertDate becomes the SystemEntryDate of the line built from this row.
                DataSistema = CDate("" & Reader.GetValue(Reader.GetOrdinal("InsertDate")))

                ' The amounts are turned into strings and then implicitly converted to Decimal.
                VDC = "" & Reader.GetValue(Reader.GetOrdinal("DebitoMov"))
                VCC = "" & Reader.GetValue(Reader.GetOrdinal("CreditoMov"))

                ' A nonzero DebitoMov makes a debit line. Every other row, including one with both
                ' amounts zero, makes a credit line with CreditoMov.
                If VDC <> 0 Then
                    RecebeEntradaDebito = New GeneralLedgerEntriesJournalTransactionLinesDebitLine
                    With RecebeEntradaDebito
                        .RecordID = CInt("" & Reader.GetValue(Reader.GetOrdinal("IdMov")))
                        .AccountID = "" & Reader.GetValue(Reader.GetOrdinal("CodConta"))
                        .SystemEntryDate = DataSistema
                        .Description = "" & Reader.GetValue(Reader.GetOrdinal("DescMov"))
                        .DebitAmount = VDC
                        ' TotalDebit and TotalCredit accumulate over every journal added to the
                        ' same Entrada.
                        Entrada.TotalDebit += VDC
                        ' The line array grows by one element per row and the new line goes in the
                        ' last slot.
                        If DocTransaction.Lines.DebitLine Is Nothing Then
                            ReDim Preserve DocTransaction.Lines.DebitLine(0)
                        Else
                            ReDim Preserve DocTransaction.Lines.DebitLine(DocTransaction.Lines.DebitLine.Length)
                        End If

                        DocTransaction.Lines.DebitLine(DocTransaction.Lines.DebitLine.Length - 1) = RecebeEntradaDebito
                    End With
                Else
                    RecebeEntradaCredito = New GeneralLedgerEntriesJournalTransactionLinesCreditLine
                    With RecebeEntradaCredito
                        .RecordID = CInt("" & Reader.GetValue(Reader.GetOrdinal("IdMov")))
                        .AccountID = "" & Reader.GetValue(Reader.GetOrdinal("CodConta"))
                        .SystemEntryDate = DataSistema
                        .Description = "" & Reader.GetValue(Reader.GetOrdinal("DescMov"))
                        .CreditAmount = VCC
                        Entrada.TotalCredit += VCC
                        If DocTransaction.Lines.CreditLine Is Nothing Then
                            ReDim Preserve DocTransaction.Lines.CreditLine(0)
                        Else
                            ' Credit lines grow and fill the same way as debit lines.
                            ReDim Preserve DocTransaction.Lines.CreditLine(DocTransaction.Lines.CreditLine.Length)
                        End If

                        DocTransaction.Lines.CreditLine(DocTransaction.Lines.CreditLine.Length - 1) = RecebeEntradaCredito
                    End With
                End If
            End While
            ' The reader is closed before the final steps, which use no database access.
            Reader.Close()

            ' The last group is never closed by a key change, so it is appended here. With no
            ' rows, DocTransaction is still Nothing and nothing is added.
            If Not DocTransaction Is Nothing Then
                With RecebeEntrada
                    If .Transaction Is Nothing Then
                        ReDim .Transaction(0)
                    Else
                        ReDim Preserve .Transaction(.Transaction.Length)
                    End If
                    .Transaction(.Transaction.Length - 1) = DocTransaction
                End With

                With Entrada
                    .NumberOfEntries = .NumberOfEntries + 1
                End With
            End If

            ' The journal is appended even when it has no transactions. It is skipped only when an
            ' exception jumps to the handlers below.
            If Entrada.Journal Is Nothing Then
                ReDim Entrada.Journal(0)
            Else
                ReDim Preserve Entrada.Journal(Entrada.Journal.Length)
            End If
            Entrada.Journal(Entrada.Journal.Length - 1) = RecebeEntrada

        Catch ex As SqlException
            ' Each handler returns False, closes the reader if it was opened and shows the
            ' message. Transactions gathered so far are not appended to Entrada.
            PreencherDiario = False
            If Reader IsNot Nothing Then Reader.Close()
            MsgBox("Erro SQL em Linhas Movimentos:" & ex.Message)
        Catch dex As DataException
            PreencherDiario = False
            If Reader IsNot Nothing Then Reader.Close()
            MsgBox("Erro DATA em Linhas Movimentos:" & dex.Message)
        Catch efrm As Exception
            PreencherDiario = False
            If Reader IsNot Nothing Then Reader.Close()
            MsgBox("Erro em Linhas Movimentos:" & efrm.Message)
        End Try
    End Function

    Private Sub IniciarInfo()
        ' Clears the message box before a new run of AddInfo calls.
        Me.Info.Text = ""
    End Sub

    Private Sub AddInfo(ByVal s As String)
        With Me.Info
            ' Each new message is placed above the earlier ones, separated by a line break, so the
            ' newest is on top. The caret moves to the end, and Refresh repaints the box at once
            ' during long loops.
            If .Text.Trim.Length = 0 Then
                .Text = s
            Else
                .Text = s & vbCrLf & .Text
            End If
            .SelectionStart = .Text.Length
            .SelectionLength = 0
            .Refresh()
            .Focus()
        End With
    End Sub

    Private Sub AddInfoLinha(ByVal s As String)
        With Me.Info
            If .Text.Trim.Length = 0 Then
                .Text = s
            Else
                ' Unlike AddInfo, the text is prepended with no line break, so it joins the start
                ' of the current first line.
                .Text = s & .Text
            End If
            .SelectionStart = .Text.Length
            .SelectionLength = 0
            .Refresh()
            .Focus()
        End With
    End Sub

    Private Function LastDayMonth(ByVal iYear As Integer, ByVal iMes As Integer) As Date
        ' Months default to 31 days. February gets 29 when the year is divisible by 4 and 28
        ' otherwise, and months 4, 6, 9 and 11 get 30. For example, month 4 gives day 30, and
        ' month 2 of a year divisible by 4 gives day 29.
        Dim iDia As Integer = 31
        If iMes = 2 Then
            If iYear Mod 4 = 0 Then
                iDia = 29
            Else
                iDia = 28
            End If
        ElseIf iMes = 4 Or iMes = 6 Or iMes = 9 Or iMes = 11 Then
            iDia = 30
        End If
        LastDayMonth = DateSerial(iYear, iMes, iDia)
    End Function

End Class
