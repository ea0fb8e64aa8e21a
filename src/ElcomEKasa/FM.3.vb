Namespace ElcomEKasa
Partial Public Class FM

#Region " MsgBox wrappers "

    ''' <summary>
    ''' Joins the non-empty lines with CRLF. Type 0 shows an error box, 1 a warning, 2 information;
    ''' any other type shows nothing.
    ''' </summary>
    Private Sub MBxvi(Typ As Integer, Riadok1 As String, Riadok2 As String, Riadok3 As String)
        'max. cca 100 znakov
        Dim s As String = ""

        If Not String.IsNullOrEmpty(Riadok1) Then s = Riadok1
        If Not String.IsNullOrEmpty(Riadok2) Then s = $"{s}{vbCrLf}{Riadok2}"
        If Not String.IsNullOrEmpty(Riadok3) Then s = $"{s}{vbCrLf}{Riadok3}"

        Select Case Typ
            Case 0
                MessageBox.Show(s, Nazov, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 1
                MessageBox.Show(s, Nazov, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Case 2
                MessageBox.Show(s, Nazov, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
    End Sub

    Private Sub MBx(ByVal Riadok1 As String, Optional ByVal Riadok2 As String = "", Optional ByVal Riadok3 As String = "")
        MBxvi(0, Riadok1, Riadok2, Riadok3)
    End Sub

    Private Sub MBv(ByVal Riadok1 As String, Optional ByVal Riadok2 As String = "", Optional ByVal Riadok3 As String = "")
        MBxvi(1, Riadok1, Riadok2, Riadok3)
    End Sub

    Private Sub MBi(ByVal Riadok1 As String, Optional ByVal Riadok2 As String = "", Optional ByVal Riadok3 As String = "")
        MBxvi(2, Riadok1, Riadok2, Riadok3)
    End Sub

#End Region

#Region " Spojenie COM/RS232 "
    ''' <summary>
    ''' Opens the connection for the configured interface and stores the new handle. A handle of 0
    ''' means failure: it hides the splash screen and shows an error box. SendCommand also calls
    ''' this to reconnect over LAN.
    ''' </summary>
    Private Function Spojenie() As Boolean
        Select Case Me.TypSpojenia
            Case eTypKomunikacie.USB
                _Handle = _EFox_ConnectUSB(Me.ComPort)
                If Me.Handle = 0 Then
                    Splash.Schovat()
                    MBx("Nepodarilo sa otvoriť spojenie s fiškálnou tlačiarňou pripojenou pomocou rozhrania USB!", String.Format("COM port: ""{0}"".", Me.ComPort))
                    Return False
                End If
            Case eTypKomunikacie.LAN
                _Handle = _EFox_ConnectTCP(Me.LanAdresa)
                If Me.Handle = 0 Then
                    Splash.Schovat()
                    MBx("Nepodarilo sa otvoriť spojenie s fiškálnou tlačiarňou pripojenou pomocou rozhrania LAN!", String.Format("Adresa: ""{0}"".", Me.LanAdresa))
                    Return False
                End If
            Case eTypKomunikacie.COM
                _Handle = _EFox_ConnectRS232(Me.ComPort, Me.ComPortRychlost, 2)
                If Me.Handle = 0 Then
                    Splash.Schovat()
                    MBx("Nepodarilo sa otvoriť spojenie s fiškálnou tlačiarňou pripojenou pomocou rozhrania COM!", String.Format("COM port: ""{0}"", rýchlosť: ""{1}"".", Me.ComPort, Me.ComPortRychlost))
                    Return False
                End If
        End Select

        Return True
    End Function
#End Region
End Class
End Namespace
