Imports System.Data.SqlClient

Public Class ComandoSQL
    Private m_Conn As SqlConnection
    Private m_TimeOut As Integer

    Public Falhou As Boolean = False
    Public Mensagem As String = ""

    Public Sub New(ByVal conn As SqlConnection, ByVal timeout As Integer)
        m_Conn = conn
        m_TimeOut = timeout
    End Sub

    ' Executa a instrucao e devolve o numero de registos afetados; -1 em caso de falha.
    Public Function Execute(ByVal sSQL As String) As Integer
        ' Both fields are reset on every call, so they describe only the latest statement.
        Falhou = False
        Mensagem = ""
        Try
            ' The connection is opened only when it is Closed, and it is left open afterwards for
            ' the caller.
            If m_Conn.State = ConnectionState.Closed Then m_Conn.Open()
            Using oCmd As New SqlCommand(sSQL, m_Conn)
                oCmd.CommandType = CommandType.Text
                oCmd.CommandTimeout = m_TimeOut
                ' ExecuteNonQuery gives -1 for statements that affect no row count, such as DDL,
                ' so only Falhou tells a real failure apart from that case.
                Return oCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Falhou = True
            Mensagem = ex.Message
            Return -1
        End Try
    End Function
End Class
