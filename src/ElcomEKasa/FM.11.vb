Namespace ElcomEKasa
Partial Public Class FM

#Region " Reporty "
    ' eKasa: Print_Report


    Private Function PrintReport(ByVal pReportType As Integer, ByVal pPrintoutType As Integer, ByVal pStartPoint As String, ByVal pEndPoint As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("printReport", pReportType & CONST_Command_HT & pPrintoutType & CONST_Command_HT & pStartPoint & CONST_Command_HT & pEndPoint, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Covers whole days, from 00:00 of the start day to 23:59 of the end day. Report type 2 is
    ''' used, with printout 1 for detailed and 2 for summary. A non-empty note prints as a separate
    ''' non-fiscal document only after success, and its result is part of the return value.
    ''' </summary>
    Private Function PrintReport(ByVal pDatumCasOd As Date, ByVal pDatumCasDo As Date, ByVal pPodrobna As Boolean, ByVal pPoznamka As String) As Boolean
        Dim p_Result As Boolean = True
        Dim returnKasaPlatca As Boolean = True
        Dim printoutType As Integer

        Dim p_StartPoint As String = Format(pDatumCasOd, "ddMMyyyy") & "0000"
        Dim p_EndPoint As String = Format(pDatumCasDo, "ddMMyyyy") & "2359"

        'printoutType = 1 podrobná, 2 súhrnná

        If pPodrobna Then
            printoutType = 1
        Else
            printoutType = 2
        End If

        If PrintReport(2, printoutType, p_StartPoint, p_EndPoint) <> _NO_ERROR Then
            p_Result = False
        Else
            p_Result = True
        End If

        If p_Result And String.IsNullOrEmpty(pPoznamka) = False Then
            returnKasaPlatca = PrintNonFiscalReceipt(pPoznamka)
        End If

        Return (p_Result And returnKasaPlatca)
    End Function

    Private Function GetFiscalState(ByRef pDeviceFiscalState As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pDeviceFiscalState = 0

        CommandNum = SendCommand("getProperty", "2", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        pDeviceFiscalState = Integer.Parse(ReturnStr.Split(CONST_Command_HT)(1))

        Return _NO_ERROR
    End Function

#End Region

End Class
End Namespace
