' Progress window that refuses to close until the shared gsTexto holds one of two allowed values;
' loading resets that value, and the cancel button writes a cancel request into it and disables
' itself.
Imports System.Windows.Forms

Public Class frmUTC_Proceso
    Private fInicioProceso As DateTime

    Private Sub frmUTC_Proceso_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If gsTexto <> "Progreso||Descargar" And gsTexto <> "Progreso||Cancelar" Then e.Cancel = True
    End Sub

    Private Sub frmUTC_Proceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Progreso1.Value = 0
        gsTexto = "-"
        fInicioProceso = Now()
    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        gsTexto = "Progreso-Cancelar"
        cmdCancelar.Enabled = False
    End Sub
End Class
