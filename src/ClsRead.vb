' Loads company identity, address, establishment and mail/credential settings, either from the
' encrypted text file SAFTv6.txt or from SQL Server configuration tables, and exposes them through
' read-only properties. The constructor seeds defaults. GetDados then picks the source from the
' application code: "CTB" in any case reads the file through ReadFile, and any other value queries
' the database through GetDadosFACT. On failure both return False and leave a text in Mensagem,
' while fields filled before the failure keep their values. Sempre controls whether ReadFile
' enforces each line's security code, and GetDadosFACT sets it to True once every query has
' succeeded.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.StreamWriter
Imports System.Text
Public Class ClsRead
    Dim m_Empresa As String
    Dim m_Morada As String
    Dim m_Cidade As String
    Dim m_CPostal As String
    Dim m_NIF As String
    Dim m_Pais As String
    Dim m_Path As String
    Dim m_CSCity As String
    Dim m_CSNumero As String
    Dim m_AnoCTB As Integer
    Dim m_TipoSistema As Integer
    Dim m_Estabelecimento As String
    Dim m_Mensagem As String
    ''' <summary>
    ''' Passed as the second argument to DoEncrypta for every file line in ReadFile; the constructor
    ''' and GetDadosFACT each assign it.
    ''' </summary>
    Dim m_Code As String
    ''' <summary>
    ''' When True, ReadFile accepts a line even if its security code does not match.
    ''' </summary>
    Dim m_Sempre As Boolean
    Dim m_Versao As String
    Dim m_TipoAPP As String
    Dim m_EnviaEmail As Boolean
    Dim m_FazZip As Boolean
    Dim m_EnvioAuto As Boolean
    Dim m_ConnString As String
    Dim m_EmailCC As String
    Dim m_EmailTO As String
    Dim m_EmailAss As String
    Dim m_EmailMsg As String
    Dim m_EmailSMTP As String
    Dim m_EmailLogin As String
    Dim m_EmailSenha As String
    Dim m_EmailSendName As String
    ''' <summary>
    ''' m_UserNumero and m_UserSenha are not set by the constructor, so they keep their type
    ''' defaults until GetDadosFACT reads B001/B002.
    ''' </summary>
    Dim m_UserNumero As Integer
    Dim m_UserSenha As String

    ''' <summary>
    ''' sConn is used only by GetDadosFACT, and sCodigo only by GetDados to choose the source. sPath
    ''' is the folder ReadFile opens SAFTv6.txt from, and GetDadosFACT replaces it with the P010
    ''' value. m_Mensagem and m_EnvioAuto are not set here, so Mensagem is Nothing until a failure.
    ''' </summary>
    Public Sub New(ByVal sConn As String, ByVal sCodigo As String, ByVal sPath As String)

        m_Pais = "PT"
        m_Cidade = ""
        m_Morada = ""
        m_CPostal = ""
        m_NIF = ""
        m_Empresa = ""
        m_Path = ""
        m_Code = ""
        m_CSNumero = ""
        m_CSCity = ""
        m_Estabelecimento = "Sede"
        m_TipoSistema = 0
        ' Default fiscal year; a "99" line in the file overrides it, and GetDadosFACT resets it to
        ' the current year.
        m_AnoCTB = Now.Year
        m_Versao = ""
        m_Sempre = False
        m_ConnString = sConn
        m_TipoAPP = sCodigo
        m_Path = sPath
        m_FazZip = False
        m_EnviaEmail = False
        m_EmailTO = ""
        m_EmailCC = ""
        m_EmailAss = ""
        m_EmailMsg = ""
        m_EmailLogin = ""
        m_EmailSendName = ""
        m_EmailSenha = ""
        m_EmailSMTP = ""


    End Sub


