Namespace ElcomEKasa
Partial Public Class FM

#Region " Nastavenie FM "

    Private Sub AutomatickeOtvaranieZasuvky(ByVal pZapnut As Boolean)
        Dim svalue As String
        If pZapnut Then
            svalue = "1"
        Else
            svalue = "0"
        End If
        SetProperty("AutomaticDrawerOpening", svalue)
    End Sub

    Private Sub TlacTransactionID(ByVal pZapnut As Boolean)
        Dim svalue As String
        If pZapnut Then
            svalue = "1"
        Else
            svalue = "0"
        End If
        SetProperty("TransactionIDPrinting", svalue)
    End Sub

    ''' <summary>
    ''' Payment entries 1 to 5 are fixed: Payment sends entry 1 for cash, and tender types refer to
    ''' these entries. PaymentKontrola rewrites an entry only when the name or type differs, and
    ''' skips it if unreadable.
    ''' </summary>
    Private Sub PaymentsRegistration()
        PaymentKontrola(1, "Hotovosť", 3)
        PaymentKontrola(2, "Platobná karta", 4)
        PaymentKontrola(3, "Gastro lístok", 5)
        PaymentKontrola(4, "Poukážka", 5)
        PaymentKontrola(5, "Kupón", 5)
    End Sub

    Private Sub PaymentKontrola(pIndex As Byte, pNazov As String, pTyp As Integer)
        Dim tmpCN As String = String.Empty
        Dim tmpCT As Integer
        If GetPaymentEntry(pIndex, tmpCN, tmpCT) = _NO_ERROR Then
            If pNazov <> tmpCN Or pTyp <> tmpCT Then
                SetPaymentEntry(pIndex, pNazov, pTyp)
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
