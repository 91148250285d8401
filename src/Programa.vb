Module Programa
    ' Command line: connection string, CodSAFT, TipoSAFT, year, month[, taxonomy[, left, top, width, height]].
    Sub Main(ByVal a() As String)
        Dim n() As String = {"", "", "", "0", "0", "", "0", "0", "0", "0"}
        Array.Copy(a, n, Math.Min(a.Length, n.Length))
        Application.Run(New frmSAFT(n(0), n(1), n(2), n(3), n(4), n(5), n(6), n(7), n(8), n(9)))
    End Sub
End Module