#Region "Propriedades"

    ''' <summary>
    ''' Set to True before calling ReadFile to skip the per-line security check.
    ''' </summary>
    Public Property Sempre() As Boolean
        Get
            '
            Sempre = m_Sempre
            '
        End Get
        Set(Value As Boolean)
            '
            m_Sempre = Value
            '
        End Set
    End Property

    Public ReadOnly Property PathFile() As String
        Get
            '
            PathFile = m_Path
            '
        End Get
    End Property

    Public ReadOnly Property Versao() As String
        Get
            versao = m_Versao
        End Get
    End Property

    Public ReadOnly Property Mensagem() As String
        Get
            Mensagem = m_Mensagem
        End Get
    End Property
    Public ReadOnly Property Empresa() As String
        Get
            Empresa = m_Empresa
        End Get
    End Property
    Public ReadOnly Property Morada() As String
        Get
            Morada = m_Morada
        End Get
    End Property
    Public ReadOnly Property CPostal() As String
        Get
            ' Twenty spaces are appended, so the result is at least 20 characters and a
            ' Substring(0, n) with n up to 20 cannot run past the end; e.g. "1000-001" comes back
            ' as 28 characters.
            CPostal = m_CPostal & Space(20)
        End Get
    End Property
    Public ReadOnly Property NIF() As String
        Get
            NIF = m_NIF
        End Get
    End Property
    Public ReadOnly Property Cidade() As String
        Get
            Cidade = m_Cidade
        End Get
    End Property
    Public ReadOnly Property Pais() As String
        Get
            'por defeito PORTUGAL
            Pais = m_Pais
        End Get
    End Property
    Public ReadOnly Property CSCity() As String
        Get
            CSCity = m_CSCity
        End Get
    End Property
    Public ReadOnly Property CSNumero() As String
        Get
            CSNumero = m_CSNumero
        End Get
    End Property

    Public ReadOnly Property AnoCTB() As Integer
        Get
            AnoCTB = m_AnoCTB
        End Get
    End Property
    Public ReadOnly Property Estabelecimento() As String
        Get
            Estabelecimento = m_Estabelecimento
        End Get
    End Property
    Public ReadOnly Property TipoSistema() As Integer
        Get
            TipoSistema = m_TipoSistema
        End Get
    End Property
    Public ReadOnly Property EnviaEmail() As Boolean
        Get
            EnviaEmail = m_EnviaEmail
        End Get
    End Property
    Public ReadOnly Property FazZip() As Boolean
        Get
            FazZip = m_FazZip
        End Get
    End Property

    ''' <summary>
    ''' Backed by m_EnvioAuto, which only GetDadosFACT sets (from SF_AUTO); otherwise False.
    ''' </summary>
    Public ReadOnly Property EnviaAutoAT() As Boolean
        Get
            EnviaAutoAT = m_EnvioAuto
        End Get
    End Property

    Public ReadOnly Property EmailTO() As String
        Get
            EmailTO = m_EmailTO
        End Get
    End Property

    Public ReadOnly Property EmailCC() As String
        Get
            EmailCC = m_EmailCC
        End Get
    End Property
    Public ReadOnly Property EmailAss() As String
        Get
            EmailAss = m_EmailAss
        End Get
    End Property

    Public ReadOnly Property EmailMsg() As String
        Get
            EmailMsg = m_EmailMsg
        End Get
    End Property

    Public ReadOnly Property EmailSMTP() As String
        Get
            EmailSMTP = m_EmailSMTP
        End Get
    End Property
    Public ReadOnly Property EmailLogin() As String
        Get
            EmailLogin = m_EmailLogin
        End Get
    End Property
    Public ReadOnly Property EmailSenha() As String
        Get
            EmailSenha = m_EmailSenha
        End Get
    End Property
    Public ReadOnly Property EmailSendName() As String
        Get
            EmailSendName = m_EmailSendName
        End Get
    End Property

    ''' <summary>
    ''' Filled only by GetDadosFACT from B002, decrypted with the NIF as key.
    ''' </summary>
    Public ReadOnly Property UserATSenha() As String
        Get
            UserATSenha = m_UserSenha
        End Get
    End Property

    Public ReadOnly Property UserATNumero() As Integer
        Get
            UserATNumero = m_UserNumero
        End Get
    End Property


#End Region


    ' Usado para contabs 
    Public Function ReadFile() As Boolean
        '
        Dim sLine As String = ""

        ' Declared outside the Try so the file can still be closed after an exception.
        Dim f As FileStream = Nothing
        '
        Dim r As StreamReader
        '
        Dim lret As Boolean = True
        '

        Try
            '
            f = New FileStream(m_Path & "\SAFTv6.txt", _
                 FileMode.Open, _
                 FileAccess.Read, _
                 FileShare.Read)
            '
            r = New StreamReader(f, System.Text.Encoding.Default)
            '
            r.BaseStream.Seek(0, SeekOrigin.Begin)

            Dim sDriver As String = ""
            Dim sResto As String = ""

            ' One decryptor serves every line; its CodigoSeguranca is compared after each line's
            ' DoEncrypta call.
            Dim cls As New cls2004Criptar '(Encriptar Empresa)
            ' Version used when the file holds no "98" line.
            m_Versao = "2024.1.1"

            While r.Peek() > -1
                ' Lines shorter than 3 characters, blank ones included, are skipped. A line with
                ' "=" at index 2 must have at least 14; a shorter one, like a bad year, ends the
                ' read with an error.
                sLine = r.ReadLine
                'le linha a linha (tem de ser linha a linha)
                If sLine.Length > 2 AndAlso sLine.Substring(2, 1) = "=" Then
                    'os 2 primeiros bytes caracterizam a informação da linha 
                    sDriver = sLine.Substring(0, 2)
                    ' Line layout: chars 0-1 are the record code, char 2 is "=", chars 3-12 are
                    ' the ten-character security code, char 13 is skipped, and the payload starts
                    ' at index 14.
                    Dim sCodigoSXSegurancaApl As String = sLine.Substring(3, 10)
                    sResto = sLine.Substring(14)
                    ' Runs before the security check, so the comparison below uses the
                    ' CodigoSeguranca this line's call produced.
                    cls.DoEncrypta(sResto, m_Code)
                    'caracter separador =sem encriptar, código segurança sem encriptar
                    If sCodigoSXSegurancaApl = cls.CodigoSeguranca Or m_Sempre Then
                        'PREENCHE VARIAVEIS
                        'TipoNumeroOrdem 1..8
                        Select Case sDriver
                            ' Codes not listed are ignored, and a code that repeats overwrites the
                            ' earlier value.
                            Case "01"
                                m_Empresa = sResto.Trim
                            Case "02"
                                m_Morada = sResto.Trim
                            Case "03"
                                m_Cidade = sResto.Trim
                            Case "04"
                                m_CPostal = sResto.Trim
                            Case "05"
                                m_NIF = sResto.Trim

                            Case "06"
                                m_CSCity = sResto.Trim
                            Case "07"
                                m_CSNumero = sResto.Trim
                            Case "08"
                                ' After Trim, the first character is the system type and the rest
                                ' is the establishment name; e.g. "1Loja" gives TipoSistema 1 and
                                ' Estabelecimento "Loja". The name is assigned first, so a
                                ' non-digit leaves it set and then throws into the Catch.
                                sResto = sResto & "                         "
                                m_Estabelecimento = sResto.Trim.Substring(1)
                                m_TipoSistema = CInt(sResto.Trim.Substring(0, 1))

                            Case "98"
                                m_Versao = sResto.Trim
                            Case "99"
                                ' A non-numeric year throws from CInt, and the read ends with an
                                ' error.
                                m_AnoCTB = CInt(sResto.Trim)
                        End Select

                    Else
                        ' Reading stops at the first mismatched line; fields read from earlier
                        ' lines keep their values.
                        m_Mensagem = "Valores da Empresa Inválidos."
                        lret = False
                        Exit While
                    End If

                End If
            End While
            '
        Catch ex As Exception

            ' Covers a missing or locked file as well as conversion errors from the "08" and "99"
            ' lines.
            m_Mensagem = "ERRO AO ABRIR SAFTv6.txt >" & ex.Message
            lret = False
        End Try
        If f IsNot Nothing Then f.Close()
        ReadFile = lret
    End Function

    ''' <summary>
    ''' Returns the result of whichever loader runs; the properties hold meaningful data only after
    ''' a True result.
    ''' </summary>
    Public Function GetDados() As Boolean
        GetDados = False

        Dim lret As Boolean = False

        If m_TipoAPP.ToUpper = "CTB" Then

            lret = ReadFile()

        Else
            lret = GetDadosFACT()
        End If

        GetDados = lret

    End Function

    ' Usado para a FACT 
    Public Function GetDadosFACT() As Boolean

        GetDadosFACT = False
        Dim cn As New SqlClient.SqlConnection(m_ConnString)
        Dim dr As SqlDataReader = Nothing
        Dim sSql As String = ""
        Dim lRet As Boolean = True
        Dim sField As String = ""

        Try
            ' m_Sempre stays False while loading and becomes True only at the end of a fully
            ' successful run.
            m_Code = "???"
            m_AnoCTB = Now.Year
            m_Sempre = False
            '
            cn.Open()
            '
            sSql = "SELECT * FROM Config WHERE ID = 2 "

            ' Each query gets its own command on the same connection, and each reader is closed
            ' before the next ExecuteReader, because the connection allows only one open reader at
            ' a time by default.
            Dim oCmd As SqlCommand = cn.CreateCommand
            oCmd.CommandText = sSql
            oCmd.CommandTimeout = 180
            oCmd.CommandType = CommandType.Text
            dr = oCmd.ExecuteReader ' aqui executa o SQL
            ' Only the first row is used; if there is none, the company fields keep their earlier
            ' values.
            If dr.Read Then
                ' Concatenating with "" turns DBNull into an empty string instead of failing the
                ' conversion.
                m_Empresa = "" & dr.GetValue(dr.GetOrdinal("Empresa"))
                m_NIF = "" & dr.GetValue(dr.GetOrdinal("NIF"))
                m_Versao = "" & dr.GetValue(dr.GetOrdinal("Versao"))
                m_Morada = "" & dr.GetValue(dr.GetOrdinal("MoradaEmpresa"))
                m_CPostal = "" & dr.GetValue(dr.GetOrdinal("CodPostalEmpresa")) 'contém CODIGO POSTAL + CIDADE

                m_Pais = "PT"
                ' The column holds the postal code and then the city: the first 8 characters are
                ' the code and index 9 onward is the city. E.g. "1000-001 Lisboa" gives CPostal
                ' "1000-001" and Cidade "Lisboa". The city is taken before m_CPostal is cut, and a
                ' value shorter than 9 characters throws.
                m_Cidade = m_CPostal.Substring(9)
                m_CPostal = m_CPostal.Substring(0, 8)
            End If
            dr.Close()

            '
            ' SF_PATH
            sSql = "SELECT * FROM ConfigBig WHERE FieldCFG = 'P010' "

            Dim oCmdP As SqlCommand = cn.CreateCommand
            oCmdP.CommandText = sSql
            oCmdP.CommandTimeout = 180
            oCmdP.CommandType = CommandType.Text
            '
            dr = oCmdP.ExecuteReader
            If dr.Read Then
                ' Replaces the folder given to the constructor; if there is no P010 row, the
                ' constructor's path stays.
                m_Path = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

            End If
            dr.Close()
            ' SF
            sSql = "SELECT * FROM ConfigBig WHERE FieldCFG LIKE 'SF_%' "

            Dim oCmdSF As SqlCommand = cn.CreateCommand
            oCmdSF.CommandText = sSql
            oCmdSF.CommandTimeout = 180
            oCmdSF.CommandType = CommandType.Text
            '
            dr = oCmdSF.ExecuteReader
            ' In LIKE, "_" matches any single character, so the query can return more than the
            ' four names; the Select Case keeps only exact matches, and for duplicates the last
            ' row read wins.
            While dr.Read

                sField = ("" & dr.GetValue(dr.GetOrdinal("FieldCFG"))).Trim

                Select Case sField
                    Case "SF_MSG"
                        m_EmailMsg = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_ASS"
                        m_EmailAss = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_PARA"
                        m_EmailTO = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_CC"
                        m_EmailCC = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                End Select

            End While
            dr.Close()

            ' A00
            sSql = "SELECT * FROM ConfigBig WHERE ( FieldCFG LIKE 'A00%' OR FieldCFG LIKE 'B00%' ) "

            Dim oCmdA As SqlCommand = cn.CreateCommand
            oCmdA.CommandText = sSql
            oCmdA.CommandTimeout = 180
            oCmdA.CommandType = CommandType.Text
            dr = oCmdA.ExecuteReader
            While dr.Read
                sField = ("" & dr.GetValue(dr.GetOrdinal("FieldCFG"))).Trim

                Select Case sField
                    Case "A001"
                        m_EmailSMTP = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim
                    Case "A002"
                        m_EmailSendName = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim
                    Case "A003"
                        m_EmailLogin = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim
                    Case "A004"
                        m_EmailSenha = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim
                        ' Stored encrypted and decoded here with the fixed key used in
                        ' SenhaDescodificada.
                        m_EmailSenha = SenhaDescodificada(m_EmailSenha)
                    Case "B001"
                        ' The "0" prefix makes an empty value parse as 0; e.g. "123" becomes
                        ' "0123", which is 123.
                        m_UserNumero = CInt("0" & CStr("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))))
                    Case "B002"
                        m_UserSenha = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim
                        ' The NIF is the decryption key, so this depends on the Config query above
                        ' having already loaded m_NIF.
                        m_UserSenha = SenhaDescodificadaAT(m_UserSenha, m_NIF)

                End Select
            End While
            dr.Close()

            ' SUBSTRING compares the first three characters literally, so "_" here is not a
            ' wildcard as it is in LIKE.
            sSql = "SELECT * FROM ConfigParam WHERE SUBSTRING(FieldCFG,1,3) = 'SF_'"
            Dim ocmd1 As SqlCommand = cn.CreateCommand
            ocmd1.CommandText = sSql
            ocmd1.CommandTimeout = 180
            ocmd1.CommandType = CommandType.Text
            '
            '
            dr = ocmd1.ExecuteReader
            '
            While dr.Read

                sField = ("" & dr.GetValue(dr.GetOrdinal("FieldCFG"))).Trim

                Select Case sField
                    Case "SF_CY"
                        m_CSCity = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_NU"
                        m_CSNumero = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_ES"
                        m_Estabelecimento = ("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))).Trim

                    Case "SF_TE"
                        ' There is no "0" prefix here, so an empty or non-numeric value throws and
                        ' ends loading with an error.
                        m_TipoSistema = CInt(CStr("" & dr.GetValue(dr.GetOrdinal("ValueCFG"))))

                    Case "SF_EMAIL"
                        ' Only the value 1 enables the option; any other number leaves it False.
                        m_EnviaEmail = CInt(CStr("" & dr.GetValue(dr.GetOrdinal("ValueCFG")))) = 1

                    Case "SF_ZIP"
                        m_FazZip = CInt(CStr("" & dr.GetValue(dr.GetOrdinal("ValueCFG")))) = 1

                    Case "SF_AUTO"
                        m_EnvioAuto = CInt(CStr("" & dr.GetValue(dr.GetOrdinal("ValueCFG")))) = 1

                End Select

            End While
            '
            dr.Close()

            m_Sempre = True
            '
        Catch ex As Exception
            lRet = False
            m_Mensagem = "Carregar parametros:" & ex.Message
        End Try
        ' Closing the connection also closes a reader an error left open.
        cn.Close()

        GetDadosFACT = lRet

    End Function

    ''' <summary>
    ''' Returns "" for empty input without calling the decryptor; otherwise it decrypts the trimmed
    ''' text with the fixed key "&gt;&lt;" and reads the result from Texto.
    ''' </summary>
    Private Function SenhaDescodificada(ByVal s As String) As String
        '
        Dim C As New cls2004Criptar
        If Len(s) <= 0 Then
            SenhaDescodificada = ""
        Else
            '
            Dim sResto As String = Trim(s)
            C.DoDescrypta(sResto, "><")
            SenhaDescodificada = C.Texto
        End If

        '
    End Function

    ' SENHA ENCRIPTADA AT

    Private Function SenhaDescodificadaAT(ByVal s As String, ByVal sNIF As String) As String
        '
        Dim C As New Cls2001Criptar
        ' Spaces are removed from the key, e.g. "123 456 789" becomes "123456789", so a NIF stored
        ' with or without spaces decrypts the same way.
        sNIF = sNIF.Replace(" ", "")

        ' The caller builds s by concatenation with "", so it is never Nothing here; an empty
        ' value returns "" without decrypting.
        If s.Length <= 0 Then
            SenhaDescodificadaAT = ""
        Else
            '
            Dim sResto As String = s.Trim
            C.DoDescrypta(sResto, sNIF)
            SenhaDescodificadaAT = C.Texto
        End If

        '
    End Function

End Class
