' Keeps three bar captions in step with their bars: one helper shows a bar's current value over
' its maximum, another resets the caption to a placeholder, and Dispose frees the designer's
' components.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class frmSAFT
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub MostraValor(ByVal lb As Label)

        ' Upper-casing the name makes the match ignore case; any label outside these three is left
        ' unchanged.
        Select Case UCase(lb.Name)

            Case "LBLBARRAP"
                ' A value of 3 with a maximum of 10 shows "3/10".
                lblBarraP.Text = BarraP.Value & "/" & BarraP.Maximum

            Case "LBLBARRAV"
                lblBarraV.Text = BarraV.Value & "/" & BarraV.Maximum

            Case "LBLBARRAN"
                lblBarraN.Text = BarraN.Value & "/" & BarraN.Maximum
        End Select
    End Sub

    Private Sub ClearValor(ByVal lb As Label)

        Select Case UCase(lb.Name)

            Case "LBLBARRAP"
                lblBarraP.Text = "... "

            Case "LBLBARRAV"
                lblBarraV.Text = "... "

            Case "LBLBARRAN"
                lblBarraN.Text = "... "
        End Select
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The components are released only on an explicit dispose, not during finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
