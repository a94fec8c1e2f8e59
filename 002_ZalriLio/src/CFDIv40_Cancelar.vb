Imports ZalriLio.ws40AdvansCancelarCFDI

Namespace CFDIv40_Cancelar
    ''' <summary>Outcome of a request to the cancellation service; code is -100 when the request failed or was refused.</summary>
    Public Class Respuesta
        Public code As Integer
        Public message As String = ""
        Public acuseSAT As String = ""
        Public detail As String = ""
    End Class

    ''' <summary>
    ''' CFDI 4.0 cancellation through the Advans cancellation service (proxy ws40AdvansCancelarCFDI).
    ''' </summary>
    Public Class Cancelacion
        ''' <summary>
        ''' Sends the request that the caller's arguments make up: without certificate (cer) the
        ''' state of the request for uuid (ConsultarEstado); with certificate and no uuid the
        ''' cancellations waiting for the issuer's answer (ConsultarAutorizacionesPendientes; the list
        ''' goes to detail); else the cancellation of uuid with motivo and folioSustitucion (the
        ''' request id goes to acuseSAT). A code outside 200-299 comes back as -100 with the service's
        ''' code and message in message. A UUID that already has a cancellation request throws
        ''' "El UUID ya cuenta con una solicitud de cancelación", which the caller takes as done.
        ''' simular is the caller's test flag; the service takes none, so it is not sent.
        ''' </summary>
        Public Shared Function Cancelar(ByVal apiKey As String, ByVal rfc As String, ByVal rfcReceptor As String, ByVal uuid As String,
                                        ByVal cer As String, ByVal key As String, ByVal total As String, ByVal motivo As String,
                                        ByVal folioSustitucion As String, ByVal simular As String) As Respuesta
            Dim r As New Respuesta
            Try
                Dim ws As New advanscfdicancelacion()
                ws.UserAgent = rfc
                If cer = "" Then
                    Dim e As ConsultarEstadoResponse = ws.ConsultarEstado(New ConsultarEstadoRequest With {.ApiKey = apiKey, .Id = uuid})
                    r.code = e.Code : r.message = e.Message : r.acuseSAT = e.AcuseSAT : r.detail = e.Detail
                ElseIf uuid = "" Then
                    Dim p As ConsultarAutorizacionesPendientesResponse = ws.ConsultarAutorizacionesPendientes(New SimpleKeysRequest With {.ApiKey = apiKey, .PrivateKeyPem = key, .PublicKeyPem = cer})
                    r.code = p.Code : r.message = p.Message : r.detail = p.ListaFolios
                Else
                    Dim c As CancelarResponse = ws.Cancelar(New CancelarRequest With {.ApiKey = apiKey, .PrivateKeyPem = key, .PublicKeyPem = cer, .Uuid = uuid,
                        .RfcReceptor = rfcReceptor, .Total = total, .Motivo = motivo, .FolioSustitucion = folioSustitucion})
                    If c.Code = 202 Then Throw New Exception("El UUID ya cuenta con una solicitud de cancelación")
                    r.code = c.Code : r.message = c.Message : r.acuseSAT = c.Id : r.detail = c.Detail
                End If
            Catch ex As Exception When ex.Message <> "El UUID ya cuenta con una solicitud de cancelación"
                r.code = -100 : r.message = ex.Message
                Return r
            End Try
            If r.code < 200 OrElse r.code > 299 Then r.message = r.code & " - " & r.message : r.code = -100
            If r.acuseSAT Is Nothing Then r.acuseSAT = ""
            If r.detail Is Nothing Then r.detail = ""
            Return r
        End Function
    End Class
End Namespace
