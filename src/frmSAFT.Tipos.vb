' Partial part of the form that declares its private nested types: a zip save-progress callback
' signature, an enumeration of file kinds and a per-entity record structure.
Partial Class frmSAFT
    Inherits System.Windows.Forms.Form

    Private Delegate Sub SaveEntryProgress(ByVal e As Ionic.Zip.SaveProgressEventArgs)

    ''' <summary>
    ''' Nenhum = 0 is the value an unassigned variable of this enum holds by default.
    ''' </summary>
    Private Enum TipoDeFicheiroSAFT As Integer
        Nenhum = 0
        Contabilidade = 1
        Facturacao = 2
        Integrado = 3
    End Enum

    Private Structure TypeFichaEntidade
        Public ID As String
        Public TipoCli As Integer
        Public TipoFor As Integer
        Public AccountID As String
        Public TaxID As String
        Public Country As String
        Public CompanyName As String
        Public AddressDetail As String
        Public City As String
        Public PostalCode As String
    End Structure

End Class
