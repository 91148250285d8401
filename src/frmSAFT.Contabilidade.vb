' Builds the accounting parts of a SAF-T export from the SQL Server ledger: the chart of accounts,
' the customer and supplier records and the journal entries. PreencherPlanoContas reads the Conta
' table one leading digit at a time into GeneralLedgerAccounts. While doing so it restarts
' ListaEnt and the SAFT_ENTIDADE work table and hands accounts marked as entity accounts to
' InserirEntContabilidade. PreencherCTB_Cli_For then turns ListaEnt, positions 1 to iCountEnt,
' into Customer and Supplier arrays, so it depends on that earlier run. PreencherMovimentos walks
' the journals that have movements and passes each to PreencherDiario; all three report through
' AddInfo, MsgBox and the shared progress bars and return False on failure.
Imports System.Data.SqlClient
Imports System.Windows.Forms


Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

#Region " MOVIMENTO CONTABILISTICO "

    ''' <summary>
    ''' Replaces Entradas with a fresh GeneralLedgerEntries and fills it one journal at a time
    ''' through PreencherDiario; the result is True only when the queries ran without exception and
    ''' no PreencherDiario call returned False.
    ''' </summary>
    Private Function PreencherMovimentos(ByRef Entradas As GeneralLedgerEntries) As Boolean

        Dim PassouOK As Boolean
        PassouOK = True
        Dim NDiarios As Integer
        Dim DescricaoDiario As String

        ' Movimentos
        AddInfo("Passar Movimentos")
        AddInfo("-------------------------------------------")
        Entradas = New GeneralLedgerEntries
        With Entradas
            .NumberOfEntries = 0
            .TotalCredit = 0
            .TotalDebit = 0
            .Journal = Nothing
        End With


        Dim TempoExec As Integer
        Dim Builder As New SqlConnectionStringBuilder(m_Connect)
        ' The connection string's Connect Timeout becomes the command timeout for every statement
        ' here; the builder object goes through text before VB converts it to Integer.
        TempoExec = "" & Builder("Connect Timeout")
        Dim oDb As New ComandoSQL(m_Conn, TempoExec)


        ' Preencher o Diário
        NDiarios = 0
        Dim sSQL As String
        Dim IdDiario As Integer, CodDiario As String
        Dim Continuar As Boolean

        '
        ' Precisa da tabela criada pelo estado de
        ' integridade da Base de Dados
        '
        Dim Setup As New ClsCtbStettings(m_Connect, TempoExec)
        ' When ReadSettings fails the function exits before its result is set, so it returns
        ' False, the Boolean default.
        If Not Setup.ReadSettings() Then
            MsgBox(Setup.Mensagem, MsgBoxStyle.Critical)
            Exit Function
        End If

        ' Assigns CodDiario to itself, so no data changes; the statement only serves to get from
        ' oDb.Execute the number of journals that have at least one Movimento row, which sizes
        ' BarraP.
        sSQL = "UPDATE Diario " & _
               "SET CodDiario = CodDiario  " & _
               "FROM ( " & _
               " SELECT IdDiario FROM Movimento GROUP BY IdDiario " & _
               " ) AS R " & _
               " INNER JOIN Diario AS D ON R.IdDiario = D.IdDiario "
        NDiarios = oDb.Execute(sSQL)
        If oDb.Falhou Then
            MsgBox("FALHA AO GERAR MOVIMENTOS CONTABILISTICOS(DIARIOS):" + oDb.Mensagem)
            PreencherMovimentos = False
            Exit Function
        End If

        ' The journal count minus one is added to BarraP's maximum; the loop below also raises the
        ' maximum when the running count passes it, so Value never exceeds Maximum.
        BarraP.Maximum = BarraP.Maximum + (NDiarios - 1)
        '
        '************** Preencher o Diario
        '
        Dim cmdX As SqlCommand
        Dim rdX As SqlDataReader

        rdX = Nothing
        cmdX = m_Conn.CreateCommand

        Try

            ' D1. Lançar Diário
            ' ===============================================================
            sSQL = "SELECT D.CodDiario, D.DescDiario, D.IdDiario " & _
                   " FROM ( " & _
                   " SELECT IdDiario " & _
                   " FROM Movimento (NOLOCK) " & _
                   " GROUP BY IdDiario " & _
                   " ) AS R " & _
                   " INNER JOIN Diario AS D (NOLOCK) ON R.IdDiario = D.IdDiario " & _
                   " ORDER BY D.CodDiario DESC "
            ' Same journal set as the count above, read without locks and in descending CodDiario
            ' order, which is the order the journals reach PreencherDiario.
            cmdX.CommandText = sSQL
            cmdX.CommandTimeout = TempoExec
            cmdX.CommandType = CommandType.Text
            rdX = cmdX.ExecuteReader()

            BarraV.Value = 0
            BarraV.Minimum = 0
            BarraV.Maximum = 0


            ' iniciar
            Entradas = New GeneralLedgerEntries
            ' Counting restarts at zero, so NDiarios now numbers the journals actually read rather
            ' than the count from the UPDATE.
            NDiarios = 0
            Continuar = True

            ' And does not short-circuit, so Read runs once more after PreencherDiario returns
            ' False. A False stops the remaining journals, and the function reports failure.
            While rdX.Read() And Continuar
                ' novo diario
                NDiarios = NDiarios + 1
                If NDiarios > BarraP.Maximum Then
                    BarraP.Maximum = NDiarios
                End If
                BarraP.Value += 1
                MostraValor(lblBarraP)
                ' DoEvents lets the form repaint and update the progress bar between journals.
                Application.DoEvents()

                '
                IdDiario = "" & rdX.GetValue(rdX.GetOrdinal("IdDiario"))
                ' The "" & prefix turns a NULL column into an empty string, so codes and
                ' descriptions are never Nothing; IdDiario goes through the same text before its
                ' conversion to Integer.
                CodDiario = "" & rdX.GetValue(rdX.GetOrdinal("CodDiario"))
                DescricaoDiario = "" & rdX.GetValue(rdX.GetOrdinal("DescDiario"))

                lblOperacao.Text = " Diário > " + CodDiario
                lblOperacao.Refresh()
                AddInfo(" Diário > " + CodDiario)

                ' PreencherDiario receives the same Entradas and the shared Setup for every
                ' journal; its Boolean decides whether the next journal is processed.
                Continuar = PreencherDiario(Setup, Entradas, IdDiario, CodDiario, DescricaoDiario)
            End While
            rdX.Close()
            ' A loop stopped by PreencherDiario counts as failure even though no exception was
            ' raised.
            If Not Continuar Then PassouOK = False

        Catch myExecutionException As SqlException
            ' Each catch reports through MsgBox and marks failure; the function still returns
            ' normally, so callers must check its result.
            PassouOK = False
            MsgBox("Erro SQL em Movimentos:" + myExecutionException.Message)
        Catch myDataException As DataException
            PassouOK = False
            MsgBox("Erro DATA em Movimentos:" + myDataException.Message)
        Catch myException As Exception
            PassouOK = False
            MsgBox("Erro em Movimentos:" + myException.Message)
        End Try
        ' After an error the reader must not stay open on the shared m_Conn.
        If rdX IsNot Nothing Then rdX.Close()

        AddInfo("-------------------------------------------")

        PreencherMovimentos = PassouOK
    End Function

#End Region

#Region " CLIENTES E FORNECEDORES "

    ''' <summary>
    ''' Converts the entity list ListaEnt into SAF-T Customer and Supplier records appended to Item
    ''' and Outro. An entity with both TipoCli and TipoFor above 0 yields one of each, and one with
    ''' neither yields nothing. Arrays passed in non-empty keep their earlier elements.
    ''' </summary>
    Private Function PreencherCTB_Cli_For(ByRef Item() As Customer, ByRef Outro() As Supplier) As Boolean

        Dim Valido As Boolean
        Valido = True

        Dim C As Customer
        Dim F As Supplier
        Dim SupplierAddress As SupplierAddressStructure
        Dim Morada As AddressStructure
        C = Nothing
        F = Nothing

        Dim I As Integer
        Dim EhCliente As Boolean, EhFornecedor As Boolean
        I = 0
        ' C/F
        AddInfo("Passar Clientes/Fornecedores")
        AddInfo("-------------------------------------------")

        BarraV.Value = 0
        ' BarraV counts entities here: its maximum is reset to iCountEnt, and it is filled to the
        ' end after the loop even when an error stopped it.
        BarraV.Maximum = iCountEnt

        Valido = True

        Try

            ' Clientes

            For I = 1 To iCountEnt
                ' ListaEnt is read from index 1; position 0, created by ReDim ListaEnt(0) in
                ' PreencherPlanoContas, is skipped.
                EhCliente = (ListaEnt(I).TipoCli > 0)
                EhFornecedor = (ListaEnt(I).TipoFor > 0)
                BarraV.Value += 1
                MostraValor(lblBarraV)
                Application.DoEvents()

                If EhFornecedor Then
                    ' endereco
                    SupplierAddress = New SupplierAddressStructure
                    With SupplierAddress
                        .Country = ListaEnt(I).Country
                        ' Blank address fields become "Desconhecido" so each Supplier address has
                        ' all four parts; postal codes are cut to 20 characters, e.g. a
                        ' 25-character code keeps its first 20.
                        If .Country.Trim.Length = 0 Then .Country = "Desconhecido"
                        .AddressDetail = ListaEnt(I).AddressDetail
                        If .AddressDetail.Trim.Length = 0 Then .AddressDetail = "Desconhecido"
                        .City = ListaEnt(I).City
                        If .City.Trim.Length = 0 Then .City = "Desconhecido"
                        .PostalCode = ListaEnt(I).PostalCode
                        If .PostalCode.Trim.Length = 0 Then .PostalCode = "Desconhecido"
                        If .PostalCode.Length > 20 Then
                            .PostalCode = .PostalCode.Substring(0, 20)
                        End If
                    End With

                    F = New Supplier
                    With F
                        ' SupplierID is the list position, so an entity that is both gets the same
                        ' number as its CustomerID.
                        .SupplierID = I
                        .AccountID = ListaEnt(I).AccountID
                        ' Only an empty AccountID gets the default; TaxID is copied with no
                        ' default.
                        If .AccountID.Length = 0 Then .AccountID = "Desconhecido"
                        .CompanyName = ListaEnt(I).CompanyName
                        If .CompanyName.Trim.Length = 0 Then
                            .CompanyName = "Desconhecido"
                        End If
                        .SupplierTaxID = ListaEnt(I).TaxID
                        .BillingAddress = SupplierAddress
                        ' Suppliers from this source are always written with SelfBillingIndicator
                        ' "0".
                        .SelfBillingIndicator = "0"
                    End With
                End If

                If EhCliente Then
                    ' endereco
                    Morada = New AddressStructure
                    ' Same address defaults and 20-character limit as the supplier branch, applied
                    ' to a separate AddressStructure.
                    With Morada
                        .Country = ListaEnt(I).Country
                        If .Country.Trim.Length = 0 Then .Country = "Desconhecido"
                        .AddressDetail = ListaEnt(I).AddressDetail
                        If .AddressDetail.Trim.Length = 0 Then .AddressDetail = "Desconhecido"
                        .City = ListaEnt(I).City
                        If .City.Trim.Length = 0 Then .City = "Desconhecido"
                        .PostalCode = ListaEnt(I).PostalCode
                        If .PostalCode.Trim.Length = 0 Then .PostalCode = "Desconhecido"
                        If .PostalCode.Length > 20 Then
                            .PostalCode = .PostalCode.Substring(0, 20)
                        End If
                    End With

                    C = New Customer
                    With C
                        .CustomerID = I
                        .AccountID = ListaEnt(I).AccountID
                        If .AccountID.Length = 0 Then .AccountID = "Desconhecido"
                        .CompanyName = ListaEnt(I).CompanyName
                        If .CompanyName.Trim.Length = 0 Then
                            .CompanyName = "Desconhecido"
                        End If
                        .CustomerTaxID = ListaEnt(I).TaxID
                        .BillingAddress = Morada
                        .SelfBillingIndicator = "0"
                    End With
                End If

                ' C and F hold objects built earlier in this same pass, since each append is
                ' guarded by the same flag that built them.
                If EhCliente Then
                    If Item Is Nothing Then
                        ReDim Item(0)
                    Else
                        ' Each append grows the array by one with ReDim Preserve, copying the
                        ' existing elements; the new element then goes in the last slot, e.g.
                        ' Length 3 after growth stores at index 2.
                        ReDim Preserve Item(Item.Length)
                    End If
                    Item(Item.Length - 1) = C
                End If

                If EhFornecedor Then
                    If Outro Is Nothing Then
                        ReDim Outro(0)
                    Else
                        ReDim Preserve Outro(Outro.Length)
                    End If
                    Outro(Outro.Length - 1) = F
                End If
            Next I

        Catch myExecutionException As SqlException
            Valido = False
            MsgBox("Erro SQL na Passagem de Entidades:" + myExecutionException.Message)
        Catch myDataException As DataException
            Valido = False
            MsgBox("Erro DATA na Passagem de Entidades:" + myDataException.Message)
        Catch myException As Exception
            Valido = False
            ' Only this general message shows I, the list position being processed when the error
            ' occurred.
            MsgBox("Erro na Passagem de Entidades" + I.ToString + ":" + myException.Message)
        End Try

        AddInfo("-------------------------------------------")

        BarraV.Value = BarraV.Maximum
        ClearValor(lblBarraV)

        PreencherCTB_Cli_For = Valido
    End Function

