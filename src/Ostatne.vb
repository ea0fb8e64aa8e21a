' Collects string, file, rounding and formatting helpers in a module, plus a shared wrapper around
' one splash window. The file readers and writers decode or encode with code page 1250 or UTF-8,
' and on failure show a message box instead of throwing, returning an empty string or False.
' IbaCisla and IbaPismena both work by calling ChrTran twice, and Num2Str chains Round with
' VratPocetDesatinnychMiestStringFormat. Splash keeps a single shared frmSplash that Text creates
' on first use; Schovat needs Text to have run first.
Imports ObneDor.FiscalModul.ElcomEKasa

Module Ostatne

    ' Implementacia nasledujucich funkcii pre pracu s retazcami pre jazyk Vb.net.
    ' Pre pracu s retazcami jazyka Vb6 podla predlohy Harbour Clipper

    'AddBs()
    'Num2Str()
    'StrTran()

    'StringToByteArray()
    'ByteArrayToString()

    'ChrTran()
    'Replicate()
    'IbaCisla()
    'IbaPismena()
    'IbaPovoleneZnaky()
    'VelkostBajty()

    ' Pridava \ na konci adresara
    Friend Function AddBs(Text As String) As String
        AddBs = Text
        ' Or evaluates both sides, and a backslash is appended only to non-empty text that lacks
        ' one, e.g. "C:\Data" becomes "C:\Data\" while "" stays "".
        If Not (Text.EndsWith("\") Or String.IsNullOrEmpty(Text)) Then
            AddBs = Text & "\"
        End If
    End Function

    ''' <summary>
    ''' Reads the whole file as Windows-1250 text; any read failure is reported in a message box and
    ''' the function returns "".
    ''' </summary>
    Friend Function FileToStr(Subor As String) As String
        Dim fi As New IO.FileInfo(Subor)
        FileToStr = ""
        Try
            Using r As New IO.StreamReader(Subor, System.Text.Encoding.GetEncoding(1250))
                FileToStr = r.ReadToEnd
                r.Close()
            End Using
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Nie je možné načítať súbor: """ & fi.FullName &
                                                 """!" & vbNewLine & vbNewLine & ex.Message,
                                                 "Pozor", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the file, or appends when PridavatNaKoniecSuboru is True, and returns False only
    ''' after showing the error message.
    ''' </summary>
    Friend Function StrToFile(Text As String, Subor As String, Optional PridavatNaKoniecSuboru As Boolean = False) As Boolean
        Dim fi As New IO.FileInfo(Subor)
        StrToFile = True
        Try
            ' StreamWriter does not create folders, so a missing target directory is created
            ' first.
            If Not fi.Directory.Exists Then
                My.Computer.FileSystem.CreateDirectory(fi.DirectoryName)
            End If
            Using w As New IO.StreamWriter(Subor, PridavatNaKoniecSuboru, System.Text.Encoding.GetEncoding(1250))
                w.Write(Text)
                w.Close()
            End Using
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Nie je možné zapísať súbor: """ & fi.FullName & """!" &
                                          vbNewLine & vbNewLine & ex.Message, "Pozor", Windows.Forms.MessageBoxButtons.OK,
                                          System.Windows.Forms.MessageBoxIcon.Stop)
            StrToFile = False
        End Try
    End Function
    ''' <summary>
    ''' Same flow as StrToFile but the text is written as UTF-8, whose .NET encoder emits a
    ''' byte-order mark at the start of a new file.
    ''' </summary>
    Friend Function StrToFileUTF8(Text As String, Subor As String, Optional PridavatNaKoniecSuboru As Boolean = False) As Boolean
        Dim fi As New IO.FileInfo(Subor)
        StrToFileUTF8 = True
        Try
            If Not fi.Directory.Exists Then
                My.Computer.FileSystem.CreateDirectory(fi.DirectoryName)
            End If
            Using w As New IO.StreamWriter(Subor, PridavatNaKoniecSuboru, System.Text.Encoding.UTF8)
                w.Write(Text)
                w.Close()
            End Using
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Nie je možné zapísať súbor: """ & fi.FullName & """!" &
                                          vbNewLine & vbNewLine & ex.Message, "Pozor", Windows.Forms.MessageBoxButtons.OK,
                                          System.Windows.Forms.MessageBoxIcon.Stop)
            StrToFileUTF8 = False
        End Try
    End Function
    ''' <summary>
    ''' ASCIIEncoding replaces every character above code 127 with "?", so accented letters do not
    ''' survive the round trip through ByteArrayToString.
    ''' </summary>
    Friend Function StringToByteArray(Text As String) As Byte()
        Dim a As New System.Text.ASCIIEncoding
        StringToByteArray = a.GetBytes(Text)
    End Function
    Friend Function ByteArrayToString(Text As Byte()) As String
        Dim a As New System.Text.ASCIIEncoding
        ByteArrayToString = a.GetString(Text)
    End Function

    ' Nahradzuje vyhradeny text za zadany postupne vo vsetkych poziciach
    Friend Function StrTran(Text As String, Hladat As String, Nahradit As String) As String

        ' StringBuilder.Replace substitutes every occurrence left to right; an empty Hladat raises
        ' ArgumentException.
        Dim o As New System.Text.StringBuilder(Text)
        Return o.Replace(Hladat, Nahradit).ToString

    End Function
    ' Nahradzuje vyhradene znaky za zadane  - zhoda je a - a, b - b, c ...
    Friend Function ChrTran(Text As String, Hladat As String, Nahradit As String) As String
        ChrTran = Text
        Dim x As String
        ' Each character of Hladat maps to the character at the same index of Nahradit. The pairs
        ' are applied one after another, so a later pair also acts on earlier results:
        ' ChrTran("ab", "ab", "bc") gives "bb" after the first pair and "cc" after the second.
        For a = 0 To Hladat.Length - 1
            ' When Nahradit is shorter than Hladat, the unmatched characters are deleted, e.g.
            ' ChrTran("a-b", "-", "") gives "ab".
            If Nahradit.Length < a + 1 Then
                x = ""
            Else
                x = Nahradit(a)
            End If
            ChrTran = ChrTran.Replace(Hladat(a), x)
        Next
    End Function
    ' RETURN PReText sa zopakuje PRE-krat
    Friend Function Replicate(Text As String, Pocet As Integer) As String
        Dim builder As New System.Text.StringBuilder()
        ' Inserts Pocet copies of Text; a Pocet of 0 yields "" and a negative Pocet raises
        ' ArgumentOutOfRangeException.
        builder.Insert(0, Text, Pocet)
        Return builder.ToString
    End Function

    ' ========================================================================================================
    ''' <summary>
    '''     vráti v texte iba číslice ==> "text1a2b3c" -> "123"
    ''' </summary>
    ''' <param name="Text">text na analýzu</param>
    ''' <returns>text iba z číslic napr. z "text1a2b3c" -> "123"</returns>
    Friend Function IbaCisla(Text As String) As String
        If Text Is Nothing Then Return ""
        ' The inner call strips the digits and leaves exactly the unwanted characters, which the
        ' outer call then deletes. For "text1a2b3c" the inner result is "textabc", and removing
        ' those characters leaves "123".
        Return ChrTran(Text, ChrTran(Text, "0123456789", ""), "").Trim
    End Function

    ' ========================================================================================================
    ''' <summary>
    '''     vráti v texte iba písmená
    ''' </summary>
    ''' <param name="Text">text na analýzu</param>
    ''' <returns>text obsahujúce iba povolené znaky</returns>
    Friend Function IbaPismena(Text As String) As String
        If Text Is Nothing Then Return ""
        ' Same double-ChrTran technique limited to ASCII letters, so accented letters are dropped
        ' too: "Žilina 5" keeps only "ilina".
        Return ChrTran(Text, ChrTran(Text,
                                     "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ", ""),
                               "").Trim
    End Function

    ' ========================================================================================================
    ''' <summary>
    '''     vráti v texte iba povolene znaky (pismena adial,diakritika, cisla)
    ''' </summary>
    ''' <param name="Text">text na analýzu</param>
    ''' <returns>text obsahujúce iba povolené znaky</returns>
    Friend Function IbaPovoleneZnaky(Text As String) As String
        ' Every character outside the allowed set becomes a space. Unlike the two functions
        ' above, the result is not trimmed.
        Return ChrTran(Text, ChrTran(Text,
                                     "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZáäćčďéěíĺľńňóôŕřśšťúůýźžÁÄĆČĎÉĚÍĹĽŃŇÓÔŔŘŚŠŤÚŮÝŹŽ" &
                                     "0123456789~!?@#$%^*()_+|/\-=[]{};:,. ",
                                     " "), Space(Text.Length))
    End Function


    ' Vráti velkost udaja v tvare napr.: 23,5 MB ak pamäťová kapacita je väčšia alebo rovná 1 MB Megabyte
    Friend Function VelkostBajty(Velkost As UInt64) As String
        ' https://docs.microsoft.com/sk-sk/dotnet/visual-basic/language-reference/operators/select-case-statement
        Select Case Velkost
            ' Thresholds are powers of 1024, and the division yields a Double formatted with the
            ' current culture's decimal separator; e.g. 24641536 bytes falls in the third branch
            ' and prints as 23.5 MB.
            Case Is < 1024
                Return Velkost.ToString & " B"
            Case Is < 1024 ^ 2
                Return (Velkost / 1024).ToString("0.0") & " kB"
            Case Is < 1024 ^ 3
                Return (Velkost / 1024 ^ 2).ToString("0.0") & " MB"
            Case Is < 1024 ^ 4
                Return (Velkost / 1024 ^ 3).ToString("0.0") & " GB"
            Case Else
                Return (Velkost / 1024 ^ 4).ToString("0.0") & " TB"
        End Select
    End Function

    ''' <summary>
    ''' Builds a multi-line report of program, user and Windows details, with sections separated by
    ''' blank lines.
    ''' </summary>
    Friend Function SystemInfo() As String
        ' vráti info o program a systéme
        Dim s As String = ""
        s &= String.Format("{0}{1}", "ŠTART PROGRAMU:", vbNewLine)
        ' DateAndTime.Now already has local kind, so ToLocalTime leaves it unchanged.
        s &= String.Format(" Aktuálny dátum, čas: {0}{1}", DateAndTime.Now.ToLocalTime, vbNewLine)
        s &= String.Format("{0}{1}", "", vbNewLine)

        s &= String.Format("{0}{1}", "PROGRAM:", vbNewLine)
        s &= String.Format(" Program: {0}{1}", My.Application.Info.AssemblyName, vbNewLine)
        s &= String.Format(" Cesta: {0}{1}", My.Application.Info.DirectoryPath, vbNewLine)
        s &= String.Format(" Verzia: {0}{1}", FM.Verzia, vbNewLine)
        s &= String.Format(" Dátum EXE: {0}{1}", FM.VerziaDatum, vbNewLine)

        ' PrivateMemorySize64 is a Long and is converted to match the UInt64 parameter of
        ' VelkostBajty.
        s &= String.Format(" Pamäť: {0}{1}",
             VelkostBajty(Convert.ToUInt64(System.Diagnostics.Process.GetCurrentProcess.PrivateMemorySize64)),
             vbNewLine)

        s &= String.Format("{0}{1}", "", vbNewLine)

        s &= String.Format("{0}{1}", "UŽÍVATEĽ:", vbNewLine)
        s &= String.Format(" Užívateľ: {0}{1}", Windows.Forms.SystemInformation.UserName, vbNewLine)
        s &= String.Format(" Názov počítača: {0}{1}", Windows.Forms.SystemInformation.ComputerName, vbNewLine)
        s &= String.Format(" Terminálové pripojenie: {0}{1}",
                           IIf(Windows.Forms.SystemInformation.TerminalServerSession, "Áno", "Nie"),
                           vbNewLine)
        s &= String.Format("{0}{1}", "", vbNewLine)

        s &= String.Format("{0}{1}", "WINDOWS:", vbNewLine)
        s &= String.Format(" Operačný systém: {0}, verzia: {1}{2}",
                           My.Computer.Info.OSFullName.Trim, My.Computer.Info.OSVersion, vbNewLine)

        Return s
    End Function

    ''' <summary>
    ''' Converting to Decimal first makes midpoints round as they read in decimal. For example,
    ''' 2.675 as a Double is slightly below 2.675 and would round to 2.67, but Convert.ToDecimal
    ''' keeps 15 significant digits, giving 2.675, which rounds to 2.68. DesatinneMiesta must be
    ''' between 0 and 28.
    ''' </summary>
    Friend Function Round(Cislo As Double, DesatinneMiesta As Integer) As Double
        Return Convert.ToDouble(Math.Round(Convert.ToDecimal(Cislo), DesatinneMiesta, MidpointRounding.AwayFromZero))
    End Function
    Friend Function Round(Cislo As Decimal, DesatinneMiesta As Integer) As Decimal
        Return Math.Round(Cislo, DesatinneMiesta, MidpointRounding.AwayFromZero)
    End Function
    ''' <summary>
    ''' Rounds to at most MaximalnyPocetDesMiest decimals, then shows at least
    ''' MinimalnyPocetDesMiest. For example, Num2Str(3.14159, 2, 3) gives "3.142" and Num2Str(5, 2,
    ''' 4) gives "5.00"; any comma separator is turned into a dot.
    ''' </summary>
    Friend Function Num2Str(Cislo As Double, MinimalnyPocetDesMiest As Integer, MaximalnyPocetDesMiest As Integer) As String
        Dim c As Double = Round(Cislo, MaximalnyPocetDesMiest)
        Return c.ToString(VratPocetDesatinnychMiestStringFormat(c, MinimalnyPocetDesMiest)).Replace(",", ".")
    End Function

    ''' <summary>
    ''' Rounds to the nearest multiple: RoundX(7.3, 0.5) computes 14.6, rounds it to 15, and returns
    ''' 7.5. A zero multiple avoids division and rounds to a whole number.
    ''' </summary>
    Friend Function RoundX(ByVal pCislo As Decimal, ByVal pZaokruhlitNaCislo As Decimal) As Decimal

        'Zaokrúhľovanie desatinného čísla na zadaný násobok
        If pZaokruhlitNaCislo <> 0 Then
            Return (Math.Round((pCislo / pZaokruhlitNaCislo), 0, MidpointRounding.AwayFromZero) * pZaokruhlitNaCislo)
        Else
            Return Math.Round(pCislo, 0, MidpointRounding.AwayFromZero)
        End If

    End Function

    ' ========================================================================================================
    ''' <summary>
    '''     vrati zaokruhlene cislo na pat centov (cez napr x 0.05)
    ''' </summary>
    ''' <param name="pCislo">cislo</param>
    Friend Function RoundNaPatCentov(ByVal pCislo As Decimal) As Decimal

        ' Only the magnitude is rounded and the sign is restored afterwards, so negative amounts
        ' round symmetrically with positive ones.
        Dim jeZaporny As Boolean = pCislo < 0
        pCislo = Math.Abs(pCislo)
        ' Magnitudes up to 0.02 would fall to 0 in RoundX (0.02 / 0.05 = 0.4), so they become 0.05
        ' instead, while exactly 0 skips this branch and stays 0. For example, 0.125 gives 2.5,
        ' which rounds to 3, returning 0.15.
        If pCislo > 0 AndAlso pCislo <= 0.02D Then
            Return 0.05D * If(jeZaporny, -1, 1)
        Else
            Return RoundX(pCislo, 0.05D) * If(jeZaporny, -1, 1)
        End If

    End Function

    Friend Function VratPocetDesatinnychMiestStringFormat(Cislo As Double, Optional Minimalne As Integer = 0) As String
        ' The "." in the custom format below renders as this culture separator, so splitting on it
        ' isolates the fractional digits.
        Dim oddelovac As Char = Convert.ToChar(Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        ' Formats the value with 17 decimals, trims trailing zeros and measures the part after the
        ' separator: 2.5 becomes "2.50000000000000000", then "2.5", then one digit, giving "0.0".
        Dim d As Integer = Convert.ToDecimal(Cislo).ToString("0.00000000000000000").TrimEnd("0"c).Split(oddelovac)(1).Length
        If d < Minimalne Then d = Minimalne
        Return $"0.{Replicate("0", d)}"
    End Function

    ''' <summary>
    ''' An architecture string containing "64" selects the ProgramFiles(x86) variable; otherwise the
    ''' ProgramFiles special folder is kept.
    ''' </summary>
    Friend Function VratProgramFilesX86Adresar() As String
        Dim ProcessorArchitecture As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        Dim Vysledok As String = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        ' ak je to 32 bit, tak vrati dir 32 bit
        If Not (ProcessorArchitecture Is Nothing) AndAlso ProcessorArchitecture.Contains("64") Then
            ' ak je to 64 bit, tak vrati dir 32 bit
            Vysledok = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If
        ' Falls back to the ProgramFiles special folder when the ProgramFiles(x86) variable is not
        ' defined.
        If Vysledok Is Nothing Then
            Vysledok = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        End If
        Return Vysledok
    End Function

    ''' <summary>
    ''' Empty text returns "" whatever the width. Otherwise the left padding is half the spare
    ''' width, rounded down by integer division, and PadRight fills the rest: PadCenter("abc", 8)
    ''' gives two spaces, then "abc", then three spaces.
    ''' </summary>
    Friend Function PadCenter(Text As String, Velkost As Integer) As String
        If Text.Length = 0 Then
            Return String.Empty
        Else
            If Text.Length - 1 >= Velkost Then
                Return Text
            Else
                Return (Space((Velkost - Text.Length) \ 2) & Text).PadRight(Velkost)
            End If
        End If

    End Function

    Friend Function PadText(Text1 As String, Text2 As String, Velkost As Integer) As String
        ' Right-aligns Text2 so that it ends at column Velkost: PadText("Suma", "12.50", 12) pads
        ' "Suma" to 7 characters. A longer Text1 is left as is, so the line grows, and a Text2
        ' longer than Velkost gives a negative width that PadRight rejects.
        Text1 = Text1.PadRight((Velkost - Text2.Length), Chr(32))
        Return $"{Text1}{Text2}"
    End Function

    ''' <summary>
    ''' FormD splits accented letters into a base letter plus combining marks, e.g. "Ž" into "Z" and
    ''' a caron; dropping the nonspacing marks turns "Žilina" into "Zilina".
    ''' </summary>
    Friend Function RemoveDiacritics(s As String) As String
        'Diacritics remove 
        s = s.Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To s.Length - 1
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(s(i)) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(s(i))
        Next
        Return sb.ToString
    End Function

End Module

Public Class Splash

    ''' <summary>
    ''' Created lazily by Inicializacia and then reused for every later call.
    ''' </summary>
    Shared Okno As frmSplash

    ''' <summary>
    ''' Show runs on every update, so a window hidden by Schovat becomes visible again.
    ''' </summary>
    Private Shared Sub Inicializacia()

        If Okno Is Nothing Then Okno = New frmSplash

        Okno.Show()

    End Sub

    ''' <summary>
    ''' A positive PokusCislo adds the attempt number, e.g. Text("Pripájam", 2) shows "Pripájam...
    ''' (pokus č.2)"; otherwise only "..." is appended.
    ''' </summary>
    Public Shared Sub Text(Text As String, Optional PokusCislo As Integer = 0)

        Inicializacia()

        If PokusCislo > 0 Then
            Okno.lblOznam.Text = String.Format("{0}... (pokus č.{1})", Text, PokusCislo)
        Else
            Okno.lblOznam.Text = String.Format("{0}...", Text)
        End If
        ' Pumps pending messages so that the label repaints while the caller keeps the UI thread
        ' busy.
        Application.DoEvents()

    End Sub

    Public Shared Sub Schovat()

        ' Hides the window without disposing it, and a later Text call shows the same window
        ' again. Okno is set only through Text, so Text must have run before this call.
        Okno.Hide()

    End Sub

End Class
