Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Ionic.Zip
Imports System.Xml
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    Dim m_Connect As String
    Private TypeFile As TipoDeFicheiroSAFT

    Dim dados As ClsRead

    Dim m_Conn As SqlConnection
    Dim m_ConnLin As SqlConnection
    Dim m_ConnPag As SqlConnection
    Dim m_ConnProc As SqlConnection

    Dim m_CodAPP As String
    Dim m_TotalErros As Integer
    Dim m_MensagemFinal As String
    Dim m_MensagemEnvio As String
    Dim m_GerouComErros As Boolean
    Dim m_ErroEnvioAT As Boolean
    Dim m_SaftFacturacao As Boolean

    Dim sDataInf As String
    Dim sDataSup As String
    Dim dDataInf As Date
    Dim dDataSup As Date
    Dim bResumoMensal As Boolean
    Dim bAutoFacturacao As Boolean
    Dim bExcluirRecibos As Boolean
    Dim bLigaEspecial As Boolean
    Dim iMesSugerido As Long
    Dim iAnoSugerido As Long
    Dim sPathFile As String
    Dim bParcial As Boolean
    Dim EmpresaNIF As String

    Dim m_versaoAPP As String
    Dim m_Taxonomia As String
    Dim m_nErrosTax As Integer
    Dim m_nErrosNif As Integer
    Private _backgroundWorker1 As BackgroundWorker
    Private _totalBytesAfterCompress As Long
    Private _totalBytesBeforeCompress As Long
    Private _nFilesCompleted As Integer
    Private _progress2MaxFactor As Integer
    Private _entriesToZip As Integer
    Private _LastFileCompress As String
    Dim m_FicheiroZIP As String
    Dim m_FicheiroAnexar As String
    Private isCanceling As Boolean
    Private bZipSucesso As Boolean
    Private ListaEnt As TypeFichaEntidade()
    Private iCountEnt As Long
    Dim m_LeftPai As Integer
    Dim m_ToptPai As Integer
    Dim m_WidthPai As Integer
    Dim m_HeightPai As Integer

    Dim bInterrompe As Boolean
    Dim bWorkNow As Boolean

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BarraP As System.Windows.Forms.ProgressBar
    Friend WithEvents oSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btn_Saft As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblAno As System.Windows.Forms.Label
    Friend WithEvents lblMes As System.Windows.Forms.Label
    Friend WithEvents btn_Close As System.Windows.Forms.Button
    Friend WithEvents btn_File As System.Windows.Forms.Button
    Friend WithEvents p_base As System.Windows.Forms.Panel
    Friend WithEvents lblEmpresa As System.Windows.Forms.Label
    Friend WithEvents Tm_Load As System.Windows.Forms.Timer
    Friend WithEvents BarraV As System.Windows.Forms.ProgressBar
    Friend WithEvents ListaDocs As System.Windows.Forms.ListView
    Friend WithEvents Codigo As System.Windows.Forms.ColumnHeader
    Friend WithEvents Designação As System.Windows.Forms.ColumnHeader
    Friend WithEvents SAFT As System.Windows.Forms.ColumnHeader
    Friend WithEvents Info As System.Windows.Forms.TextBox
    Friend WithEvents lblProcesso As System.Windows.Forms.Label
    Friend WithEvents Ajuda As System.Windows.Forms.HelpProvider
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbldata As System.Windows.Forms.Label
    Friend WithEvents lblcor As System.Windows.Forms.Label
    Friend WithEvents frESpecial As System.Windows.Forms.Panel
    Friend WithEvents EspMes As System.Windows.Forms.NumericUpDown
    Friend WithEvents EspAno As System.Windows.Forms.NumericUpDown
    Friend WithEvents frNormal As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents AoDia As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents DoDia As System.Windows.Forms.DateTimePicker
    Friend WithEvents btMais As System.Windows.Forms.Button
    Friend WithEvents btMenos As System.Windows.Forms.Button
    Friend WithEvents Editor As System.Windows.Forms.RichTextBox
    Friend WithEvents ChkParcial As System.Windows.Forms.CheckBox
    Friend WithEvents bw As System.ComponentModel.BackgroundWorker
    Friend WithEvents btn_validar As System.Windows.Forms.Button
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents InfoLista As System.Windows.Forms.Label
    Friend WithEvents BarLista As System.Windows.Forms.ProgressBar
    Friend WithEvents BarSteps As System.Windows.Forms.ProgressBar
    Friend WithEvents TimerTarefa As System.Windows.Forms.Timer
    Friend WithEvents pan_Opcoes As System.Windows.Forms.Panel
    Friend WithEvents chkEmail As System.Windows.Forms.CheckBox
    Friend WithEvents chkZIP As System.Windows.Forms.CheckBox
    Friend WithEvents lblOperacao As System.Windows.Forms.Label
    Friend WithEvents NomeFile As System.Windows.Forms.Label
    Friend WithEvents MyMes As System.Windows.Forms.Label
    Friend WithEvents MyAno As System.Windows.Forms.Label
    Friend WithEvents MyShell As System.Diagnostics.Process
    Friend WithEvents chkEnvioAT As System.Windows.Forms.CheckBox
    Friend WithEvents LblMsg As System.Windows.Forms.Label
    Friend WithEvents chkTeste As System.Windows.Forms.CheckBox
    Friend WithEvents chkValidar As System.Windows.Forms.CheckBox
    Friend WithEvents BarraN As System.Windows.Forms.ProgressBar
    Friend WithEvents LblInfoP As System.Windows.Forms.Label
    Friend WithEvents lblBarraN As System.Windows.Forms.Label
    Friend WithEvents lblBarraV As System.Windows.Forms.Label
    Friend WithEvents lblBarraP As System.Windows.Forms.Label

    Sub New(ByVal sConnect As String, ByVal CodSAFT As String, ByVal sTipoSAFT As String, ByVal iAno As Long, ByVal iMes As Long, ByVal sTax As String, ByVal vleft As Integer, ByVal vTop As Integer, ByVal vWidth As Integer, ByVal vHeight As Integer)

        ' This call is required by the designer.
        InitializeComponent()
        m_Connect = sConnect
        m_LeftPai = vleft
        m_ToptPai = vTop
        m_WidthPai = vWidth
        m_HeightPai = vHeight
        ' The title shows Major.Minor.Build, and Revision is dropped.
        With My.Application.Info.Version
            m_versaoAPP = CStr(.Major) & "." & CStr(.Minor) & "." & CStr(.Build)
        End With
        m_CodAPP = CodSAFT
        ' The comparison is case-sensitive. Only "CTB" selects accounting and keeps sTax; every
        ' other code produces an invoicing file.
        If CodSAFT = "CTB" Then
            Text = "SAF-T (PT 1.04_01) Contabilidade v" & m_versaoAPP
            TypeFile = TipoDeFicheiroSAFT.Contabilidade
            m_Taxonomia = sTax
            m_SaftFacturacao = False

        Else
            m_Taxonomia = ""
            TypeFile = TipoDeFicheiroSAFT.Facturacao
            ' The type code is compared case-insensitively. It must not be Nothing when CodSAFT is
            ' not "CTB", or ToUpper throws. "V" and "VE" both exclude receipts and produce a
            ' monthly summary; "R" is both a monthly summary and self-billing.
            bExcluirRecibos = sTipoSAFT.ToUpper = "V" Or sTipoSAFT.ToUpper = "VE"
            bResumoMensal = sTipoSAFT.ToUpper = "S" Or sTipoSAFT.ToUpper = "V" Or sTipoSAFT.ToUpper = "R" Or sTipoSAFT.ToUpper = "SE" Or sTipoSAFT.ToUpper = "VE"
            bAutoFacturacao = sTipoSAFT.ToUpper = "A" Or sTipoSAFT.ToUpper = "R"
            bLigaEspecial = sTipoSAFT.ToUpper = "VE" Or sTipoSAFT.ToUpper = "SE" Or sTipoSAFT.ToUpper = "NE"
            m_SaftFacturacao = True
            If bResumoMensal Then
                If bAutoFacturacao Then
                    Text = "Gestão Cyraren - " & "Vendas/Autofaturação v" & m_versaoAPP
                Else
                    Text = "Gestão Cyraren - " & "Exportar Vendas v" & m_versaoAPP
                End If
            Else
                If bAutoFacturacao Then
                    Text = "SAF-T (PT 1.04_01) " & "Autofacturação v" & m_versaoAPP
                Else
                    Text = "SAF-T (PT 1.04_01) " & "Facturação v" & m_versaoAPP
                End If
            End If
        End If
        ' This is the default output folder; Iniciar replaces it when the database supplies a
        ' path.
        sPathFile = My.Application.Info.DirectoryPath
        iAnoSugerido = iAno
        iMesSugerido = iMes
        If bResumoMensal Then
            lblEmpresa.BackColor = lblcor.BackColor
            lblAno.BackColor = lblcor.BackColor
            lblMes.BackColor = lblcor.BackColor
            lblProcesso.BackColor = lblcor.BackColor
            lbldata.BackColor = lblcor.BackColor
            btn_Saft.BackColor = lblcor.BackColor
            btn_validar.BackColor = lblcor.BackColor
            btn_Close.BackColor = lblcor.BackColor
            btn_File.BackColor = lblcor.BackColor
            frESpecial.BackColor = lblcor.BackColor
        End If
        ' Both panels sit at lbldata's position, and only the one for the current mode is made
        ' visible.
        With lbldata
            frESpecial.Left = .Left
            frESpecial.Top = .Top
            frNormal.Left = .Left
            frNormal.Top = .Top
        End With
        ' The start date is fixed for accounting, since Iniciar sets it from the accounting year.
        DoDia.Enabled = CodSAFT <> "CTB"
        ChkParcial.Visible = CodSAFT = "CTB"
        ' Moving the year through two different values before the suggested one makes at least one
        ' value change happen, so ValueChanged handlers run even when the suggested year equals
        ' the control's current value. NumericUpDown throws if a value falls outside
        ' Minimum..Maximum, so iAnoSugerido must fit that range.
        EspAno.Value = 1999
        EspAno.Value = 2000
        EspAno.Value = iAnoSugerido
        ' Same sequence as the year: at least one change always occurs, and iMesSugerido must be
        ' within the control's range.
        EspMes.Value = 1
        EspMes.Value = 2
        EspMes.Value = iMesSugerido
        frESpecial.Visible = bResumoMensal
        frNormal.Visible = Not bResumoMensal
        LblMsg.Text = ""
        EspAno.Enabled = False
        EspMes.Enabled = False

        chkEnvioAT.Checked = False


        chkValidar.Visible = False
        chkTeste.Visible = False
        Return
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Iniciar re-enables these buttons once setup has run.
        btn_Close.Enabled = False
        btn_File.Enabled = False
        btn_Saft.Enabled = False
        ' A sum of zero, as when all four values are 0, keeps the designer position. Otherwise the
        ' form is centred over the given rectangle: Left 100, width 800 and a form 400 wide give
        ' Left = 100 + 400 \ 2 = 300.
        If m_LeftPai + m_ToptPai + m_WidthPai + m_HeightPai <> 0 Then
            Left = m_LeftPai + (m_WidthPai - Width) \ 2
            Top = m_ToptPai + (m_HeightPai - Height) \ 2
        End If
        Tm_Load.Enabled = True
    End Sub
    Private Sub frmSAFT_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' bWorkNow blocks closing while work is in progress; Iniciar resets it to False.
        If bWorkNow Then e.Cancel = True
    End Sub
    Private Sub Iniciar()
        Dim bOK As Boolean = True
        dados = New ClsRead(m_Connect, m_CodAPP, sPathFile)
        ' Every code other than "FACT" shows the end date as month and year only.
        If m_CodAPP <> "FACT" Then
            AoDia.Format = DateTimePickerFormat.Custom
            AoDia.CustomFormat = "MM-yyyy"
        End If


        With dados
            .Sempre = False
            Dim EmpresaInfo As Boolean = .GetDados()
            If EmpresaInfo Then
                lblEmpresa.Text = .Empresa
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Morada
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Cidade
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .CPostal
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Pais
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & "NIPC:" & .NIF
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & CStr(IIf(.TipoSistema = 0, "Sistema Unico/Centralizado", "Estabelecimento:" & .Estabelecimento))
                ' An empty path from the database keeps the application directory set in the
                ' constructor.
                If .PathFile.Length > 0 Then
                    sPathFile = .PathFile
                End If
                EmpresaNIF = .NIF

                ' An open connection carries only one open data reader unless MARS is enabled in
                ' the connection string, so separate connections let several readers stay open at
                ' once. Any failure here sets bOK to False, which disables btn_Saft and btn_File
                ' further down.
                Try
                    m_Conn = New SqlConnection(m_Connect)
                    m_Conn.Open()
                    m_ConnLin = New SqlConnection(m_Connect)
                    m_ConnLin.Open()
                    m_ConnPag = New SqlConnection(m_Connect)
                    m_ConnPag.Open()
                    m_ConnProc = New SqlConnection(m_Connect)
                    m_ConnProc.Open()

                    With ListaDocs
                        ' Clear removes the columns as well as the items, so the three columns are
                        ' rebuilt here and a repeated call does not duplicate them.
                        .Clear()
                        Dim c1 As ColumnHeader = New ColumnHeader()
                        c1.Text = "Código"
                        c1.Width = 50
                        c1.TextAlign = HorizontalAlignment.Left
                        .Columns.Add(c1)

                        c1 = New ColumnHeader()
                        c1.Text = "Designação"
                        c1.Width = 170
                        c1.TextAlign = HorizontalAlignment.Left
                        .Columns.Add(c1)

                        c1 = New ColumnHeader()
                        c1.Text = "SAFT"
                        c1.Width = 80
                        c1.TextAlign = HorizontalAlignment.Left
                        .Columns.Add(c1)

                        If TypeFile = TipoDeFicheiroSAFT.Contabilidade Then
                            lblEmpresa.Text = lblEmpresa.Text & vbCrLf & "ANO:" & CStr(dados.AnoCTB)
                            ' Accounting always starts on 1 January of the accounting year read
                            ' from the database.
                            DoDia.Value = DateSerial(dados.AnoCTB, 1, 1)
                            LoadDocumentosCTB()
                        Else
                            If Not bResumoMensal Then
                                ' The range runs from 1 January of the suggested year to the last
                                ' day of the suggested month; month 3 gives January through March.
                                DoDia.Value = DateSerial(iAnoSugerido, 1, 1)
                                AoDia.Value = LastDayMonth(iAnoSugerido, iMesSugerido)
                            End If
                            LoadDocumentosFact()
                        End If

                    End With
                Catch ex As SqlException
                    lblEmpresa.Text = "Abrir Ligação:" & ex.Message
                    bOK = False
                Catch ex As Exception
                    lblEmpresa.Text = "Ligar:" & ex.Message
                    bOK = False
                End Try
                chkEmail.Checked = .EnviaEmail
                chkEmail.Enabled = .EnviaEmail
                chkZIP.Checked = .FazZip
                chkZIP.Enabled = .FazZip
                ' Sending to the tax authority is offered only for monthly summaries and only when
                ' the company is configured for it.
                chkEnvioAT.Checked = bResumoMensal And .EnviaAutoAT
                chkEnvioAT.Enabled = bResumoMensal And .EnviaAutoAT
            Else
                chkZIP.Checked = False
                chkZIP.Enabled = False
                chkEnvioAT.Checked = False
                chkEnvioAT.Enabled = False
                chkEmail.Checked = False
                chkEmail.Enabled = False
                lblEmpresa.Text = .Mensagem
                bOK = False
            End If
            If bResumoMensal Then
                btn_validar.Visible = False
                ' Widens btn_Saft into the space of the hidden validate button, stopping 5 pixels
                ' short of its right edge. Saft.Left 10 and validar at Left 200, width 100 give a
                ' width of 285.
                btn_Saft.Width = btn_validar.Width + btn_validar.Left - btn_Saft.Left - 5
                If bAutoFacturacao Then
                    NomeFile.Text = sPathFile & "\VENDAS-AT_AF_$$$_" & Format(iAnoSugerido, "0000") & "_" & Format(iMesSugerido, "00") & ".xml"
                Else
                    ' Spaces are removed from the NIF and the establishment is trimmed. Format
                    ' pads the year to four digits and the month to two, so month 3 becomes
                    ' "_03.xml".
                    NomeFile.Text = sPathFile & "\VENDAS-AT_" & Replace(dados.NIF, " ", "") & "_" & dados.Estabelecimento.Trim() & "_" & Format(iAnoSugerido, "0000") & "_" & Format(iMesSugerido, "00") & ".xml"
                End If
                btn_Saft.Enabled = bOK
                If dados.EnviaAutoAT Or dados.EnviaEmail Then
                    btn_Saft.Text = "Gerar e enviar ficheiro Mensal de vendas"
                Else
                    btn_Saft.Text = "Gerar o ficheiro Mensal de vendas"
                End If
                chkEnvioAT.Checked = dados.EnviaAutoAT
                LblMsg.Text = ObterUltimoEnvioAT()
            Else
                If bAutoFacturacao Then
                    NomeFile.Text = sPathFile & "\SAFT_AF_$$$_" & Format(iAnoSugerido, "0000") & ".xml"
                Else
                    NomeFile.Text = sPathFile & "\SAFT_" & Replace(dados.NIF, " ", "") & "_" & dados.Estabelecimento.Trim() & "_" & Format(iAnoSugerido, "0000") & ".xml"
                End If
                btn_Saft.Enabled = bOK
            End If
        End With
        btn_File.Enabled = True
        btn_Close.Enabled = True
        ' Without company data or connections there is nothing to export, so btn_File follows bOK
        ' while btn_Close always stays usable.
        If bOK = False Then
            btn_File.Enabled = False
        Else
            btn_File.Enabled = True
        End If
        btn_validar.Enabled = False
        bParcial = False

        If bResumoMensal Then
            EspMes.Focus()
        Else
            AoDia.Focus()
        End If
        bInterrompe = False
        bWorkNow = False
    End Sub

    Private Sub LoadDocumentosFact()

        Dim dr As SqlDataReader = Nothing
        Dim ConstrString As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(m_Connect)

        ' The builder returns the default for a known key when the connection string omits it, so
        ' commands reuse the connect timeout. With no setting that is 15 seconds; a value of 0
        ' means commands never time out.
        Dim Timer As Integer = "" & ConstrString("Connect Timeout")
        Dim myCmd As SqlCommand = m_Conn.CreateCommand
        Dim CodDoc As String = ""
        Dim DesgDoc As String = ""
        Dim TipoSaft As String = ""
        Dim InList = New String(1) {}


        ' The SAFT column only labels SAFTTipoDoc values. Codes missing from the CASE show an
        ' empty label, so the CASE and the IN lists below must be kept in step.
        Dim sSql As String = "SELECT CodTipoDoc as Codigo, DesTipoDoc as Designacao, " &
                            " CASE T.SAFTTipoDoc " &
                             " WHEN 1 THEN 'Fatura' " &
                             " WHEN 19 THEN 'Fatura Simplificada' " &
                             " WHEN 27 THEN 'Fatura/Recibo' " &
                             " WHEN 24 THEN 'AutoFT - Fatura' " &
                             " WHEN 25 THEN 'AutoFT - N.Crédito' " &
                             " WHEN 2 THEN 'Nota de Débito' " &
                             " WHEN 3 THEN 'Ali.Imobilizado' " &
                             " WHEN 4 THEN 'Nota de Crédito' " &
                             " WHEN 5 THEN 'Talão de Devolução' " &
                             " WHEN 6 THEN 'Devolução Imobilizado' " &
                             " WHEN 7 THEN 'Venda a Dinheiro' " &
                             " WHEN 12 THEN 'Guia Transporte' " &
                             " WHEN 13 THEN 'Guia Remessa' " &
                             " WHEN 28 THEN 'Conf. Mercadorias' " &
                             " WHEN 29 THEN 'Fatura Consignação' " &
                             " WHEN 30 THEN 'Crédito Consignação' " &
                             " WHEN 31 THEN 'Nota de Encomenda' " &
                             " WHEN 32 THEN 'Orçamento' " &
                             " WHEN 33 THEN 'Fatura Pro-Forma' " &
                             " WHEN 34 THEN 'Consulta de Mesa' " &
                             " WHEN 35 THEN 'Folha de Obra' " &
                             " WHEN 36 THEN 'Outros' " &
                             " WHEN 8 THEN 'Talão de Venda'" &
                            " ELSE ''" &
                             " END AS SAFT " &
                            " FROM TipoDocumento AS T "
        ' Normal invoicing lists only types with DestTipoDoc 1. Self-billing lists only
        ' DestTipoDoc 2 with codes 24 and 25. Both require TipoCCDoc > 0.
        If Not bAutoFacturacao Then
            sSql = sSql & " WHERE DestTipoDoc = 1 AND ( " &
                         " TipoCCDoc > 0 " &
                         " AND SAFTTipoDoc IN ( 1,2,3,4,5,6,7,8,19,27,28,29,30,31,32,33,34,35,36 ) ) "
        Else
            sSql = sSql & " WHERE DestTipoDoc = 2 AND ( " &
                         " TipoCCDoc > 0 " &
                         " AND SAFTTipoDoc IN ( 24, 25 ) ) "
        End If

        Try
            myCmd.CommandText = sSql
            myCmd.CommandTimeout = Timer
            myCmd.CommandType = CommandType.Text
            dr = myCmd.ExecuteReader
            Dim LstVitm As ListViewItem = Nothing
            Dim itmD As ListViewItem.ListViewSubItem = Nothing
            While dr.Read()
                ' Concatenating with "" turns a DBNull column into an empty string instead of
                ' throwing.
                CodDoc = CStr("" & dr.GetValue(dr.GetOrdinal("Codigo"))) & ""
                DesgDoc = CStr("" & dr.GetValue(dr.GetOrdinal("Designacao"))) & ""
                TipoSaft = CStr("" & dr.GetValue(dr.GetOrdinal("SAFT"))) & ""

                LstVitm = New ListViewItem()
                LstVitm.Text = CodDoc
                itmD = New ListViewItem.ListViewSubItem
                itmD.Text = DesgDoc
                LstVitm.SubItems.Add(itmD)
                itmD = New ListViewItem.ListViewSubItem
                itmD.Text = TipoSaft
                LstVitm.SubItems.Add(itmD)

                ListaDocs.Items.Add(LstVitm)

            End While
            ' m_Conn is shared, and an open reader on it blocks any further command on that
            ' connection until it is closed.
            dr.Close()
        Catch ex As Exception
            ' Errors are appended to the company text rather than raised, so the list may stay
            ' partly filled.
            lblEmpresa.Text = lblEmpresa.Text & vbCrLf & "ERRO: " & ex.Message
        End Try

    End Sub

End Class
