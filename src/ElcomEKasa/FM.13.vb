Namespace ElcomEKasa
Partial Public Class FM

#Region " eKasa funkcie - posledný paragón a doklady "
    ''' <summary>
    ''' The response has eight tab fields: date as ddMMyyyyHHmmss, number, registration state, UID,
    ''' OKP, PKP, eKasa error code and text. An empty date field means no document exists yet and
    ''' leaves the date as Nothing. All outputs are reset first, so a failed command yields number
    ''' 0. A response that cannot be parsed returns _ERROR.
    ''' </summary>
    Private Function GetLastRegisteredReceiptInfo(ByRef p_Datum As Date, ByRef p_Cislo As Integer, ByRef p_Stav As eStavRegistracie, ByRef p_UID As String, ByRef p_OKP As String, ByRef p_PKP As String, ByRef p_eKasaChybaKod As Integer, ByRef p_eKasaChybaPopis As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        p_Datum = Nothing
        p_Cislo = 0
        p_Stav = eStavRegistracie.Nedefinovana
        p_UID = String.Empty
        p_OKP = String.Empty
        p_PKP = String.Empty
        p_eKasaChybaKod = 0
        p_eKasaChybaPopis = String.Empty

        CommandNum = SendCommand("getLastRegisteredReceiptInfo", "", ReturnStr)
        Dim parseError As Boolean
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Try
            ' zariadenie nemusí mať ešte vytvorený žiadny doklad

            If ReturnStr.Split(CONST_Command_HT)(0).Length > 0 Then
                p_Datum = Date.ParseExact(ReturnStr.Split(CONST_Command_HT)(0), "ddMMyyyyHHmmss", System.Globalization.CultureInfo.InvariantCulture)
            End If

            p_Cislo = Integer.Parse(ReturnStr.Split(CONST_Command_HT)(1))
            p_Stav = CType(Integer.Parse(ReturnStr.Split(CONST_Command_HT)(2)), eStavRegistracie)
            p_UID = ReturnStr.Split(CONST_Command_HT)(3)
            p_OKP = ReturnStr.Split(CONST_Command_HT)(4)
            p_PKP = ReturnStr.Split(CONST_Command_HT)(5)
            p_eKasaChybaKod = Integer.Parse(ReturnStr.Split(CONST_Command_HT)(6))
            p_eKasaChybaPopis = ReturnStr.Split(CONST_Command_HT)(7)


        Catch ex As Exception
            parseError = True
        End Try

        If parseError Then
            Return _ERROR
        Else
            Return _NO_ERROR
        End If
    End Function

    Private Function PrintUnsentDataMsgReport() As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        ' Lists unsent messages from midnight seven days ago up to now. On failure the printer is
        ' reset before the error is returned.
        CommandNum = SendCommand("printUnsentDataMsgReport", "1" & CONST_Command_HT & "1" & CONST_Command_HT & Now.Date.AddDays(-7).ToString("ddMMyyyyHHmm") & CONST_Command_HT & Now.ToString("ddMMyyyyHHmm"), ReturnStr)
        '                                                     byDevLinkAddress   byTimeRange    od   -->    do
        If CommandNum <> _NO_ERROR Then
            ResetFiscalPrinter()
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns False for any command error.
    ''' </summary>
    Private Function PrintDuplicateReceipt() As Boolean
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        CommandNum = SendCommand("printDuplicateReceipt", "", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return False
        End If

        Return True
    End Function

#End Region

End Class
End Namespace
