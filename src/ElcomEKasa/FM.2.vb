Namespace ElcomEKasa
Partial Public Class FM

#Region " Premenné "

    Private ReadOnly Property TypSpojenia As eTypKomunikacie

    ''' <summary>
    ''' 0 means not connected; set by Spojenie and cleared by Destroy.
    ''' </summary>
    Private ReadOnly Property Handle As Integer

    ''' <summary>Objekt bločku.</summary>
    Private ReadOnly Property Paragon As Paragon

    Private ReadOnly Property UhradaFaMulti As UhradaFaMulti

#End Region
End Class
End Namespace
