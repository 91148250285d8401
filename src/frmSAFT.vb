Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Xml

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Connection string passed to the constructor. Iniciar gives it to ClsRead and opens four
    ''' SqlConnections with it, and LoadDocumentosFact reads its Connect Timeout to use as the
    ''' command timeout.
    ''' </summary>
    Dim m_Connect As String
    ''' <summary>
    ''' Set once in the constructor: Contabilidade only when CodSAFT is exactly "CTB", Facturacao
    ''' for every other code. Iniciar uses it to choose the accounting or the invoicing document
    ''' list and start date.
    ''' </summary>
    Private TypeFile As TipoDeFicheiroSAFT

    ''' <summary>
    ''' Created in Iniciar. It supplies the company details, the output path, the e-mail, ZIP and
    ''' tax-authority flags, and the accounting year used as the start date.
    ''' </summary>
    Dim dados As ClsRead

    ''' <summary>
    ''' All four connections are opened in Iniciar on the same connection string. m_Conn is the one
    ''' LoadDocumentosFact runs its document-type query on.
    ''' </summary>
    Dim m_Conn As SqlConnection
    Dim m_ConnLin As SqlConnection
    Dim m_ConnPag As SqlConnection
    Dim m_ConnProc As SqlConnection

    ''' <summary>
    ''' Compared case-sensitively with "CTB" in the constructor and with "FACT" in Iniciar, and
    ''' handed to ClsRead.
    ''' </summary>
    Dim m_CodAPP As String
    Dim m_TotalErros As Integer
    Dim m_MensagemFinal As String
    Dim m_GerouComErros As Boolean
    Dim m_ErroEnvioAT As Boolean
    ''' <summary>
    ''' False only for the "CTB" code and True for every invoicing variant, so it always mirrors
    ''' TypeFile.
    ''' </summary>
    Dim m_SaftFacturacao As Boolean

    Dim sDataInf As String
    Dim sDataSup As String
    Dim dDataInf As Date
    Dim dDataSup As Date
    ''' <summary>
    ''' True for the type codes S, V, R, SE and VE. It selects the month/year panel, the green
    ''' colouring, the monthly file name, the sales button captions and whether sending to the tax
    ''' authority can be offered.
    ''' </summary>
    Dim bResumoMensal As Boolean
    ''' <summary>
    ''' True for type codes A and R. It switches the document query to DestTipoDoc 2 with codes 24
    ''' and 25, and the file name to the "_AF_$$$_" form.
    ''' </summary>
    Dim bAutoFacturacao As Boolean
    ''' <summary>
    ''' True only for type codes V and VE. Both of these are also monthly summaries.
    ''' </summary>
    Dim bExcluirRecibos As Boolean
    ''' <summary>
    ''' True for type codes VE, SE and NE. NE sets only this flag, so it still produces a full
    ''' invoicing file rather than a monthly summary.
    ''' </summary>
    Dim bLigaEspecial As Boolean
    ''' <summary>
    ''' The suggested month and year come straight from the constructor. They feed the
    ''' NumericUpDowns, the default date range and the output file name, so they must fit the
    ''' controls' ranges of 1..12 and 1990..2100.
    ''' </summary>
    Dim iMesSugerido As Long
    Dim iAnoSugerido As Long
    ''' <summary>
    ''' Output folder. It starts as the application directory and Iniciar replaces it only when the
    ''' database returns a non-empty path. Both the ClsRead instance and the file name shown in
    ''' NomeFile are built from it.
    ''' </summary>
    Dim sPathFile As String
    ''' <summary>
    ''' Iniciar resets this to False every time it runs.
    ''' </summary>
    Dim bParcial As Boolean
    ''' <summary>
    ''' Copied from dados.NIF once company data has been read.
    ''' </summary>
    Dim EmpresaNIF As String

    ''' <summary>
    ''' Major.Minor.Build string that the constructor appends to every window title variant.
    ''' </summary>
    Dim m_versaoAPP As String
    ''' <summary>
    ''' Holds sTax only for the "CTB" code and is empty for invoicing.
    ''' </summary>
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
    ''' <summary>
    ''' Rectangle of the calling window, used in frmSAFT_Load to centre this form over it. When all
    ''' four values add up to zero, the designer position is kept.
    ''' </summary>
    Dim m_LeftPai As Integer
    Dim m_TopPai As Integer
    Dim m_WidthPai As Integer
    Dim m_HeightPai As Integer

    ''' <summary>
    ''' Iniciar clears both flags as its last step. While bWorkNow is True, frmSAFT_FormClosing
    ''' cancels every attempt to close the form.
    ''' </summary>
    Dim bInterrompe As Boolean
    Dim bWorkNow As Boolean

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.BarraP = New System.Windows.Forms.ProgressBar
        Me.oSaveFile = New System.Windows.Forms.SaveFileDialog
        Me.btn_Saft = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblAno = New System.Windows.Forms.Label
        Me.lblMes = New System.Windows.Forms.Label
        Me.btn_Close = New System.Windows.Forms.Button
        Me.btn_File = New System.Windows.Forms.Button
        Me.p_base = New System.Windows.Forms.Panel
        Me.lblEmpresa = New System.Windows.Forms.Label
        Me.Tm_Load = New System.Windows.Forms.Timer(Me.components)
        Me.BarraV = New System.Windows.Forms.ProgressBar
        Me.ListaDocs = New System.Windows.Forms.ListView
        Me.Codigo = New System.Windows.Forms.ColumnHeader
        Me.Designação = New System.Windows.Forms.ColumnHeader
        Me.SAFT = New System.Windows.Forms.ColumnHeader
        Me.Info = New System.Windows.Forms.TextBox
        Me.lblProcesso = New System.Windows.Forms.Label
        Me.Ajuda = New System.Windows.Forms.HelpProvider
        Me.Label5 = New System.Windows.Forms.Label
        Me.lbldata = New System.Windows.Forms.Label
        Me.lblcor = New System.Windows.Forms.Label
        Me.frESpecial = New System.Windows.Forms.Panel
        Me.MyMes = New System.Windows.Forms.Label
        Me.MyAno = New System.Windows.Forms.Label
        Me.btMais = New System.Windows.Forms.Button
        Me.btMenos = New System.Windows.Forms.Button
        Me.EspMes = New System.Windows.Forms.NumericUpDown
        Me.EspAno = New System.Windows.Forms.NumericUpDown
        Me.frNormal = New System.Windows.Forms.Panel
        Me.ChkParcial = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.AoDia = New System.Windows.Forms.DateTimePicker
        Me.Label3 = New System.Windows.Forms.Label
        Me.DoDia = New System.Windows.Forms.DateTimePicker
        Me.Editor = New System.Windows.Forms.RichTextBox
        Me.bw = New System.ComponentModel.BackgroundWorker
        Me.btn_validar = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.BarSteps = New System.Windows.Forms.ProgressBar
        Me.BarLista = New System.Windows.Forms.ProgressBar
        Me.InfoLista = New System.Windows.Forms.Label
        Me.TimerTarefa = New System.Windows.Forms.Timer(Me.components)
        Me.pan_Opcoes = New System.Windows.Forms.Panel
        Me.chkValidar = New System.Windows.Forms.CheckBox
        Me.chkTeste = New System.Windows.Forms.CheckBox
        Me.chkEnvioAT = New System.Windows.Forms.CheckBox
        Me.chkEmail = New System.Windows.Forms.CheckBox
        Me.chkZIP = New System.Windows.Forms.CheckBox
        Me.lblOperacao = New System.Windows.Forms.Label
        Me.NomeFile = New System.Windows.Forms.Label
        Me.MyShell = New System.Diagnostics.Process
        Me.LblMsg = New System.Windows.Forms.Label
        Me.BarraN = New System.Windows.Forms.ProgressBar
        Me.LblInfoP = New System.Windows.Forms.Label
        Me.lblBarraN = New System.Windows.Forms.Label
        Me.lblBarraV = New System.Windows.Forms.Label
        Me.lblBarraP = New System.Windows.Forms.Label
        Me.p_base.SuspendLayout()
        Me.frESpecial.SuspendLayout()
        CType(Me.EspMes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EspAno, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.frNormal.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.pan_Opcoes.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(320, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Empresa"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'p_base
        '
        Me.p_base.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.p_base.Controls.Add(Me.lblEmpresa)
        Me.p_base.Location = New System.Drawing.Point(8, 28)
        Me.p_base.Name = "p_base"
        Me.p_base.Size = New System.Drawing.Size(320, 156)
        Me.p_base.TabIndex = 1
        '
        'lblEmpresa
        '
        Me.lblEmpresa.Location = New System.Drawing.Point(4, 4)
        Me.lblEmpresa.Name = "lblEmpresa"
        Me.lblEmpresa.Size = New System.Drawing.Size(310, 146)
        Me.lblEmpresa.TabIndex = 0
        Me.lblEmpresa.Text = "..."
        '
        'pan_Opcoes
        '
        Me.pan_Opcoes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pan_Opcoes.Controls.Add(Me.chkValidar)
        Me.pan_Opcoes.Controls.Add(Me.chkTeste)
        Me.pan_Opcoes.Controls.Add(Me.chkEnvioAT)
        Me.pan_Opcoes.Controls.Add(Me.chkEmail)
        Me.pan_Opcoes.Controls.Add(Me.chkZIP)
        Me.pan_Opcoes.Location = New System.Drawing.Point(8, 192)
        Me.pan_Opcoes.Name = "pan_Opcoes"
        Me.pan_Opcoes.Size = New System.Drawing.Size(320, 76)
        Me.pan_Opcoes.TabIndex = 2
        '
        'chkZIP
        '
        Me.chkZIP.Location = New System.Drawing.Point(8, 4)
        Me.chkZIP.Name = "chkZIP"
        Me.chkZIP.Size = New System.Drawing.Size(146, 22)
        Me.chkZIP.TabIndex = 0
        Me.chkZIP.Text = "Compactar (ZIP)"
        Me.chkZIP.UseVisualStyleBackColor = True
        '
        'chkEmail
        '
        Me.chkEmail.Location = New System.Drawing.Point(160, 4)
        Me.chkEmail.Name = "chkEmail"
        Me.chkEmail.Size = New System.Drawing.Size(150, 22)
        Me.chkEmail.TabIndex = 1
        Me.chkEmail.Text = "Enviar por e-mail"
        Me.chkEmail.UseVisualStyleBackColor = True
        '
        'chkEnvioAT
        '
        Me.chkEnvioAT.Location = New System.Drawing.Point(8, 26)
        Me.chkEnvioAT.Name = "chkEnvioAT"
        Me.chkEnvioAT.Size = New System.Drawing.Size(146, 22)
        Me.chkEnvioAT.TabIndex = 2
        Me.chkEnvioAT.Text = "Enviar para a AT"
        Me.chkEnvioAT.UseVisualStyleBackColor = True
        '
        'chkTeste
        '
        Me.chkTeste.Location = New System.Drawing.Point(8, 48)
        Me.chkTeste.Name = "chkTeste"
        Me.chkTeste.Size = New System.Drawing.Size(146, 22)
        Me.chkTeste.TabIndex = 3
        Me.chkTeste.Text = "Teste"
        Me.chkTeste.UseVisualStyleBackColor = True
        '
        'chkValidar
        '
        Me.chkValidar.Location = New System.Drawing.Point(160, 48)
        Me.chkValidar.Name = "chkValidar"
        Me.chkValidar.Size = New System.Drawing.Size(150, 22)
        Me.chkValidar.TabIndex = 4
        Me.chkValidar.Text = "Só validar"
        Me.chkValidar.UseVisualStyleBackColor = True
        '
        'lblAno
        '
        Me.lblAno.Location = New System.Drawing.Point(340, 8)
        Me.lblAno.Name = "lblAno"
        Me.lblAno.Size = New System.Drawing.Size(412, 18)
        Me.lblAno.TabIndex = 3
        Me.lblAno.Text = "Período"
        Me.lblAno.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbldata
        '
        Me.lbldata.Location = New System.Drawing.Point(340, 28)
        Me.lbldata.Name = "lbldata"
        Me.lbldata.Size = New System.Drawing.Size(412, 62)
        Me.lbldata.TabIndex = 4
        '
        'frNormal
        '
        Me.frNormal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.frNormal.Controls.Add(Me.ChkParcial)
        Me.frNormal.Controls.Add(Me.Label2)
        Me.frNormal.Controls.Add(Me.AoDia)
        Me.frNormal.Controls.Add(Me.Label3)
        Me.frNormal.Controls.Add(Me.DoDia)
        Me.frNormal.Location = New System.Drawing.Point(340, 28)
        Me.frNormal.Name = "frNormal"
        Me.frNormal.Size = New System.Drawing.Size(412, 62)
        Me.frNormal.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 20)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Do dia:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DoDia
        '
        Me.DoDia.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.DoDia.Location = New System.Drawing.Point(76, 7)
        Me.DoDia.Name = "DoDia"
        Me.DoDia.Size = New System.Drawing.Size(130, 20)
        Me.DoDia.TabIndex = 1
        '
        'ChkParcial
        '
        Me.ChkParcial.Location = New System.Drawing.Point(220, 6)
        Me.ChkParcial.Name = "ChkParcial"
        Me.ChkParcial.Size = New System.Drawing.Size(100, 22)
        Me.ChkParcial.TabIndex = 2
        Me.ChkParcial.Text = "Parcial"
        Me.ChkParcial.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 33)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 20)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Ao dia:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AoDia
        '
        Me.AoDia.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.AoDia.Location = New System.Drawing.Point(76, 33)
        Me.AoDia.Name = "AoDia"
        Me.AoDia.Size = New System.Drawing.Size(130, 20)
        Me.AoDia.TabIndex = 4
        '
        'frESpecial
        '
        Me.frESpecial.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.frESpecial.Controls.Add(Me.MyMes)
        Me.frESpecial.Controls.Add(Me.MyAno)
        Me.frESpecial.Controls.Add(Me.btMais)
        Me.frESpecial.Controls.Add(Me.btMenos)
        Me.frESpecial.Controls.Add(Me.EspMes)
        Me.frESpecial.Controls.Add(Me.EspAno)
        Me.frESpecial.Location = New System.Drawing.Point(340, 28)
        Me.frESpecial.Name = "frESpecial"
        Me.frESpecial.Size = New System.Drawing.Size(412, 62)
        Me.frESpecial.TabIndex = 6
        Me.frESpecial.Visible = False
        '
        'btMenos
        '
        Me.btMenos.Location = New System.Drawing.Point(8, 8)
        Me.btMenos.Name = "btMenos"
        Me.btMenos.Size = New System.Drawing.Size(36, 44)
        Me.btMenos.TabIndex = 0
        Me.btMenos.Text = "<"
        Me.btMenos.UseVisualStyleBackColor = True
        '
        'EspAno
        '
        Me.EspAno.Location = New System.Drawing.Point(52, 8)
        Me.EspAno.Maximum = New Decimal(New Integer() {2100, 0, 0, 0})
        Me.EspAno.Minimum = New Decimal(New Integer() {1990, 0, 0, 0})
        Me.EspAno.Name = "EspAno"
        Me.EspAno.Size = New System.Drawing.Size(80, 20)
        Me.EspAno.TabIndex = 1
        Me.EspAno.Value = New Decimal(New Integer() {2000, 0, 0, 0})
        '
        'EspMes
        '
        Me.EspMes.Location = New System.Drawing.Point(140, 8)
        Me.EspMes.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.EspMes.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.EspMes.Name = "EspMes"
        Me.EspMes.Size = New System.Drawing.Size(56, 20)
        Me.EspMes.TabIndex = 2
        Me.EspMes.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btMais
        '
        Me.btMais.Location = New System.Drawing.Point(204, 8)
        Me.btMais.Name = "btMais"
        Me.btMais.Size = New System.Drawing.Size(36, 44)
        Me.btMais.TabIndex = 3
        Me.btMais.Text = ">"
        Me.btMais.UseVisualStyleBackColor = True
        '
        'MyMes
        '
        Me.MyMes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.MyMes.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MyMes.Location = New System.Drawing.Point(252, 8)
        Me.MyMes.Name = "MyMes"
        Me.MyMes.Size = New System.Drawing.Size(50, 44)
        Me.MyMes.TabIndex = 4
        Me.MyMes.Text = "1"
        Me.MyMes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MyAno
        '
        Me.MyAno.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.MyAno.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MyAno.Location = New System.Drawing.Point(310, 8)
        Me.MyAno.Name = "MyAno"
        Me.MyAno.Size = New System.Drawing.Size(90, 44)
        Me.MyAno.TabIndex = 5
        Me.MyAno.Text = "2000"
        Me.MyAno.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMes
        '
        Me.lblMes.Location = New System.Drawing.Point(340, 98)
        Me.lblMes.Name = "lblMes"
        Me.lblMes.Size = New System.Drawing.Size(412, 18)
        Me.lblMes.TabIndex = 7
        Me.lblMes.Text = "Tipos de documento"
        Me.lblMes.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ListaDocs
        '
        Me.ListaDocs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Codigo, Me.Designação, Me.SAFT})
        Me.ListaDocs.FullRowSelect = True
        Me.ListaDocs.GridLines = True
        Me.ListaDocs.HideSelection = False
        Me.ListaDocs.Location = New System.Drawing.Point(340, 118)
        Me.ListaDocs.Name = "ListaDocs"
        Me.ListaDocs.Size = New System.Drawing.Size(412, 150)
        Me.ListaDocs.TabIndex = 8
        Me.ListaDocs.UseCompatibleStateImageBehavior = False
        Me.ListaDocs.View = System.Windows.Forms.View.Details
        '
        'Codigo
        '
        Me.Codigo.Text = "Código"
        Me.Codigo.Width = 60
        '
        'Designação
        '
        Me.Designação.Text = "Designação"
        Me.Designação.Width = 220
        '
        'SAFT
        '
        Me.SAFT.Text = "SAFT"
        Me.SAFT.Width = 110
        '
        'LblMsg
        '
        Me.LblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblMsg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LblMsg.ForeColor = System.Drawing.Color.Navy
        Me.LblMsg.Location = New System.Drawing.Point(8, 276)
        Me.LblMsg.Name = "LblMsg"
        Me.LblMsg.Size = New System.Drawing.Size(744, 22)
        Me.LblMsg.TabIndex = 9
        Me.LblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 306)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 24)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Ficheiro:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'NomeFile
        '
        Me.NomeFile.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.NomeFile.Location = New System.Drawing.Point(76, 306)
        Me.NomeFile.Name = "NomeFile"
        Me.NomeFile.Size = New System.Drawing.Size(548, 24)
        Me.NomeFile.TabIndex = 11
        Me.NomeFile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btn_File
        '
        Me.btn_File.Location = New System.Drawing.Point(632, 305)
        Me.btn_File.Name = "btn_File"
        Me.btn_File.Size = New System.Drawing.Size(120, 26)
        Me.btn_File.TabIndex = 12
        Me.btn_File.Text = "Ficheiro..."
        Me.btn_File.UseVisualStyleBackColor = True
        '
        'lblProcesso
        '
        Me.lblProcesso.Location = New System.Drawing.Point(8, 338)
        Me.lblProcesso.Name = "lblProcesso"
        Me.lblProcesso.Size = New System.Drawing.Size(744, 18)
        Me.lblProcesso.TabIndex = 13
        Me.lblProcesso.Text = "Processamento"
        Me.lblProcesso.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblInfoP
        '
        Me.LblInfoP.Location = New System.Drawing.Point(8, 360)
        Me.LblInfoP.Name = "LblInfoP"
        Me.LblInfoP.Size = New System.Drawing.Size(214, 20)
        Me.LblInfoP.TabIndex = 14
        Me.LblInfoP.Text = "..."
        Me.LblInfoP.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BarraP
        '
        Me.BarraP.Location = New System.Drawing.Point(228, 360)
        Me.BarraP.Name = "BarraP"
        Me.BarraP.Size = New System.Drawing.Size(424, 20)
        Me.BarraP.TabIndex = 15
        '
        'lblBarraP
        '
        Me.lblBarraP.Location = New System.Drawing.Point(658, 360)
        Me.lblBarraP.Name = "lblBarraP"
        Me.lblBarraP.Size = New System.Drawing.Size(94, 20)
        Me.lblBarraP.TabIndex = 16
        Me.lblBarraP.Text = "... "
        Me.lblBarraP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblOperacao
        '
        Me.lblOperacao.Location = New System.Drawing.Point(8, 384)
        Me.lblOperacao.Name = "lblOperacao"
        Me.lblOperacao.Size = New System.Drawing.Size(214, 44)
        Me.lblOperacao.TabIndex = 17
        Me.lblOperacao.Text = "..."
        '
        'BarraV
        '
        Me.BarraV.Location = New System.Drawing.Point(228, 384)
        Me.BarraV.Name = "BarraV"
        Me.BarraV.Size = New System.Drawing.Size(424, 20)
        Me.BarraV.TabIndex = 18
        '
        'lblBarraV
        '
        Me.lblBarraV.Location = New System.Drawing.Point(658, 384)
        Me.lblBarraV.Name = "lblBarraV"
        Me.lblBarraV.Size = New System.Drawing.Size(94, 20)
        Me.lblBarraV.TabIndex = 19
        Me.lblBarraV.Text = "... "
        Me.lblBarraV.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BarraN
        '
        Me.BarraN.Location = New System.Drawing.Point(228, 408)
        Me.BarraN.Name = "BarraN"
        Me.BarraN.Size = New System.Drawing.Size(424, 20)
        Me.BarraN.TabIndex = 20
        '
        'lblBarraN
        '
        Me.lblBarraN.Location = New System.Drawing.Point(658, 408)
        Me.lblBarraN.Name = "lblBarraN"
        Me.lblBarraN.Size = New System.Drawing.Size(94, 20)
        Me.lblBarraN.TabIndex = 21
        Me.lblBarraN.Text = "... "
        Me.lblBarraN.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.BarSteps)
        Me.Panel3.Controls.Add(Me.BarLista)
        Me.Panel3.Controls.Add(Me.InfoLista)
        Me.Panel3.Location = New System.Drawing.Point(8, 434)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(744, 50)
        Me.Panel3.TabIndex = 22
        '
        'InfoLista
        '
        Me.InfoLista.Location = New System.Drawing.Point(4, 4)
        Me.InfoLista.Name = "InfoLista"
        Me.InfoLista.Size = New System.Drawing.Size(210, 40)
        Me.InfoLista.TabIndex = 0
        Me.InfoLista.Text = "Compactação (ficheiros / bytes)"
        Me.InfoLista.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BarLista
        '
        Me.BarLista.Location = New System.Drawing.Point(219, 5)
        Me.BarLista.Name = "BarLista"
        Me.BarLista.Size = New System.Drawing.Size(424, 16)
        Me.BarLista.TabIndex = 1
        '
        'BarSteps
        '
        Me.BarSteps.Location = New System.Drawing.Point(219, 27)
        Me.BarSteps.Name = "BarSteps"
        Me.BarSteps.Size = New System.Drawing.Size(424, 16)
        Me.BarSteps.TabIndex = 2
        '
        'Info
        '
        Me.Info.BackColor = System.Drawing.SystemColors.Window
        Me.Info.Location = New System.Drawing.Point(8, 492)
        Me.Info.Multiline = True
        Me.Info.Name = "Info"
        Me.Info.ReadOnly = True
        Me.Info.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.Info.Size = New System.Drawing.Size(744, 84)
        Me.Info.TabIndex = 23
        Me.Info.WordWrap = False
        '
        'btn_Saft
        '
        Me.btn_Saft.Location = New System.Drawing.Point(8, 584)
        Me.btn_Saft.Name = "btn_Saft"
        Me.btn_Saft.Size = New System.Drawing.Size(180, 28)
        Me.btn_Saft.TabIndex = 24
        Me.btn_Saft.Text = "Gerar SAF-T"
        Me.btn_Saft.UseVisualStyleBackColor = True
        '
        'btn_validar
        '
        Me.btn_validar.Location = New System.Drawing.Point(196, 584)
        Me.btn_validar.Name = "btn_validar"
        Me.btn_validar.Size = New System.Drawing.Size(120, 28)
        Me.btn_validar.TabIndex = 25
        Me.btn_validar.Text = "Validar"
        Me.btn_validar.UseVisualStyleBackColor = True
        '
        'Editor
        '
        Me.Editor.Location = New System.Drawing.Point(340, 584)
        Me.Editor.Name = "Editor"
        Me.Editor.Size = New System.Drawing.Size(100, 28)
        Me.Editor.TabIndex = 26
        Me.Editor.TabStop = False
        Me.Editor.Text = ""
        Me.Editor.Visible = False
        '
        'lblcor
        '
        Me.lblcor.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblcor.Location = New System.Drawing.Point(448, 584)
        Me.lblcor.Name = "lblcor"
        Me.lblcor.Size = New System.Drawing.Size(100, 28)
        Me.lblcor.TabIndex = 27
        Me.lblcor.Visible = False
        '
        'btn_Close
        '
        Me.btn_Close.Location = New System.Drawing.Point(632, 584)
        Me.btn_Close.Name = "btn_Close"
        Me.btn_Close.Size = New System.Drawing.Size(120, 28)
        Me.btn_Close.TabIndex = 28
        Me.btn_Close.Text = "Fechar"
        Me.btn_Close.UseVisualStyleBackColor = True
        '
        'oSaveFile
        '
        Me.oSaveFile.DefaultExt = "xml"
        Me.oSaveFile.Filter = "Ficheiros XML(*.xml)|*.xml"
        '
        'Tm_Load
        '
        Me.Tm_Load.Interval = 100
        '
        'TimerTarefa
        '
        Me.TimerTarefa.Interval = 100
        '
        'bw
        '
        Me.bw.WorkerReportsProgress = True
        Me.bw.WorkerSupportsCancellation = True
        '
        'MyShell
        '
        Me.MyShell.SynchronizingObject = Me
        '
        'frmSAFT
        '
        Me.ClientSize = New System.Drawing.Size(760, 620)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.p_base)
        Me.Controls.Add(Me.pan_Opcoes)
        Me.Controls.Add(Me.lblAno)
        Me.Controls.Add(Me.frNormal)
        Me.Controls.Add(Me.frESpecial)
        Me.Controls.Add(Me.lbldata)
        Me.Controls.Add(Me.lblMes)
        Me.Controls.Add(Me.ListaDocs)
        Me.Controls.Add(Me.LblMsg)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.NomeFile)
        Me.Controls.Add(Me.btn_File)
        Me.Controls.Add(Me.lblProcesso)
        Me.Controls.Add(Me.LblInfoP)
        Me.Controls.Add(Me.BarraP)
        Me.Controls.Add(Me.lblBarraP)
        Me.Controls.Add(Me.lblOperacao)
        Me.Controls.Add(Me.BarraV)
        Me.Controls.Add(Me.lblBarraV)
        Me.Controls.Add(Me.BarraN)
        Me.Controls.Add(Me.lblBarraN)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Info)
        Me.Controls.Add(Me.btn_Saft)
        Me.Controls.Add(Me.btn_validar)
        Me.Controls.Add(Me.Editor)
        Me.Controls.Add(Me.lblcor)
        Me.Controls.Add(Me.btn_Close)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmSAFT"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SAF-T"
        Me.p_base.ResumeLayout(False)
        Me.frESpecial.ResumeLayout(False)
        CType(Me.EspMes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EspAno, System.ComponentModel.ISupportInitialize).EndInit()
        Me.frNormal.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.pan_Opcoes.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' These controls are declared WithEvents so that Handles clauses in the class can bind to
    ''' their events.
    ''' </summary>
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
    ''' <summary>
    ''' Runs at a 100 ms interval and is only enabled at the very end of frmSAFT_Load, after the
    ''' buttons are disabled and the form has been positioned.
    ''' </summary>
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
    ''' <summary>
    ''' Hidden label whose back colour (192, 255, 192) is the single source of the tint the
    ''' constructor applies to monthly-summary controls.
    ''' </summary>
    Friend WithEvents lblcor As System.Windows.Forms.Label
    ''' <summary>
    ''' frESpecial and frNormal have the same size as lbldata, and the constructor moves both onto
    ''' lbldata's position.
    ''' </summary>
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
    ''' <summary>
    ''' Configured in InitializeComponent to report progress and to accept cancellation.
    ''' </summary>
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
    ''' <summary>
    ''' Its SynchronizingObject is the form, so the Process raises its Exited event on the UI
    ''' thread.
    ''' </summary>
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

    ''' <summary>
    ''' sTipoSAFT is read only when CodSAFT is not "CTB", and sTax is kept only when it is. For
    ''' example, a lowercase "r" becomes "R", which sets bResumoMensal and bAutoFacturacao, leaves
    ''' bExcluirRecibos False, and gives the self-billing sales title. The last four arguments are
    ''' the caller's rectangle, used for centring when the form loads.
    ''' </summary>
    Sub New(ByVal sConnect As String, ByVal CodSAFT As String, ByVal sTipoSAFT As String, ByVal iAno As Long, ByVal iMes As Long, ByVal sTax As String, ByVal vleft As Integer, ByVal vTop As Integer, ByVal vWidth As Integer, ByVal vHeight As Integer)

        ' This call is required by the designer.
        InitializeComponent()
        m_Connect = sConnect
        m_LeftPai = vleft
        m_TopPai = vTop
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
        ' Tinting the labels, buttons and month panel with lblcor's colour makes the
        ' monthly-summary mode visually distinct from a full export.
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
        ' The Parcial option appears only for accounting, where the start date is fixed and cannot
        ' be edited.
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
        ' Exactly one of the two period panels is visible. The month/year panel is used for
        ' monthly summaries and the date pickers for every other mode.
        frESpecial.Visible = bResumoMensal
        frNormal.Visible = Not bResumoMensal
        LblMsg.Text = ""
        ' The year and month stay at the suggested values, because the user cannot edit these
        ' controls directly.
        EspAno.Enabled = False
        EspMes.Enabled = False

        ' Starts unchecked. Iniciar sets it from the company configuration once the data has been
        ' read.
        chkEnvioAT.Checked = False


        ' Both options are hidden in every mode, whatever Iniciar does to the other check boxes.
        chkValidar.Visible = False
        chkTeste.Visible = False
    End Sub

    Private Sub frmSAFT_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Iniciar re-enables these buttons once setup has run.
        btn_Close.Enabled = False
        btn_File.Enabled = False
        btn_Saft.Enabled = False
        ' A sum of zero, as when all four values are 0, keeps the designer position. Otherwise the
        ' form is centred over the given rectangle: Left 100, width 800 and a form 400 wide give
        ' Left = 100 + 400 \ 2 = 300.
        If m_LeftPai + m_TopPai + m_WidthPai + m_HeightPai <> 0 Then
            Left = m_LeftPai + (m_WidthPai - Width) \ 2
            Top = m_TopPai + (m_HeightPai - Height) \ 2
        End If
        Tm_Load.Enabled = True
    End Sub
    Private Sub frmSAFT_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' bWorkNow blocks closing while work is in progress; Iniciar resets it to False.
        If bWorkNow Then e.Cancel = True
    End Sub
    ''' <summary>
    ''' Reads the company through ClsRead.GetDados. On success it fills the company label and path,
    ''' opens the four connections, rebuilds the list columns, sets the date range and loads the
    ''' document types for the current mode. It then sets the option check boxes, the proposed file
    ''' name and the button states. Any failure leaves bOK False, which keeps export and file
    ''' selection disabled. Closing is allowed again once it finishes.
    ''' </summary>
    Private Sub Iniciar()
        Dim bOK As Boolean = True
        ' At this point sPathFile still holds the application directory set in the constructor,
        ' not the path read from the database.
        dados = New ClsRead(m_Connect, m_CodAPP, sPathFile)
        ' Every code other than "FACT" shows the end date as month and year only.
        If m_CodAPP <> "FACT" Then
            AoDia.Format = DateTimePickerFormat.Custom
            AoDia.CustomFormat = "MM-yyyy"
        End If


        With dados
            .Sempre = False
            ' A False result goes to the Else branch, which shows .Mensagem and turns off every
            ' option.
            Dim EmpresaInfo As Boolean = .GetDados()
            If EmpresaInfo Then
                lblEmpresa.Text = .Empresa
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Morada
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Cidade
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .CPostal
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & .Pais
                lblEmpresa.Text = lblEmpresa.Text & vbCrLf & "NIPC:" & .NIF
                ' IIf evaluates both arguments, so .Estabelecimento is read even when TipoSistema
                ' is 0. With 0 the label shows the single-system text instead.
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

                        ' Accounting lists documents through LoadDocumentosCTB. Both invoicing
                        ' variants go through LoadDocumentosFact, which appends to the list
                        ' cleared above.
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
                            ' In monthly-summary mode the date pickers are left untouched, because
                            ' the period comes from the month and year controls.
                            LoadDocumentosFact()
                        End If

                    End With
                Catch ex As SqlException
                    ' SqlException is caught before Exception, so database errors get the "Abrir
                    ' Ligação:" prefix. Other failures, such as a malformed connection string
                    ' raised from LoadDocumentosFact's builder, get "Ligar:".
                    lblEmpresa.Text = "Abrir Ligação:" & ex.Message
                    bOK = False
                Catch ex As Exception
                    lblEmpresa.Text = "Ligar:" & ex.Message
                    bOK = False
                End Try
                ' These lines sit after the Try, so the options still follow the company settings
                ' when a connection or list load failed.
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
                    ' The "$$$" part is written literally into the name. The month is padded to
                    ' two digits, so month 11 stays "11" and month 4 becomes "04".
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
                ' In this branch bResumoMensal is True, so this repeats the value set above
                ' whenever company data was read.
                chkEnvioAT.Checked = dados.EnviaAutoAT
                LblMsg.Text = ObterUltimoEnvioAT()
            Else
                If bAutoFacturacao Then
                    ' The annual self-billing name carries only the year, with no NIF,
                    ' establishment or month.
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
        ' Validation always starts disabled, whatever the mode or result.
        btn_validar.Enabled = False
        bParcial = False

        ' Focus goes to the period control of the visible panel: the month for summaries, the end
        ' date otherwise.
        If bResumoMensal Then
            EspMes.Focus()
        Else
            AoDia.Focus()
        End If
        bInterrompe = False
        bWorkNow = False
    End Sub

    ''' <summary>
    ''' Queries TipoDocumento on m_Conn and adds one row per document type to ListaDocs: the code,
    ''' the designation and the SAFT label. It needs m_Conn open with no other reader active, and it
    ''' expects Iniciar to have already cleared the list and built its three columns, because it
    ''' only appends. The query has no ORDER BY, so rows appear in whatever order the server
    ''' returns.
    ''' </summary>
    Private Sub LoadDocumentosFact()

        Dim dr As SqlDataReader = Nothing
        ' Parsing happens outside the Try below. A malformed connection string therefore throws to
        ' the caller, where Iniciar reports it with the "Ligar:" prefix.
        Dim ConstrString As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(m_Connect)

        ' The builder returns the default for a known key when the connection string omits it, so
        ' commands reuse the connect timeout. With no setting that is 15 seconds; a value of 0
        ' means commands never time out.
        Dim TempoExec As Integer = "" & ConstrString("Connect Timeout")
        Dim myCmd As SqlCommand = m_Conn.CreateCommand
        Dim CodDoc As String = ""
        Dim DesgDoc As String = ""
        Dim TipoSaft As String = ""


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
            ' A type must match the mode's DestTipoDoc and also its code list. For example, a type
            ' with SAFTTipoDoc 24 but DestTipoDoc 1 appears in neither mode.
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
            ' The string-built value is implicitly converted back to Integer. For example,
            ' "Connect Timeout=30" yields "30" and then 30 seconds.
            myCmd.CommandTimeout = TempoExec
            myCmd.CommandType = CommandType.Text
            ' Throws if another reader is still open on m_Conn. The error is then reported in the
            ' company label below.
            dr = myCmd.ExecuteReader
            Dim LstVitm As ListViewItem = Nothing
            Dim itmD As ListViewItem.ListViewSubItem = Nothing
            While dr.Read()
                ' Concatenating with "" turns a DBNull column into an empty string instead of
                ' throwing.
                CodDoc = "" & dr.GetValue(dr.GetOrdinal("Codigo"))
                DesgDoc = "" & dr.GetValue(dr.GetOrdinal("Designacao"))
                ' The CASE already returns '' for unknown codes, so this column is empty rather
                ' than null for them.
                TipoSaft = "" & dr.GetValue(dr.GetOrdinal("SAFT"))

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