#End Region

#Region " PLANO DE CONTAS "

    ''' <summary>
    ''' Produces GeneralLedgerAccounts from the Conta table and, as a side effect, restarts ListaEnt
    ''' and SAFT_ENTIDADE. Each account marked as an entity account that has a tax number is
    ''' collected through InserirEntContabilidade.
    ''' </summary>
    Private Function PreencherPlanoContas(ByRef Plano As GeneralLedgerAccounts) As Boolean


        Dim PassouOK As Boolean
        PassouOK = True
        Dim Conta As GeneralLedgerAccountsAccount

        ' dados a preencher
        Dim sSQL As String
        Dim NContas As Integer
        Dim CodID, CodAte As String
        Dim AcumD, AcumC As String

        'SAFT
        Dim SAFTConta As Integer
        Dim NCTR As String
        Dim TipoConta As Integer
        ' AoDia's month decides how many monthly debit and credit columns are summed into the
        ' closing balances.
        Dim nMesesNoAno As Integer = AoDia.Value.Month
        Dim CodigoFiscal As Integer
        Dim Entidade As TypeFichaEntidade
        Entidade = Nothing

        '*** VALORS BD
        Dim cmdX As SqlCommand
        Dim rdX As SqlDataReader
        rdX = Nothing
        cmdX = m_Conn.CreateCommand

        Dim Links As SqlConnection
        ' Links is a second connection used only by oDb; m_Conn stays with cmdX, whose reader is
        ' open through each account pass, and a SqlConnection with an open reader cannot run
        ' another command unless MARS is enabled.
        Links = New SqlConnection(m_Connect)
        Try
            Links.Open()
        Catch myExecutionException As Exception
            MsgBox("FALHA CRIAR LIGAÇÃO:" + myExecutionException.Message)
            PreencherPlanoContas = False
            Exit Function
        End Try


        Dim TempoExec As Integer
        Dim Builder As New SqlConnectionStringBuilder(m_Connect)
        TempoExec = "" & Builder("Connect Timeout")
        Dim oDb As New ComandoSQL(Links, TempoExec)

        Try
            ' ficha
            ReDim ListaEnt(0)
            iCountEnt = 0

            ' Cria tabela de apoio das Entidades
            AddInfo("Preparar passagem de Clientes/Fornecedores")
            AddInfo("-------------------------------------------")

            ' The DROP's result is not checked, so a table that does not exist yet does not stop
            ' the export; only the CREATE is checked.
            oDb.Execute("DROP TABLE SAFT_ENTIDADE")
            sSQL _
                = " CREATE TABLE SAFT_ENTIDADE ( " & _
                " Id Integer , " & _
                " Tipo Integer, " & _
                " Incluir Integer, " & _
                " AccountID NVARCHAR(30), " & _
                " TaxID NVARCHAR(30), " & _
                " Country NVARCHAR(12), " & _
                " CompanyName NVARCHAR(100), " & _
                " AddressDetail NVARCHAR(210), " & _
                " City NVARCHAR(50), " & _
                " PostalCode NVARCHAR(20) " & _
                " ) "
            oDb.Execute(sSQL)
            If oDb.Falhou Then
                MsgBox("FALHA CRIAR TABELA DE APOIO ENTIDADES:" + oDb.Mensagem)
                PreencherPlanoContas = False
                Links.Close()
                Exit Function
            End If
        Catch myExecutionException As SqlException
            ' Errors in this block only mark failure; the function goes on to build the chart of
            ' accounts.
            PassouOK = False
            MsgBox("Erro SQL em Entidades:" + myExecutionException.Message)
        Catch myDataException As DataException
            PassouOK = False
            MsgBox("Erro DATA em Entidades:" + myDataException.Message)
        Catch myException As Exception
            PassouOK = False
            MsgBox("Erro GERAL nas Entidades:" + myException.Message)
        End Try

        '
        ' Codigo de Conta
        '
        NContas = oDb.Execute("UPDATE Conta " & _
                    "SET CodConta = C.CodConta " & _
                    "FROM Conta AS C " & _
                    " LEFT JOIN Entidade AS E " & _
                    " ON ( C.NCtrConta = E.NifEnt AND C.PaisConta = E.PaisEnt " & _
                    " AND LEN(RTRIM(LTRIM(E.NifEnt))) > 0 ) ")
        If oDb.Falhou Then
            MsgBox("FALHA AO GERAR TABELA DO PLANO DE CONTAS:" + oDb.Mensagem)
            PreencherPlanoContas = False
            Links.Close()
            Exit Function
        End If

        ' Like the journal count, the UPDATE assigns CodConta to itself and changes nothing; its
        ' result counts the Conta rows, kept by the LEFT JOIN even without a matching entity, and
        ' extends BarraV.
        BarraV.Maximum = BarraV.Maximum + NContas

        Plano = New GeneralLedgerAccounts

        '
        ' Taxonomia
        '
        Select Case m_Taxonomia
            ' T1, T2 and T3 select M, S and N; any other value selects O and also switches the
            ' account query below to its non-taxonomic form.
            Case "T1"
                Plano.TaxonomyReference = TaxonomyReference.M
            Case "T2"
                Plano.TaxonomyReference = TaxonomyReference.S
            Case "T3"
                Plano.TaxonomyReference = TaxonomyReference.N
            Case Else
                Plano.TaxonomyReference = TaxonomyReference.O
        End Select

        Try

            ' *** PLANO DE CONTAS
            ' 
            lblOperacao.Text = "Plano de Contas"
            lblOperacao.Refresh()

            AddInfo("Passar Plano de Contas")
            AddInfo("-------------------------------------------")

            '
            ' tratamento dos acumulados
            ' Se mudou de mes / 12 -> 16
            '
            If nMesesNoAno = 12 Then nMesesNoAno = 16
            ' Builds the closing-balance sums from column 0 up to the month: AoDia in March gives
            ' "( DebConta0 + DebConta1 + DebConta2 + DebConta3 ) AS AcumDebito", while December is
            ' raised to 16, so columns 13 to 16 are summed too.
            AcumD = "( DebConta" + "0"
            AcumC = "( CreConta" + "0"
            For I As Integer = 1 To nMesesNoAno
                AcumD = AcumD + " + " + "DebConta" + I.ToString("#")
                AcumC = AcumC + " + " + "CreConta" + I.ToString("#")
            Next
            AcumD = AcumD + " ) AS AcumDebito"
            AcumC = AcumC + " ) AS AcumCredito"

            ' One query per leading digit 1 to 9, comparing codes as text: for alfa = 4 the range
            ' runs from '4' to '4' followed by twenty nines, so each pass reads the codes
            ' beginning with that digit in code order.
            For alfa As Integer = 1 To 9
                CodID = "'" + alfa.ToString + "'"
                CodAte = "'" + alfa.ToString + "99999999999999999999'"

                ' Outside T1 to T3 the query supplies a constant TaxCode of 1, so the taxonomy
                ' check below never logs there; the taxonomic form reads C.CodeTax and also
                ' selects LigaConta.
                If m_Taxonomia <> "T1" And
                    m_Taxonomia <> "T2" And
                    m_Taxonomia <> "T3" Then
                    sSQL _
                        = " SELECT C.IdConta, C.CodConta, C.TipoConta, C.CodSupConta, " & _
                        " C.DescConta, C.DebConta0, C.CreConta0, E.*, " & _
                        " C.SAFTConta, C.PaisConta, C.NCTRConta, 1 AS TaxCode, " + _
                        AcumD + ", " + _
                        AcumC + _
                        " FROM Conta AS C " & _
                        " LEFT JOIN Entidade AS E " & _
                        " ON ( C.NCtrConta = E.NifEnt AND C.PaisConta = E.PaisEnt " & _
                        " AND LEN(RTRIM(LTRIM(E.NifEnt))) > 0) " & _
                        " WHERE C.CodConta >= " + CodID + _
                        " AND C.CodConta <= " + CodAte + _
                        " ORDER BY C.CodConta "
                Else
                    ' Taxonomica
                    sSQL _
                        = " SELECT C.IdConta, C.CodConta, C.TipoConta, C.CodSupConta, " & _
                        " C.DescConta, C.DebConta0, C.CreConta0, E.*, " & _
                        " C.SAFTConta, C.PaisConta, C.NCTRConta, C.LigaConta, " & _
                        "C.CodeTax as TaxCode, " + _
                        AcumD + ", " + _
                        AcumC + _
                        " FROM Conta AS C " & _
                        " LEFT JOIN Entidade AS E " & _
                        " ON ( C.NCtrConta = E.NifEnt AND C.PaisConta = E.PaisEnt " & _
                        " AND LEN(RTRIM(LTRIM(E.NifEnt))) > 0 ) " & _
                                                " WHERE C.CodConta >= " + CodID + _
                        " AND C.CodConta <= " + CodAte + _
                        " ORDER BY C.CodConta "
                End If
                cmdX.CommandText = sSQL
                cmdX.CommandTimeout = TempoExec
                cmdX.CommandType = CommandType.Text
                ' cmdX on m_Conn is reused each pass; the reader is closed at the end of the pass,
                ' before the next ExecuteReader.
                rdX = cmdX.ExecuteReader()

                While rdX.Read()
                    BarraV.Value += 1
                    MostraValor(lblBarraV)
                    Application.DoEvents()
                    Conta = New GeneralLedgerAccountsAccount

                    With Conta
                        ' Numeric and balance columns arrive through text, a NULL becoming an
                        ' empty string before conversion to the target type.
                        TipoConta = "" & rdX.GetValue(rdX.GetOrdinal("TipoConta"))
                        .AccountID = "" & rdX.GetValue(rdX.GetOrdinal("CodConta")) & ""
                        .AccountDescription = "" & rdX.GetValue(rdX.GetOrdinal("DescConta"))
                        ' A missing description is replaced and logged with "Erro(*)", but the
                        ' account is still exported.
                        If .AccountDescription.Length = 0 Then
                            .AccountDescription = "Descrição da Conta " & .AccountID
                            AddInfo("Erro(*): Conta s/ designação -> " & .AccountID)
                        End If
                        .OpeningDebitBalance = "" & rdX.GetValue(rdX.GetOrdinal("DebConta0"))
                        .OpeningCreditBalance = "" & rdX.GetValue(rdX.GetOrdinal("CreConta0"))
                        .ClosingDebitBalance = "" & rdX.GetValue(rdX.GetOrdinal("AcumDebito"))
                        .ClosingCreditBalance = "" & rdX.GetValue(rdX.GetOrdinal("AcumCredito"))

                        ' The first character of the code chooses the grouping family: codes
                        ' starting with 9 get AR, AA or AM, all others GR, GA or GM, for TipoConta
                        ' 0, 1 or any other value.
                        If .AccountID.Substring(0, 1) = "9" Then
                            Select Case TipoConta
                                Case 0 ' acti
                                    .GroupingCategory = GroupingCategory.AR
                                Case 1 ' pas
                                    .GroupingCategory = GroupingCategory.AA
                                Case Else
                                    .GroupingCategory = GroupingCategory.AM
                            End Select
                        Else
                            Select Case TipoConta
                                Case 0
                                    .GroupingCategory = GroupingCategory.GR
                                Case 1
                                    .GroupingCategory = GroupingCategory.GA
                                Case Else
                                    .GroupingCategory = GroupingCategory.GM
                                    ' Only GM accounts carry a taxonomy code; a code of 0 or less
                                    ' is still exported but counted in m_nErrosTax and logged.
                                    CodigoFiscal = "" & rdX.GetValue(rdX.GetOrdinal("TaxCode"))
                                    .TaxonomyCode = CodigoFiscal
                                    If CodigoFiscal <= 0 Then
                                        m_nErrosTax += 1
                                        AddInfo("Erro na taxonomia da Conta -> " & .AccountID)
                                    End If
                            End Select
                        End If

                        ' Codes of one or two characters get no GroupingCode, e.g. code 21 gets
                        ' none while code 211 takes the CodSupConta value.
                        If Len(.AccountID) > 2 Then
                            .GroupingCode = "" & rdX.GetValue(rdX.GetOrdinal("CodSupConta"))
                        End If
                    End With

                    ' adicionar
                    If Plano.Account Is Nothing Then
                        ReDim Plano.Account(0)
                    Else
                        ReDim Preserve Plano.Account(Plano.Account.Length)
                    End If
                    Plano.Account(Plano.Account.Length - 1) = Conta


                    ' SAFT
                    SAFTConta = ("" & rdX.GetValue(rdX.GetOrdinal("SAFTConta")))
                    NCTR = ("" & rdX.GetValue(rdX.GetOrdinal("NCTRConta")))

                    ' Only accounts with SAFTConta 1 or 2 and a non-empty NCTRConta become
                    ' entities; the Entidade columns come from the LEFT JOIN on tax number and
                    ' country, so they are empty when no Entidade row matches.
                    If (SAFTConta = 1 Or SAFTConta = 2) And NCTR.Length > 0 Then
                        ' nova ficha - cliente
                        Entidade.ID = 0
                        Entidade.AccountID = "" & rdX.GetValue(rdX.GetOrdinal("CodConta"))

                        ' The company name falls back from NomeEnt to the account description,
                        ' then to a generated text such as "Conta 2211 sem Designação", which is
                        ' logged.
                        Entidade.CompanyName = "" & rdX.GetValue(rdX.GetOrdinal("NomeEnt"))
                        If Entidade.CompanyName.Trim.Length = 0 Then
                            Entidade.CompanyName = "" & rdX.GetValue(rdX.GetOrdinal("DescConta"))
                            If Entidade.CompanyName.Length = 0 Then
                                Entidade.CompanyName = "Conta " + Entidade.AccountID + " sem Designação"
                                AddInfo("Erro(*): Conta s/ Designação -> " & Entidade.AccountID)
                            End If
                        End If

                        Entidade.TaxID = "" & rdX.GetValue(rdX.GetOrdinal("NCTRConta"))

                        ' A blank country or PORTUGAL becomes PT; another value longer than two
                        ' characters, other than DESCONHECIDO, is logged but kept as it is.
                        Entidade.Country = "" & rdX.GetValue(rdX.GetOrdinal("PaisConta"))
                        If Entidade.Country.Trim.Length = 0 Then
                            Entidade.Country = "PT"
                        ElseIf Entidade.Country.ToUpper = "PORTUGAL" Then
                            Entidade.Country = "PT"
                        ElseIf Entidade.Country.Trim.Length > 2 And
                            Entidade.Country.ToUpper <> "DESCONHECIDO" Then
                            ' erro
                            AddInfo("Erro: País na Conta -> " & Entidade.AccountID & "(" & Entidade.Country & ")")
                        End If
                        Entidade.AddressDetail = "" & rdX.GetValue(rdX.GetOrdinal("MoraEnt"))
                        Entidade.PostalCode = "" & rdX.GetValue(rdX.GetOrdinal("CPostalEnt"))
                        If Entidade.PostalCode.Length > 20 Then
                            Entidade.PostalCode = Entidade.PostalCode.Substring(0, 20)
                        End If
                        Entidade.City = "" & rdX.GetValue(rdX.GetOrdinal("LocaEnt"))

                        ' por defeito
                        Entidade.TipoCli = 0
                        ' TipoCli and TipoFor start at 0 here; PreencherCTB_Cli_For emits a
                        ' Customer or Supplier only for values above 0.
                        Entidade.TipoFor = 0
                        InserirEntContabilidade(Entidade)

                    End If
                End While
                rdX.Close()

            Next alfa

        Catch myExecutionException As SqlException
            PassouOK = False
            MsgBox("Erro SQL em Plano de Contas:" + myExecutionException.Message)
        Catch myDataException As DataException
            PassouOK = False
            MsgBox("Erro DATA em Plano de Contas:" + myDataException.Message)
        Catch myException As Exception
            PassouOK = False
            MsgBox("Erro no Plano de Contas:" + myException.Message)
        End Try
        ' After an error too, the reader leaves the shared m_Conn free and Links is closed.
        If rdX IsNot Nothing Then rdX.Close()
        ' Links is closed on both the success and the error path, after the reader has released
        ' m_Conn.
        Links.Close()

        ' BarraV is set to its maximum at the end, whatever number of rows was actually read.
        BarraV.Value = BarraV.Maximum
        ClearValor(lblBarraV)
        PreencherPlanoContas = PassouOK
    End Function

#End Region

End Class
