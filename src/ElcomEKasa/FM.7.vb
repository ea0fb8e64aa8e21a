Namespace ElcomEKasa
Partial Public Class FM

#Region " Konštanty verzie "

    Private Const VerziaFM As String = "1.03.018"
    Private Const VerziaFMDatum As String = "30.06.2022"
    Private Const NazovFM As String = "Fiscal Modul Elcom EFox eKasa"
    ''' <summary>
    ''' Message texts for the cover and paper checks, shown before printing and after documents.
    ''' </summary>
    Private Const ChybaOtvorenyKryt As String = "Tlačiareň má otvorený kryt!"
    Private Const ChybaSkoroPapier As String = "V tlačiarni dochádza papier!"
    Private Const ChybaPapier As String = "V tlačiarni chýba papier!"

#End Region

End Class
End Namespace
