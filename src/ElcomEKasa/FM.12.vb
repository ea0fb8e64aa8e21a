Namespace ElcomEKasa
Partial Public Class FM

#Region " Bloček "

    ''' <summary>
    ''' Prints one item in VAT group 5 with quantity 1 and a 100% base. Payments follow the same
    ''' rounding rules as PrintFiscalReceipt. Any failing step shows the error and returns False.
    ''' </summary>
    Private Function PrintInvoice(p_Multi As Boolean, p_Id As String, p_TextUhrady As String, p_Suma As Double, p_Poznamka As String) As Boolean
        Dim POS As Integer

        Dim VAT_A As Decimal = 1 '100% základ
        Dim VAT_Group As Integer = 5

        If p_Multi AndAlso UhradaFaMulti.Platidla.Pouzite Then
            ' suhlas suctu
            If UhradaFaMulti.Platidla.JeSucetOK = False Then
                MBx("PrintInvoice: súčet platidiel nie je dostatočný!")
                Return False
            End If
        End If

        TlaceneLogoZapnut()

        POS = BeginFiscal(p_Id, eDokladTyp.UhradaFa)

        If POS <> _NO_ERROR Then
            ZobrazLastError("BeginFiscal", POS)
            Return False
        End If

        Dim cislo3 As Integer

        ' The sign selects the item type, and the amount is always sent positive: -25.50 prints
        ' 25.50 as item type 3.
        If p_Suma >= 0 Then
            cislo3 = 1
        Else
            cislo3 = 3
        End If

        Dim tmpSuma As Decimal = Math.Abs(p_Suma)
        Dim tmpSuma2 As Decimal = tmpSuma
        POS = SaleItem(cislo3, p_TextUhrady, tmpSuma2, VAT_A, VAT_Group, tmpSuma, String.Empty, String.Empty)
        If POS <> _NO_ERROR Then
            ZobrazLastError("SaleItem-FA", POS)
            Return False
        End If

        If PridajTextoveRiadky(p_Poznamka) = False Then Return False

        If JeZaokruhlovanieNaPatCentov Then
            If p_Multi AndAlso UhradaFaMulti.Platidla.Pouzite Then
                ' skontrolovaný súčet z platidiel
                For Each s1 In UhradaFaMulti.Platidla.Zoznam
                    POS = Payment(UhradaFaMulti.SumaCelkom, s1.CiastkaNaPatCentov, s1.Typ, "", "")
                    If POS <> _NO_ERROR Then
                        ZobrazLastError("Payment cyklus", POS)
                        Return False
                    End If
                Next
            Else
                POS = Payment(p_Suma, RoundNaPatCentov(p_Suma), 1, "", "")
                If POS <> _NO_ERROR Then
                    ZobrazLastError("Payment", POS)
                    Return False
                End If
            End If
        Else
            POS = Payment(p_Suma, p_Suma, 1, "", "")
            If POS <> _NO_ERROR Then
                ZobrazLastError("Payment", POS)
                Return False
            End If
        End If

        POS = EndFiscalReceipt()
        If POS <> _NO_ERROR Then
            ZobrazLastError("EndFiscalReceipt", POS)
            Return False
        End If

        TlaceneLogoVypnut()

        Return True
    End Function

    ''' <summary>
    ''' Prints a cash movement document. printRecCash sends the amount with four decimals and
    ''' payment entry 1, followed by the description lines. Errors are shown and their codes
    ''' returned unchanged; a description line that fails to print returns _ERROR.
    ''' </summary>
    Private Function Cash(ByVal pTransactionId As String, ByVal pSuma As Decimal, ByVal pPopis As String, ByVal pVyber As Boolean) As Integer
        Dim POS As Integer

        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        TlaceneLogoZapnut()

        If Not pVyber Then
            POS = BeginFiscal(pTransactionId, eDokladTyp.Vklad)
        Else
            POS = BeginFiscal(pTransactionId, eDokladTyp.Vyber)
        End If

        If POS <> _NO_ERROR Then
            ZobrazLastError("BeginFiscal-Cash", POS)
            Return POS
        End If

        CommandNum = SendCommand("printRecCash", FormatDecimalToString(pSuma) & CONST_Command_HT & "1", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            ZobrazLastError("printRecCash", CommandNum)
            Return CommandNum
        End If

        If PridajTextoveRiadky(pPopis) = False Then Return _ERROR

        POS = EndFiscalReceipt()
        If POS <> _NO_ERROR Then
            ZobrazLastError("EndFiscalReceipt", POS)
            Return POS
        End If

        TlaceneLogoVypnut()

        Return _NO_ERROR

    End Function
#End Region

End Class
End Namespace
