''' <summary>Voucher number ranges. Ventas creates one and calls nothing on it yet.</summary>
Public Class SentRangoComprobanteDetalle
End Class
