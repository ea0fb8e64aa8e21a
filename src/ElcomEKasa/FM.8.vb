Namespace ElcomEKasa
Partial Public Class FM

#Region " Služobné / Špeciálne situácie "

    ''' <summary>
    ''' Returns 0 on success, otherwise the device code. Inicializacia calls EndTraining, so the
    ''' printer starts outside training mode.
    ''' </summary>
    Public Function BeginTraining() As Integer

        Dim returnStr As String = ""
        Dim commandNum As Integer

        commandNum = SendCommand("beginTraining", "", returnStr)

        If commandNum <> _NO_ERROR Then
            Return commandNum
        Else
            Return _NO_ERROR
        End If

    End Function

    Public Function EndTraining() As Integer

        Dim returnStr As String = ""
        Dim commandNum As Integer

        commandNum = SendCommand("endTraining", "", returnStr)

        If commandNum <> _NO_ERROR Then
            Return commandNum
        Else
            Return _NO_ERROR
        End If

    End Function

#End Region

End Class
End Namespace
