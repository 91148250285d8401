' Fills the payment lines of a SAF-T receipt and derives a locality from a postal-code string.
' PreencherPagRecibo runs one query on the shared m_ConnPag connection, using the timeout from the
' m_Connect connection string, and adds one PaymentMethod to oRecibo for each row. On any
' exception it shows a message and returns False, keeping whatever lines were already added.
' GetLocalidade is independent, pure string handling.
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    Private Function PreencherPagRecibo(ByRef oRecibo As SourceDocumentsPaymentsPayment, ByVal DocID As Integer) As Boolean
        Dim rs As SqlDataReader = Nothing
        Dim Resp As Boolean = True
        Dim Sql As String = ""

        Dim ConnectionTimeOut As Integer
        Dim oConnStr As New SqlClient.SqlConnectionStringBuilder(m_Connect)

        ' The "Connect Timeout" value from m_Connect is implicitly converted to Integer and reused
        ' as the command timeout below.
        ConnectionTimeOut = "" & oConnStr("Connect Timeout")
        Dim nCount As Integer = 0
        Dim nPMTipoPagamento As Integer = 0
        Dim dtPag As Date = Now()
        Dim nAmount As Decimal = 0

        Try

            Dim cmd As SqlCommand

            cmd = Me.m_ConnPag.CreateCommand
            Sql = " SELECT D.IDCC, CONVERT(DATETIME, dtMovConta, 120) AS DataPag, TpMeioPagamento,  ABS(CreMovConta - DebMovConta) as valor " &
                  " FROM CCORRENTE AS D " &
                  " INNER JOIN MOVIMENTOCONTAB AS M ON D.IDCC = M.IDMOVCC " &
                  " INNER JOIN TIPOPAGAMENTO AS T ON M.IdTipoMovInterno = T.idTipoPagamento " &
                  "WHERE D.IdCC = " & DocID.ToString
            cmd.CommandText = Sql
            cmd.CommandTimeout = ConnectionTimeOut
            cmd.CommandType = CommandType.Text

            rs = cmd.ExecuteReader
            While rs.Read
                ' The array grows by one element per row; with no rows, PaymentMethod is left
                ' exactly as passed in.
                ReDim Preserve oRecibo.PaymentMethod(nCount)
                oRecibo.PaymentMethod(nCount) = New PaymentMethod

                nPMTipoPagamento = "" & rs.GetValue(rs.GetOrdinal("TpMeioPagamento"))
                ' The query's ABS(credit minus debit) makes the amount positive whatever side was
                ' posted, e.g. debit 12.346 gives 12.35.
                nAmount = Math.Round(CDec("" & rs.GetValue(rs.GetOrdinal("Valor"))), 2)
                dtPag = CDate("" & rs.GetValue(rs.GetOrdinal("DataPag")))
                With oRecibo.PaymentMethod(nCount)
                    .PaymentAmount = nAmount
                    .PaymentDate = dtPag
                    ' Type 0 means no mechanism; the Specified flag set to False makes
                    ' XmlSerializer omit PaymentMechanism.
                    If nPMTipoPagamento <> 0 Then
                        .PaymentMechanism = TipoPagamento(nPMTipoPagamento)
                        .PaymentMechanismSpecified = True
                    Else

                        .PaymentMechanismSpecified = False
                    End If
                End With
                nCount += 1
            End While
            rs.Close()
            Resp = True

        Catch ex As SqlException
            Resp = False
            MsgBox("Erro SQL em Pag. Recibo:" & ex.Message)
        Catch ex As DataException
            Resp = False
            MsgBox("Erro DATA em Pag. Recibo:" & ex.Message)
        Catch ex As Exception
            Resp = False
            MsgBox("Erro em Pag. Recibo:" & ex.Message)
        End Try
        ' After an error the reader must not stay open on m_ConnPag.
        If rs IsNot Nothing Then rs.Close()
        PreencherPagRecibo = Resp
    End Function

    ''' <summary>
    ''' Returns the text after the first space, e.g. "1000-001 Lisboa" gives "Lisboa".
    ''' </summary>
    Private Function GetLocalidade(ByVal sCP As String) As String
        Dim Localidade As String = ""
        Dim i As Integer = 0
        Localidade = "#Desconhecido#"
        If sCP.Length > 0 Then
            i = sCP.IndexOf(" ")
            ' A space at position 0, no space, or only trailing spaces leaves "#Desconhecido#".
            If i > 0 Then
                Localidade = sCP.Substring(i).Trim
                If Localidade.Length = 0 Then
                    Localidade = "#Desconhecido#"
                End If
            End If
        End If
        GetLocalidade = Localidade
    End Function


End Class
