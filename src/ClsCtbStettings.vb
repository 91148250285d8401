' Holds start and end account-code bounds for mixed, client and supplier groups. The constructor
' seeds defaults, and ReadSettings overwrites them from ConfigParam rows. ReadSettings maps each
' numeric CodKey to one slot through the indexed properties, whose setters ignore out-of-range
' indexes. Progress is reported through OnBegin, then OnExecute once per row, then OnStop. A
' connection failure sets Mensagem and returns False, while query failures show a message box and
' also return False.
Imports System.Data.SqlClient


Public Class ClsCtbStettings
    ''' <summary>
    ''' Declared with upper bound 2, so indexes 0 to 2 exist; only slots 1 and 2 are ever written,
    ''' and slot 0 stays Nothing.
    ''' </summary>
    Private mvarContaMista_DE(2) As String
    Private mvarContaMista_A(2) As String
    ''' <summary>
    ''' Upper bound 5 gives indexes 0 to 5; slots 1 to 5 are used.
    ''' </summary>
    Private mvarConta_Cli_DE(5) As String
    Private mvarConta_Cli_A(5) As String
    Private mvarContaForDE(5) As String
    Private mvarContaForA(5) As String
    Private mvarMensagem As String
    Private m_Erro As Boolean
    Private m_ConnectSTR As String
    ''' <summary>
    ''' Passed to SqlCommand.CommandTimeout, so it is in seconds.
    ''' </summary>
    Private m_TempoCN As Integer

    Public Event OnBegin(Maximo As Long)
    Public Event OnStop()
    Public Event OnExecute()

    Public Sub New(ConnectString As String , TempoCn As Integer)
        Dim ct As Integer
        m_ConnectSTR = ConnectString
        m_TempoCN = TempoCn
        mvarMensagem = ""

        ' Empty strings make unconfigured slots 1 to 5 read back as "" rather than Nothing.
        For ct = 1 To 5
            mvarConta_Cli_DE(ct) = ""
            mvarConta_Cli_A(ct) = ""
            mvarContaForDE(ct) = ""
            mvarContaForA(ct) = ""
        Next

        For ct = 1 To 2
            mvarContaMista_DE(ct) = ""
            mvarContaMista_A(ct) = ""
        Next
        ' Defaults stand until ReadSettings finds a matching CodKey. For example, client slot 1
        ' spans "211" up to "211" followed by nines.
        mvarConta_Cli_DE(1) = "211"
        mvarConta_Cli_A(1) = "21199999999999999999"

        mvarContaForDE(1) = "221"
        mvarContaForA(1) = "22199999999999999999"

        mvarContaForDE(2) = "261"
        mvarContaForA(2) = "2619999999999999999"
    End Sub

    ''' <summary>
    ''' As the Default property, obj(i) reads this member. The getter has no range check, so an
    ''' index outside 0 to 2 throws, while the setter silently drops indexes outside 1 to 2.
    ''' </summary>
    Default Public Property ContaMista_DE(Index As Integer) As Object
        Get
            ContaMista_DE = mvarContaMista_DE(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 2) Then mvarContaMista_DE(Index) = value
        End Set
    End Property

    Public Property ContaMista_A(Index As Integer) As Object
        Get
            ContaMista_A = mvarContaMista_A(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 2) Then mvarContaMista_A(Index) = value
        End Set
    End Property


    Public Property ContaCli_DE(Index As Integer) As Object
        Get
            ContaCli_DE = mvarConta_Cli_DE(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 5) Then mvarConta_Cli_DE(Index) = value
        End Set
    End Property


    Public Property ContaCli_A(Index As Integer) As Object
        Get
            ContaCli_A = mvarConta_Cli_A(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 5) Then mvarConta_Cli_A(Index) = value
        End Set
    End Property

    Public Property ContaForDE(Index As Integer) As Object
        Get
            ContaForDE = mvarContaForDE(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 5) Then mvarContaForDE(Index) = value
        End Set
    End Property


    Public Property ContaForA(Index As Integer) As Object
        Get
            ContaForA = mvarContaForA(Index)
        End Get
        Set(value As Object)
            If Index >= 1 And (Index <= 5) Then mvarContaForA(Index) = value
        End Set
    End Property

    Public Property Mensagem() As String
        Get
            Mensagem = mvarMensagem
        End Get
        Set(ByVal Value As String)
            mvarMensagem = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills the properties from ConfigParam and returns True only when the whole read succeeds.
    ''' </summary>
    Public Function ReadSettings() As Boolean
        Dim Cn As New SqlConnection(m_ConnectSTR)
        Dim Cm As SqlCommand
        Dim Rot As SqlDataReader
        Dim Sql As String
        Dim Ct As Integer
        Dim Vl As String
        Dim OK As Boolean

        Ct = 0
        Vl = ""
        OK = True
        m_Erro = False

        Try
            Cn.Open()
        Catch ex As Exception
            mvarMensagem = "Erro na Abertura da Ligação:" & ex.Message
            ' Returns before OnBegin, so no events fire and m_Erro keeps the False set just above.
            Return False
        End Try

        Cm = Cn.CreateCommand

        Sql = "SELECT * FROM ConfigParam"

        Try
            ' The maximum passed is a fixed 30, not the number of rows.
            RaiseEvent OnBegin(30)
            Cm.CommandText = Sql
            Cm.CommandType = CommandType.Text
            Cm.CommandTimeout = m_TempoCN

            Rot = Cm.ExecuteReader

            While Rot.Read
                RaiseEvent OnExecute()
                ' The column value is turned into a string and then implicitly converted to
                ' Integer. For example, CodKey "120" gives Ct = 120, which selects ContaForDE(2).
                ' A non-numeric key throws and is caught by the generic handler, which skips the
                ' remaining rows.
                Ct = (("") & (Rot.GetValue(Rot.GetOrdinal("CodKey"))))
                Vl = (("") & (Rot.GetValue(Rot.GetOrdinal("ValueKey"))))
                ' Client keys follow n0 = start and n1 = end for slot n, such as 30/31 for slot 3.
                ' Supplier keys add 100, such as 130/131. Mixed uses 1/2 and 101/102. Unknown
                ' codes are ignored.
                Select Case Ct
                    Case 1
                        ContaMista_DE(1) = Vl
                    Case 2
                        ContaMista_A(1) = Vl
                    Case 10
                        ContaCli_DE(1) = Vl
                    Case 11
                        ContaCli_A(1) = Vl
                    Case 20
                        ContaCli_DE(2) = Vl
                    Case 21
                        ContaCli_A(2) = Vl
                    Case 30
                        ContaCli_DE(3) = Vl
                    Case 31
                        ContaCli_A(3) = Vl
                    Case 40
                        ContaCli_DE(4) = Vl
                    Case 41
                        ContaCli_A(4) = Vl
                    Case 50
                        ContaCli_DE(5) = Vl
                    Case 51
                        ContaCli_A(5) = Vl

                    Case 101
                        ContaMista_DE(2) = Vl
                    Case 102
                        ContaMista_A(2) = Vl
                    Case 110
                        ContaForDE(1) = Vl
                    Case 111
                        ContaForA(1) = Vl
                    Case 120
                        ContaForDE(2) = Vl
                    Case 121
                        ContaForA(2) = Vl
                    Case 130
                        ContaForDE(3) = Vl
                    Case 131
                        ContaForA(3) = Vl
                    Case 140
                        ContaForDE(4) = Vl
                    Case 141
                        ContaForA(4) = Vl
                    Case 150
                        ContaForDE(5) = Vl
                    Case 151
                        ContaForA(5) = Vl
                End Select

            End While
            Rot.Close()
        Catch em As SqlException
            OK = False
            ' On failure, slots already filled by earlier rows keep their new values, and the rest
            ' keep their defaults.
            MsgBox("Erro SQL em Settings CTB:" & em.Message)
        Catch ed As DataException
            OK = False
            MsgBox("Erro DATA em Settings CTB:" & ed.Message)
        Catch g As Exception
            OK = False
            MsgBox("Erro Genérico em Settings CTB:" & g.Message)
        End Try

        ' Reached on both success and caught query errors, so OnStop always pairs with OnBegin.
        Cn.Close()
        RaiseEvent OnStop()
        ' m_Erro mirrors the returned result.
        m_Erro = Not OK
        ReadSettings = OK
    End Function
End Class
