' STAND-IN for the vendor's own crypto classes, which can't be had. They guard a licence check (the
' security code of the SAFTv6.txt lines, compared in ClsRead.ReadFile) and decode stored passwords.
' This stand-in keeps the check in force: CodigoSeguranca is empty, so it never equals a line's
' 10-character code, and DoDescrypta decodes nothing (Texto stays empty).

Public Class cls2004Criptar
    Public ReadOnly Property CodigoSeguranca As String = ""
    Public ReadOnly Property Texto As String = ""

    Public Sub DoEncrypta(ByVal sTexto As String, ByVal sChave As String)
    End Sub

    Public Sub DoDescrypta(ByVal sTexto As String, ByVal sChave As String)
    End Sub
End Class

Public Class Cls2001Criptar
    Public ReadOnly Property Texto As String = ""

    Public Sub DoDescrypta(ByVal sTexto As String, ByVal sChave As String)
    End Sub
End Class
