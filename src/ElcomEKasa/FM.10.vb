Namespace ElcomEKasa
Partial Public Class FM

#Region " Servisné funkcie "

    ''' <summary>
    ''' The device format is ddMMyyyyHHmmss with a four-digit year. Seconds are sent, although
    ''' GetDateTime reads only minutes back.
    ''' </summary>
    Private Function SetDateTime(ByVal pDatumCas As Date) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        Dim FMDatum As String

        FMDatum = pDatumCas.Day.ToString("00") & pDatumCas.Month.ToString("00") & pDatumCas.Year.ToString & pDatumCas.Hour.ToString("00") & pDatumCas.Minute.ToString("00") & pDatumCas.Second.ToString("00")
        CommandNum = SendCommand("setDate", FMDatum, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

#End Region

End Class
End Namespace
