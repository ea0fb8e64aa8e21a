' Drives a fiscal receipt printer through the native eKasaEFoxComm.dll. The constructor picks USB,
' LAN or RS232 from its arguments, Inicializacia connects and reads device settings and VAT
' groups, and Destroy disconnects. Most operations go through SendCommand, which sends a named
' command with tab-separated parameters and reads back a tab-separated response. Receipts, invoice
' payments and cash movements instead call the DLL's item and payment entry points between
' BeginFiscal and EndFiscalReceipt. A receipt or invoice payment is collected in a Paragon or
' UhradaFaMulti object between its create and close calls; the close call prints it and then
' checks the result against the transaction status or document counter. Public methods return
' Boolean and show message boxes, while private helpers pass the DLL's integer codes upward with 0
' as success.
Namespace ElcomEKasa
''' <summary>
''' Objekt hlavnej triedy modulu (FM) pre komunikáciu s fiškálnou tlačiarňou Elcom EFox eKasa.
''' </summary>
Partial Public Class FM

#Region " Konštanty návratových hodnôt "
    ''' <summary>
    ''' _NO_ERROR matches the DLL's success code: the wrappers compare native results against 0 and
    ''' pass any other value back up unchanged. _ERROR is used only for failures found on this side,
    ''' such as an unparsable response or an unsupported argument.
    ''' </summary>
    Private Const _NO_ERROR As Integer = 0
    Private Const _ERROR As Integer = -1
#End Region

#Region " Konštanty SDK "

    ''' <summary>Konštanta definujúca horizontálny tabulátor.</summary>
    Private Const CONST_Command_HT As Char = ChrW(&H9)

    ''' <summary>Konštanta definujúca prechod nového riadku.</summary>
    Private Const CONST_Command_NL As Char = ChrW(&HA)

    Private Const TT_SALE As Integer = 1
    Private Const TT_RETURN As Integer = 2
    Private Const TT_INVOICE As Integer = 3

    ''' <summary>
    ''' Aliases passed to GetData (FP_GD_*) or GetTotalizer (FP_GT_*); both helpers take the value
    ''' from the first tab field of the response.
    ''' </summary>
    Private Const FP_GD_FP_FIRMWARE As Integer = 31
    Private Const FP_GD_PRINTER_ID As Integer = 32
    Private Const FP_GD_TPN_ID As Integer = 33
    Private Const FP_GD_CASH_IN_CNT As Integer = 41
    Private Const FP_GD_CASH_OUT_CNT As Integer = 42
    Private Const FP_GD_FISCAL_REC_CNT As Integer = 46
    Private Const FP_GD_SIMP_INVOICE As Integer = 50
    Private Const FP_GD_Z_REPORT_RCD_CNT As Integer = 75
    Private Const FP_GD_DAILY_TOTAL As Integer = 2
    Private Const FP_GD_CASH_IN_TOTAL As Integer = 8
    Private Const FP_GD_CASH_OUT_TOTAL As Integer = 9
    Private Const FP_GT_INVOICE As Integer = 16
    Private Const FP_GT_INVOICE_REFUND As Integer = 18
    Private Const FP_GD_GRAND_TOTAL As Integer = 3
#End Region

#Region " Konštanty verzie "

    Private Const VerziaFM As String = "1.03.018"
    Private Const VerziaFMDatum As String = "30.06.2022"
    Private Const NazovFM As String = "Fiscal Modul Elcom EFox eKasa"
    ''' <summary>
    ''' Fixed warnings shown by TestTlaciarnePredTlacou, by Inicializacia and by the closing methods
    ''' after their paper check.
    ''' </summary>
    Private Const ChybaOtvorenyKryt As String = "Tlačiareň má otvorený kryt!"
    Private Const ChybaSkoroPapier As String = "V tlačiarni dochádza papier!"
    Private Const ChybaPapier As String = "V tlačiarni chýba papier!"

#End Region

    ''' <summary>Dátum, od ktorého sa suma platby v hotovosti zaokrúhľuje na 5 centov.</summary>
    Private Const constDatumPlatnostiZaokruhlovaniaNaPatCentov As Date = #7/1/2022#

#Region " Enumerácie "
    ''' <summary>
    ''' Document kinds accepted by BeginFiscal, which maps Blocek, Vklad, Vyber and UhradaFa to
    ''' receipt types 1, 3, 4 and 5; Nedefinovany maps to nothing, so BeginFiscal returns _ERROR for
    ''' it.
    ''' </summary>
    Private Enum eDokladTyp
        Nedefinovany
        Blocek
        Vklad
        Vyber
        UhradaFa
    End Enum

    ''' <summary>
    ''' Chosen once by the constructor from the port, speed and LAN arguments. Spojenie reads it to
    ''' pick the DLL connect function, and SendCommand reads it to decide whether a reconnect is
    ''' allowed.
    ''' </summary>
    Private Enum eTypKomunikacie
        Nedefinovane
        USB
        LAN
        COM
    End Enum

    ''' <summary>
    ''' Registration states parsed from the third field of the getLastRegisteredReceiptInfo response
    ''' with a plain CType cast, so a number outside these members still converts without an error.
    ''' </summary>
    Private Enum eStavRegistracie
        Nedefinovana = 0 'fp.FP_RS_UNDEFINED
        Uspesna = 1 'fp.FP_RS_OK
        NebolaZacata = 2 'fp.FP_RS_NOT_STARTED
        NebolaDokoncena = 3 'fp.FP_RS_NOT_FINISHED
        OfflineInternet = 4 'fp.FP_RS_OFFLINE_INTERNET
        OfflineChybaFS = 5 'fp.FP_RS_OFFLINE_FS_ERROR
        OfflineTimeout = 6 'fp.FP_RS_OFFLINE_TIMEOUT
        Zamietnuta = 7 'fp.FP_RS_REJECTED
        Neznama_TrebaEndFiscal = 8
        Neznama_TrebaReset = 9
    End Enum
#End Region

#Region " Premenné "

    ''' <summary>
    ''' Set only in the constructor; decides which connect function Spojenie calls and whether
    ''' SendCommand may reconnect.
    ''' </summary>
    Private ReadOnly Property TypSpojenia As eTypKomunikacie

    ''' <summary>
    ''' Native connection handle: filled by Spojenie, passed to each DLL call, and set back to 0 by
    ''' Destroy after a successful disconnect. A value of 0 is how a failed connect is detected.
    ''' </summary>
    Private ReadOnly Property Handle As Integer

    ''' <summary>Objekt bločku.</summary>
    Private ReadOnly Property Paragon As Paragon

    ''' <summary>
    ''' Open invoice-payment document, created by ParagonUhradaFaMultiVytvorit and dropped by
    ''' ParagonUhradaFaMultiZahodit; while it is Nothing, the ParagonUhradaFaMulti_* members return
    ''' defaults or show an error.
    ''' </summary>
    Private ReadOnly Property UhradaFaMulti As UhradaFaMulti

#End Region

    ''' <summary>Objekt, ktorý šetrí zdrojmi operačného systému.</summary>
    Private ReadOnly Uspora As New UspornyRezim

    ''' <summary>
    ''' True after training mode was last switched on successfully through TreningovyRezim;
    ''' ParagonUlozitTextovuKopiu reads it to stop saving text copies.
    ''' </summary>
    Private TreningovyRezimZapnuty As Boolean

    ''' <summary>BackgroundWorker testu komunikácie.</summary>
    Private WithEvents TestKomunikacieBGW As System.ComponentModel.BackgroundWorker

    ''' <summary>Výsledok testu komunikácie.</summary>
    Private TestKomunikacieVysledok As Boolean


#Region " Vlastnosti triedy "

    ''' <summary>Príznak stavu objektu modulu pripraveného na komunikáciu s fiškálnou tlačiarňou.</summary>
    Public ReadOnly Property OK As Boolean

    ''' <summary>Cesta k DATA adresárov fiškálnej tlačiarne.</summary>
    Public ReadOnly Property CestaHDD As String

    Public ReadOnly Property CestaPrintDefinitions As String

    Public ReadOnly Property VypnutVarovanieInternet As Boolean

    Public ReadOnly Property RestUrl As String

    Public Property DPH_ZHora As Boolean = True

    ''' <summary>
    ''' DPH_A, DPH_B and DPH_C hold the rates NacitajDPH reads from VAT groups 1 to 3. All three are
    ''' zeroed when the device reports VatSummaryPrinting as 0, and PrintFiscalReceipt then sends A
    ''' and B items with VAT id 3.
    ''' </summary>
    Public ReadOnly Property DPH_A As Decimal

    Public ReadOnly Property DPH_B As Decimal

    Public ReadOnly Property DPH_C As Decimal

    ''' <summary>
    ''' Holds a COMn name for USB and RS232 connections and is empty for LAN, where LanAdresa holds
    ''' address:port instead.
    ''' </summary>
    Public ReadOnly Property ComPort As String

    Public ReadOnly Property ComPortRychlost As Integer

    Public ReadOnly Property LanAdresa As String

    Public ReadOnly Property RDP As Boolean

    Public ReadOnly Property LCDComPort As String

    ''' <summary>
    ''' Characters per printed line, read from FontALineLength in Inicializacia (40 when
    ''' unreadable). Item names and the lines sent by PridajTextoveRiadky and PrintNonFiscalReceipt
    ''' are cut to this width.
    ''' </summary>
    Public ReadOnly Property SirkaTlace As Integer

    ''' <summary>
    ''' Item limit read from NumDataMsgItems (256 when unreadable); ParagonUzatvorit refuses a
    ''' receipt with more items than this.
    ''' </summary>
    Public ReadOnly Property MaximalnyPocetPoloziek As Integer

    Public ReadOnly Property Firmware As String

    ''' <summary>Verzia komunikačného protokolu (napr. 1.19).</summary>
    Public ReadOnly Property Protokol As String

    ''' <summary>Sériové číslo zariadenia FM.</summary>
    Public ReadOnly Property SN As String

    Public ReadOnly Property ExterneSN As String

    Public ReadOnly Property ExpiraciaAU As Date

    ''' <summary>
    ''' DKP, DIC, IcDPH and ICO are read from the eKasa properties in Inicializacia and hold the
    ''' text --- DEMO --- when a query fails; only DKP is passed through IbaCisla.
    ''' </summary>
    Public ReadOnly Property DKP As String

    Public ReadOnly Property DIC As String

    Public ReadOnly Property IcDPH As String

    Public ReadOnly Property ICO As String

    Public ReadOnly Property Heslo As String

    ''' <summary>
    ''' JeMoznyPredajVratneObaly and JeMoznyPredajUhradaFa become True only when NacitajDPH finds
    ''' VAT group 4 or 5 of the expected kind with a zero rate. They gate returnable-packaging items
    ''' and invoice payments.
    ''' </summary>
    Public ReadOnly Property JeMoznyPredajVratneObaly As Boolean

    Public ReadOnly Property JeMoznyPredajUhradaFa As Boolean

    ''' <summary>
    ''' Set True in Inicializacia before NacitajDPH runs, so a VAT group of the wrong kind can reset
    ''' it to False; a successful daily closing sets it True again.
    ''' </summary>
    Public ReadOnly Property JeMoznyPredaj As Boolean

    ''' <summary>
    ''' Predicted next receipt number from NacitajBuduce_ParagonCislo_CisloDU. ParagonUzatvorit
    ''' replaces it with the device's registered number after printing; Paragon_CisloDU holds the
    ''' daily-closing number from VratBuduce_CisloDU.
    ''' </summary>
    Public ReadOnly Property Paragon_Cislo As Integer

    Public ReadOnly Property Paragon_CisloDU As Integer

    ''' <summary>
    ''' Result of the last ParagonUzatvorit; ParagonVytvorit resets it to False.
    ''' </summary>
    Public ReadOnly Property Paragon_VytlacenyOK As Boolean

    ''' <summary>
    ''' True when the device's bitmap memory is partly used, as tested by
    ''' VratPouzitieGrafickehoLoga; only then do TlaceneLogoZapnut and TlaceneLogoVypnut change
    ''' HeaderBitmap.
    ''' </summary>
    Public ReadOnly Property GrafickeLogo As Boolean

    ''' <summary>
    ''' Format profile for receipts. ParagonUzatvorit sends nothing for 3 and sends any other
    ''' accepted value as FormatProfile before printing.
    ''' </summary>
    Private _paragon_Design As Integer = 3

    Public Property Paragon_Design As Integer
        Get
            Return _paragon_Design
        End Get
        Set(value As Integer)
            ' Values outside 1 to 4 are ignored without notice, so setting 7 keeps the previous
            ' design.
            If value > 0 And value < 5 Then
                _paragon_Design = value
            End If
        End Set
    End Property

    Public ReadOnly Property ParagonUhradaFa_ID As String
        Get
            ' Empty string when no invoice-payment object exists; ParagonUhradaFa then passes that
            ' empty text to PrintInvoice as the transaction ID.
            If UhradaFaMulti Is Nothing Then
                Return String.Empty
            Else
                Return UhradaFaMulti.ID
            End If
        End Get
    End Property

    Friend _ParagonPosledny_SumaCelkom As Decimal

    Public ReadOnly Property ParagonPosledny_SumaCelkom As Decimal
        Get
            Return _ParagonPosledny_SumaCelkom
        End Get
    End Property

#End Region

#Region " WinAPI funkcie "

    ''' <summary>
    ''' Returns a connection handle for the given COM port name, and Spojenie treats 0 as failure.
    ''' As with each LPStr parameter in these declarations, the string is marshalled as an ANSI
    ''' pointer.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectUSB")>
    Private Shared Function _EFox_ConnectUSB(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPort As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Takes the address:port text built by the constructor; a handle of 0 means the connection
    ''' failed.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectTCP")>
    Private Shared Function _EFox_ConnectTCP(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pAddresa As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Spojenie passes the COM name, the configured speed and a fixed link address of 2.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectRS232")>
    Private Shared Function _EFox_ConnectRS232(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPort As String, ByVal pCommSpeed As Integer, ByVal pDevLinkAdr As Byte) _
       As Integer
    End Function

    ''' <summary>
    ''' Executes a named command with tab-separated parameters and returns only a status code. The
    ''' response text has to be fetched afterwards with GetLastCommandResponse on the same handle,
    ''' as SendCommand does.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="SendCommand")>
    Private Shared Function _EFox_SendCommand(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pCommandName As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pCommandParams As String) _
       As Integer
    End Function


    ''' <summary>
    ''' Copies the last command's response into the caller's StringBuilder, up to pBufferLen
    ''' characters; a negative result is an error code.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="GetLastCommandResponse")>
    Private Shared Function _EFox_GetLastCommandResponse(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pCommandResponse As System.Text.StringBuilder, ByVal pBufferLen As Integer) _
       As Integer
    End Function

    ''' <summary>
    ''' Destroy calls this only for a nonzero handle.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="Disconnect")>
    Private Shared Function _EFox_Disconnect(ByVal pHandle As Integer) As Integer
    End Function


    ''' <summary>
    ''' Opens a fiscal document of the type mapped in BeginFiscal. The transaction ID is what
    ''' GetTransactionStatus and ParagonExistuje query later. BeginFiscal passes 1 for pAkoSpracovat
    ''' on every call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginReceipt")>
    Private Shared Function _EFox_BeginReceipt(
       ByVal pHandle As Integer, ByVal pTypDokladu As Integer, ByVal pAkoSpracovat As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pTransactionID As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginRefundReceipt")>
    Private Shared Function _EFox_BeginRefundReceipt(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pTransactionID As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginCashInReceipt")>
    Private Shared Function _EFox_BeginCashInReceipt(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pTransactionID As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginSimpleInvoice")>
    Private Shared Function _EFox_BeginSimpleInvoice(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pTransactionID As String) _
       As Integer
    End Function

    ''' <summary>
    ''' pSeparation is marshalled as a one-byte boolean, unlike EndNonFiscal, which uses a four-byte
    ''' Win32 BOOL. EndFiscalReceipt passes True on each attempt.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="EndFiscalReceipt")>
    Private Shared Function _EFox_EndFiscalReceipt(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)> ByVal pSeparation As Boolean) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PrintSubtotalTxt")>
    Private Shared Function _EFox_PrintSubtotalTxt(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pAmount As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PrintSubtotalNum")>
    Private Shared Function _EFox_PrintSubtotalNum(
       ByVal pHandle As Integer, ByVal pAmount As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PaymentTxt")>
    Private Shared Function _EFox_PaymentTxt(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pValue As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPaymentValue As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPaymentDescription As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PaymentNum")>
    Private Shared Function _EFox_PaymentNum(
       ByVal pHandle As Integer, ByVal pTotalValue As Integer, ByVal pPaymentValue As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPaymentDescription As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPosLine As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Records one payment with the document total, the paid amount and a payment entry id, all
    ''' amounts as integers in thousandths. Payment passes entry 1 for a single payment or each
    ''' Platidlo's own Typ.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PaymentIdNum")>
    Private Shared Function _EFox_PaymentIdNum(
       ByVal pHandle As Integer, ByVal pTotalValue As Integer, ByVal pPaymentValue As Integer, ByVal pPaymentId As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPosLine As String) _
       As Integer
    End Function


    ''' <summary>
    ''' Prints a text line inside a fiscal document; the wrappers use message type 2 for text lines
    ''' and type 4 with empty text after the header.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PrintRecMessage")>
    Private Shared Function _EFox_PrintRecMessage(
       ByVal pHandle As Integer, ByVal pMsgType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pMessage As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="SaleItemTxt")>
    Private Shared Function _EFox_SaleItemTxt(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szItemName As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPrice As Decimal,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szQuantity As Decimal,
       ByVal f_nVatId As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szSpecialRegulation As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szUnitPrice As Decimal,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szUnitName As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szorgDocReference As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Numeric variant used by SaleItem: price, quantity and unit price are integers in
    ''' thousandths, and the special-regulation flag is an integer (-1 or 0).
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="SaleItemNum")>
    Private Shared Function _EFox_SaleItemNum(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szItemName As String, ByVal f_szPrice As Integer, ByVal f_szQuantity As Integer,
       ByVal f_nVatId As Integer, ByVal f_szSpecialRegulation As Integer, ByVal f_szUnitPrice As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szUnitName As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szorgDocReference As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ItemAdjustTxt")>
    Private Shared Function _EFox_ItemAdjustTxt(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szDescription As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue As String, ByVal f_nVatId As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Numeric adjustment used by ItemAdjust for type 1 (Zlava and Zaporna) and type 2 (Prirazka),
    ''' with the value in thousandths.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ItemAdjustNum")>
    Private Shared Function _EFox_ItemAdjustNum(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szDescription As String,
       ByVal f_nValue As Integer, ByVal f_nVatId As Integer, ByVal f_szSpecialRegulation As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PackAdjustTxt")>
    Private Shared Function _EFox_PackAdjustTxt(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szDescription As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue1 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue2 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue3 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue4 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue5 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue6 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szValue7 As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PackAdjustNum")>
    Private Shared Function _EFox_PackAdjustNum(
       ByVal pHandle As Integer, ByVal f_nType As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szDescription As String,
       ByVal f_nValue1 As Integer, ByVal f_nValue2 As Integer, ByVal f_nValue3 As Integer,
       ByVal f_nValue4 As Integer, ByVal f_nValue5 As Integer, ByVal f_nValue6 As Integer,
       ByVal f_nValue7 As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPreLine As String,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szPosLine As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Starts a non-fiscal document; each PrintNormal line belongs to it until EndNonFiscal closes
    ''' it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginNonFiscal")>
    Private Shared Function _EFox_BeginNonFiscal(ByVal pHandle As Integer) As Integer
    End Function

    ''' <summary>
    ''' f_szSeparation is marshalled as a four-byte Win32 BOOL; PrintNonFiscalReceipt passes its
    ''' cut-paper flag here.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="EndNonFiscal")>
    Private Shared Function _EFox_EndNonFiscal(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> ByVal f_szSeparation As Boolean) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginTraining")>
    Private Shared Function _EFox_BeginTraining(ByVal pHandle As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="EndTraining")>
    Private Shared Function _EFox_EndTraining(ByVal pHandle As Integer) As Integer
    End Function

    ''' <summary>
    ''' Prints one line of a non-fiscal document; PrintNonFiscalReceipt sends lines that are already
    ''' filtered and cut to SirkaTlace.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="PrintNormal")>
    Private Shared Function _EFox_PrintNormal(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal f_szText As String) _
       As Integer
    End Function

#End Region

#Region " Zaokrúhľovanie na 5 centov "
    ''' <summary>
    ''' Compares only the calendar date of the local clock with the constant's date, so the switch
    ''' happens at local midnight. PrintFiscalReceipt and PrintInvoice use it to choose rounded or
    ''' exact payments.
    ''' </summary>
    Public Shared ReadOnly Property JeZaokruhlovanieNaPatCentov As Boolean
        Get
            Return (Now.Date >= constDatumPlatnostiZaokruhlovaniaNaPatCentov)
        End Get
    End Property
#End Region

#Region " Základné metódy "
    ''' <summary>
    ''' Central command path: sends the command, retries once after reconnecting when a LAN
    ''' connection fails with -625, then fetches the response. pReturnedData stays empty unless both
    ''' steps succeed, and a failing DLL status is returned unchanged.
    ''' </summary>
    Private Function SendCommand(ByVal pCommandName As String, ByVal pCommandParams As String, ByRef pReturnedData As String) As Integer
        pReturnedData = String.Empty
        Dim CommandNum As Integer
        ' Response buffer of 2048 characters; its capacity is passed as the length limit to
        ' GetLastCommandResponse.
        Dim CommandStr As New System.Text.StringBuilder(2048)

        CommandNum = _EFox_SendCommand(Handle, pCommandName, pCommandParams)
        ' Only LAN connections are reopened, and only for code -625. The retried command's status
        ' replaces the first one; if Spojenie fails, the original -625 is returned.
        If CommandNum = -625 AndAlso TypSpojenia = eTypKomunikacie.LAN Then
            If Spojenie() Then
                CommandNum = _EFox_SendCommand(Handle, pCommandName, pCommandParams)
            End If
        End If
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        ' Here any non-negative result counts as success, unlike the zero-only test on the send
        ' step above.
        CommandNum = _EFox_GetLastCommandResponse(Handle, CommandStr, CommandStr.Capacity)
        If CommandNum < 0 Then
            Return CommandNum
        Else
            pReturnedData = CommandStr.ToString
            Return _NO_ERROR
        End If
    End Function

    ''' <summary>
    ''' Reads property 1 and parses the second tab field as an integer. Integer.Parse throws on a
    ''' non-numeric field, and this method does not catch it.
    ''' </summary>
    Private Function GetFiscalPrinterState(ByRef pStateNumber As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pStateNumber = 0

        CommandNum = SendCommand("getProperty", "1", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        pStateNumber = Integer.Parse(ReturnStr.Split(CONST_Command_HT)(1))

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns True unless the device answers exactly 0, so a failed query counts as an open day.
    ''' UzavierkaDenna and JeKontrolaDatumovChyba depend on this default.
    ''' </summary>
    Private Function DayOpened() As Boolean
        Dim ReturnOK As Boolean
        Dim ReturnStr As String = String.Empty

        ReturnOK = True

        If GetProperty("DayOpened", ReturnStr) = _NO_ERROR Then
            If ReturnStr = "0" Then
                ReturnOK = False
            End If
        End If

        Return ReturnOK
    End Function

    ''' <summary>
    ''' Maps a property name to the device's numeric id and returns the second tab field of the
    ''' response. Unknown names are sent as id 0. pHodnota is written only on success, so callers
    ''' preset it.
    ''' </summary>
    Private Function GetProperty(ByVal pProperty As String, ByRef pHodnota As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        Dim tmpProperty As String

        Select Case pProperty
            Case "PrinterState"
                tmpProperty = "1"

            Case "FiscalState"
                tmpProperty = "2"

            Case "DayOpened"
                tmpProperty = "3"

            Case "TrainingModeActive"
                tmpProperty = "4"

            Case "FiscalReceiptType"
                tmpProperty = "5"

            Case "VatIncluded"
                tmpProperty = "6"

            Case "ManufacturerName"
                tmpProperty = "7"

            Case "ProtocolVersion"
                tmpProperty = "8"

            Case "FirmwareVersion"
                tmpProperty = "9"

            Case "ProductModelDescription"
                tmpProperty = "10"

            Case "SerialNumber"
                tmpProperty = "11"

            Case "CoverOpen"
                tmpProperty = "12"

            Case "RecEmpty"
                tmpProperty = "13"

            Case "RecNearEnd"
                tmpProperty = "14"

            Case "FontALineLength"
                tmpProperty = "15"

            Case "FontBLineLength"
                tmpProperty = "16"

            Case "ErrorString"
                tmpProperty = "17"

            Case "NumHeaderLines"
                tmpProperty = "18"

            Case "NumTrailerLines"
                tmpProperty = "19"

            Case "NumVatRates"
                tmpProperty = "20"

            Case "ChangeDue"
                tmpProperty = "21"

            Case "FormatProfile"
                tmpProperty = "22"

            Case "CurrSymbol"
                tmpProperty = "23"

            Case "CurrSymbolPosition"
                tmpProperty = "24"

            Case "RemainingFiscalMemory"
                tmpProperty = "26"

            Case "ErrorExtension"
                tmpProperty = "27"

            Case "HeaderBitmap"
                tmpProperty = "28"

            Case "TrailerBitmap"
                tmpProperty = "29"

            Case "BitmapMemoryFreeSpace"
                tmpProperty = "30"

            Case "BitmapMemorySize"
                tmpProperty = "31"

            Case "BitmapWidth"
                tmpProperty = "32"

            Case "PrinterVariant"
                tmpProperty = "33"

                ' eKasa

            Case "VatSummaryPrinting"
                tmpProperty = "34"

            Case "PaymentsRegistration"
                tmpProperty = "35"

            Case "NumPayments"
                tmpProperty = "36"

            Case "ChangeType"
                tmpProperty = "37"

            Case "TransactionIDPrinting"
                tmpProperty = "38"

            Case "ZReportObligation"
                tmpProperty = "39"

            Case "BJCleared"
                tmpProperty = "41"

            Case "BJRead"
                tmpProperty = "42"

            Case "TJCleared"
                tmpProperty = "43"

            Case "TJRead"
                tmpProperty = "44"

            Case "BJFreeSpace"
                tmpProperty = "46"

            Case "BJSize"
                tmpProperty = "47"

            Case "TJFreeSpace"
                tmpProperty = "48"

            Case "TJSize"
                tmpProperty = "49"

            Case "MediumCoverOpened"
                tmpProperty = "50"

            Case "DisplayColumns"
                tmpProperty = "61"

            Case "DisplayRows"
                tmpProperty = "62"

            Case "AutomaticDrawerOpening"
                tmpProperty = "71"

            Case "DrawerOpened"
                tmpProperty = "72"

            ' The eKasa identity properties appear only in this table; SetProperty has no ids for
            ' them and would send 0 for these names.
            Case "eKasaICO"
                tmpProperty = "75"

            Case "eKasaDIC"
                tmpProperty = "76"

            Case "eKasaIcDPH"
                tmpProperty = "77"

            Case "eKasaDKP"
                tmpProperty = "78"

            Case "NumDataMsgItems"
                tmpProperty = "80"

            Case "PortableCashRegister"
                tmpProperty = "82"

            Case Else
                tmpProperty = "0"
        End Select

        CommandNum = SendCommand("getProperty", tmpProperty, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        pHodnota = ReturnStr.Split(CONST_Command_HT)(1)

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Sends the id and the value separated by a tab; the response text is discarded and only the
    ''' status counts. Names missing from the table go out as id 0.
    ''' </summary>
    Private Function SetProperty(ByVal pProperty As String, ByVal pHodnota As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        Dim tmpProperty As String

        Select Case pProperty
            Case "PrinterState"
                tmpProperty = "1"

            Case "FiscalState"
                tmpProperty = "2"

            Case "DayOpened"
                tmpProperty = "3"

            Case "TrainingModeActive"
                tmpProperty = "4"

            Case "FiscalReceiptType"
                tmpProperty = "5"

            Case "VatIncluded"
                tmpProperty = "6"

            Case "ManufacturerName"
                tmpProperty = "7"

            Case "ProtocolVersion"
                tmpProperty = "8"

            Case "FirmwareVersion"
                tmpProperty = "9"

            Case "ProductModelDescription"
                tmpProperty = "10"

            Case "SerialNumber"
                tmpProperty = "11"

            Case "CoverOpen"
                tmpProperty = "12"

            Case "RecEmpty"
                tmpProperty = "13"

            Case "RecNearEnd"
                tmpProperty = "14"

            Case "FontALineLength"
                tmpProperty = "15"

            Case "FontBLineLength"
                tmpProperty = "16"

            Case "ErrorString"
                tmpProperty = "17"

            Case "NumHeaderLines"
                tmpProperty = "18"

            Case "NumTrailerLines"
                tmpProperty = "19"

            Case "NumVatRates"
                tmpProperty = "20"

            Case "ChangeDue"
                tmpProperty = "21"

            Case "FormatProfile"
                tmpProperty = "22"

            Case "CurrSymbol"
                tmpProperty = "23"

            Case "CurrSymbolPosition"
                tmpProperty = "24"

            Case "RemainingFiscalMemory"
                tmpProperty = "26"

            Case "ErrorExtension"
                tmpProperty = "27"

            Case "HeaderBitmap"
                tmpProperty = "28"

            Case "TrailerBitmap"
                tmpProperty = "29"

            Case "BitmapMemoryFreeSpace"
                tmpProperty = "30"

            Case "BitmapMemorySize"
                tmpProperty = "31"

            Case "BitmapWidth"
                tmpProperty = "32"

            Case "PrinterVariant"
                tmpProperty = "33"

                ' eKasa

            Case "VatSummaryPrinting"
                tmpProperty = "34"

            Case "PaymentsRegistration"
                tmpProperty = "35"

            Case "NumPayments"
                tmpProperty = "36"

            Case "ChangeType"
                tmpProperty = "37"

            Case "TransactionIDPrinting"
                tmpProperty = "38"

            Case "ZReportObligation"
                tmpProperty = "39"

            Case "BJCleared"
                tmpProperty = "41"

            Case "BJRead"
                tmpProperty = "42"

            Case "TJCleared"
                tmpProperty = "43"

            Case "TJRead"
                tmpProperty = "44"

            Case "BJFreeSpace"
                tmpProperty = "46"

            Case "BJSize"
                tmpProperty = "47"

            Case "TJFreeSpace"
                tmpProperty = "48"

            Case "TJSize"
                tmpProperty = "49"

            Case "MediumCoverOpened"
                tmpProperty = "50"

            Case "DisplayColumns"
                tmpProperty = "61"

            Case "DisplayRows"
                tmpProperty = "62"

            Case "AutomaticDrawerOpening"
                tmpProperty = "71"

            Case "DrawerOpened"
                tmpProperty = "72"

            Case Else
                tmpProperty = "0"
        End Select

        CommandNum = SendCommand("setProperty", tmpProperty & CONST_Command_HT & pHodnota, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Maps the requested date kind to the device's getDate selector, and unknown kinds read the
    ''' current device time (4). On failure pDatum is Nothing, i.e. Date.MinValue, which callers
    ''' also test for.
    ''' </summary>
    Private Function GetDate(ByVal pTypDatum As eDatumTyp, ByRef pDatum As Date) As Boolean
        Dim ReturnDateTime As Date
        Dim P_DateType As Byte
        Select Case pTypDatum
            Case eDatumTyp.Fiskalizacia
                P_DateType = 1
            Case eDatumTyp.PoslednaDU
                P_DateType = 2
            Case eDatumTyp.PoslednyMasterReset
                P_DateType = 3
            Case eDatumTyp.Aktualny
                P_DateType = 4
            Case eDatumTyp.ZaciatokObchodnehoDna
                P_DateType = 6
            Case Else
                P_DateType = 4
        End Select

        If GetDateTime(P_DateType, ReturnDateTime) <> _NO_ERROR Then
            pDatum = Nothing
            Return False
        End If

        pDatum = ReturnDateTime

        Return True
    End Function

    ''' <summary>Načíta dátum a čas.</summary>
    ''' <param name="pDateType">Typ dátumu.</param>
    ''' <param name="pNavrat">Navrátená hodnota.</param>
    Private Function GetDateTime(ByVal pDateType As Byte, ByRef pNavrat As Date) As Integer
        Dim ReturnDateTime As Date
        Dim P_Date As String = String.Empty
        Dim CommandNum As Integer

        ' Preset to the local clock so the output is defined even when the command fails; GetDate
        ' ignores it in that case and returns Nothing.
        pNavrat = Now

        CommandNum = SendCommand("getDate", pDateType.ToString, P_Date)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        ' Only the first 12 characters, ddMMyyyyHHmm, are parsed, so any seconds in a longer field
        ' are dropped. If TryParseExact fails, ReturnDateTime stays Nothing and the method still
        ' reports success, which is why callers compare the date with Nothing.
        Date.TryParseExact(
            P_Date.Split(CONST_Command_HT)(1).Substring(0, 12),
            "ddMMyyyyHHmm",
            System.Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.None,
            ReturnDateTime)
        pNavrat = ReturnDateTime

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' LCDText and LCDTextVymazat pass row 0 here.
    ''' </summary>
    Private Function ClearDisplay(ByVal pRiadok As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("clearDisplay", pRiadok.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Row, column and text go out as three tab fields; LCDText writes rows 1 and 2 at column 1.
    ''' </summary>
    Private Function DisplayTextAt(ByVal pRiadok As Integer, ByVal pStlpec As Integer, ByVal pText As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("displayTextAt", pRiadok.ToString & CONST_Command_HT & pStlpec.ToString & CONST_Command_HT & pText, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    Private Function CashDrawerOpen(ByVal pZasuvkaCislo As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("openDrawer", pZasuvkaCislo.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Property 12 must answer 0 or 1; any other value returns _ERROR with pJeOtvorene left False.
    ''' GetRecEmpty (13) and GetRecNearEnd (14) follow the same pattern.
    ''' </summary>
    Private Function GetCoverOpen(ByRef pJeOtvorene As Boolean) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pJeOtvorene = False

        CommandNum = SendCommand("getProperty", "12", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Select Case ReturnStr.Split(CONST_Command_HT)(1)
            Case "0"
                pJeOtvorene = False
            Case "1"
                pJeOtvorene = True
            Case Else
                Return _ERROR
        End Select

        Return _NO_ERROR
    End Function

    Private Function GetRecEmpty(ByRef p_recIsEmpty As Boolean) As Integer
        Dim returnStr As String = String.Empty
        Dim commandNum As Integer

        p_recIsEmpty = False

        commandNum = SendCommand("getProperty", "13", returnStr)
        If commandNum <> _NO_ERROR Then
            Return commandNum
        End If

        Select Case returnStr.Split(CONST_Command_HT)(1)
            Case "0"
                p_recIsEmpty = False
            Case "1"
                p_recIsEmpty = True
            Case Else
                Return _ERROR
        End Select

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Check before printing: an open cover or empty paper shows a message and blocks, while a
    ''' failed query blocks without any message. Near-end paper is not checked here; the closing
    ''' methods warn about it after printing.
    ''' </summary>
    Private Function TestTlaciarnePredTlacou() As Boolean
        Dim Otvorene As Boolean
        Dim PapierChyba As Boolean

        If GetCoverOpen(Otvorene) <> _NO_ERROR Then Return False
        If Otvorene Then
            MBx(ChybaOtvorenyKryt)
            Return False
        End If

        If GetRecEmpty(PapierChyba) <> _NO_ERROR Then Return False
        If PapierChyba Then
            MBx(ChybaPapier)
            Return False
        End If

        Return True
    End Function
#End Region

#Region " Rôzne "

    ''' <summary>
    ''' The result of SetTotalBold is assigned but not checked, so success depends only on
    ''' resetPrinter. EndFiscalReceipt relies on getting the reset's own code back, such as 226.
    ''' </summary>
    Private Function ResetFiscalPrinter() As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("resetPrinter", "", ReturnStr)

        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        CommandNum = SetTotalBold()

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Sends a fixed three-field setFontAttribute; ResetFiscalPrinter calls it after each
    ''' successful reset, so the setting is applied again every time.
    ''' </summary>
    Private Function SetTotalBold() As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("setFontAttribute", "16" & CONST_Command_HT & "0" & CONST_Command_HT & "8", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function


    ''' <summary>
    ''' Blocks further work only when the device and the PC disagree on the calendar day. A gap of
    ''' an hour or more on the same day only warns, and an unreadable device date lets work
    ''' continue. Example: device 10:00 and PC 11:30 give 5400 seconds, a warning, and True.
    ''' </summary>
    Private Function TestDatumJeRozdiel() As Boolean
        Dim tmpPND As Date
        Dim NowTime As Date = Now

        If GetDate(eDatumTyp.Aktualny, tmpPND) = False Then
            Return True
        End If

        If tmpPND = Nothing Then Return True

        If tmpPND.Date <> NowTime.Date Then
            MBv(String.Format("Nastavený dátum v {0} ({1}.{2}.{3}) a v počítači ({4}.{5}.{6}) je rozdielny!", Nazov, tmpPND.Day, tmpPND.Month, tmpPND.Year, NowTime.Day, NowTime.Month, NowTime.Year), "", "Bez opravy dátumu nie sú povolené ďalšie operácie.")
            Return False
        End If

        If Math.Abs((tmpPND - NowTime).TotalSeconds) >= 3600 Then
            MBv(String.Format("Rozdiel medzi nastaveným časom v {0} a časom v počítači je viac ako hodina!", Nazov))
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when a business day is open and both dates are readable. JePotrebnaDU
    ''' reports today's date being after the business-day start date, and JePosunutyDatum reports it
    ''' being before. Missing data gives False, i.e. no problem reported.
    ''' </summary>
    Private Function JeKontrolaDatumovChyba(ByVal p_Typ As eKontrolaDatumov) As Boolean
        Dim tmpPND As Date
        Dim tmpZOD As Date
        Dim returnOK As Boolean = False

        'kontrola či je v tlačiarni vôbec nejaký bloček
        If DayOpened() = False Then Return False

        'kontrola otvoreného dňa a aktuálneho dátumu a času
        If GetDate(eDatumTyp.Aktualny, tmpPND) = False Then Return False

        'načítanie začiatku obchodného dňa
        If GetDate(eDatumTyp.ZaciatokObchodnehoDna, tmpZOD) = False Then Return False

        If tmpPND = Nothing Or tmpZOD = Nothing Then Return False

        Select Case p_Typ
            Case eKontrolaDatumov.JePotrebnaDU
                'kontrola či je aktuálny dátum väčší ako dátum obchodného dňa
                If tmpPND.Date > tmpZOD.Date Then returnOK = True
            Case eKontrolaDatumov.JePosunutyDatum
                'kontrola či je aktuálny dátum menší ako dátum obchodného dňa
                If tmpPND.Date < tmpZOD.Date Then returnOK = True
        End Select

        Return returnOK
    End Function

    ''' <summary>
    ''' Response fields 0 to 3 hold the update flag, the FP version, the CHDÚ version and the forced
    ''' flag, and a flag counts as set only when it is 1. A response with fewer fields throws inside
    ''' the Try and is treated as no update.
    ''' </summary>
    Private Sub TestAktualizaciaFirmware()
        ' getFirmwareUpdateRequest
        ' updateFirmware
        ' deferFirmwareUpdateRequest
        Dim requestGetFirmwareUpdateRequest As String = String.Empty
        Dim versionFP As String = String.Empty
        Dim versionCHDU As String = String.Empty
        Dim isAutomaticFirmwareUpdate As Boolean

        If SendCommand("getFirmwareUpdateRequest", "", requestGetFirmwareUpdateRequest) = _NO_ERROR Then
            Dim blnJeAktualizacia As Boolean
            Try
                blnJeAktualizacia = (requestGetFirmwareUpdateRequest.Split(CONST_Command_HT)(0) = "1")
                versionFP = requestGetFirmwareUpdateRequest.Split(CONST_Command_HT)(1)
                versionCHDU = requestGetFirmwareUpdateRequest.Split(CONST_Command_HT)(2)
                isAutomaticFirmwareUpdate = (requestGetFirmwareUpdateRequest.Split(CONST_Command_HT)(3) = "1")
            Catch ex As Exception
                blnJeAktualizacia = False
            End Try

            If blnJeAktualizacia Then
                MBv(String.Format("Je dostupná{0}aktualizácia firmware!{1}Verzia FP: ""{2}"", Verzia CHDÚ: ""{3}"".", If(isAutomaticFirmwareUpdate, " vynútená ", " "), vbCrLf, versionFP, versionCHDU))
                ' Yes sends updateFirmware and No defers the request with parameter 2; the
                ' response variable is reused as a discard buffer for both.
                If MessageBox.Show("Spustiť aktualizáciu firmware teraz?", Nazov, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    'spusti aktualizáciu firmware
                    If SendCommand("updateFirmware", "", requestGetFirmwareUpdateRequest) <> _NO_ERROR Then
                        MBv("Spustenie aktualizácie firmware bolo neúspešné!")
                    End If
                Else
                    'odloží aktualizáciu firmware
                    If SendCommand("deferFirmwareUpdateRequest", "2", requestGetFirmwareUpdateRequest) <> _NO_ERROR Then
                        MBv("Odloženie aktualizácie firmware bolo neúspešné!")
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region " Číslovanie paragonov "
    ''' <summary>
    ''' Takes only the number of the last registered receipt and ignores the status code.
    ''' GetLastRegisteredReceiptInfo resets its outputs first, so a failed command gives 0, which
    ''' ParagonUzatvorit treats as no new number.
    ''' </summary>
    Private Function VratPosledne_ParagonCislo() As Integer
        Dim uid = String.Empty
        Dim okp = String.Empty
        Dim pkp = String.Empty

        Dim tmpDatum As Date = Nothing
        Dim tmpCislo As Integer
        Dim tmpStav As eStavRegistracie
        Dim eKasaChybaKod As Integer
        Dim eKasaChybaPopis As String = String.Empty
        GetLastRegisteredReceiptInfo(tmpDatum, tmpCislo, tmpStav, uid, okp, pkp, eKasaChybaKod, eKasaChybaPopis)

        Return tmpCislo
    End Function

    ''' <summary>
    ''' On a failed query the last number and date are cleared, so the core routine starts the month
    ''' at receipt 1.
    ''' </summary>
    Private Sub NacitajBuduce_ParagonCislo_CisloDU()
        Dim cisloDokladu As Integer
        Dim status As eStavRegistracie
        Dim uid = String.Empty
        Dim okp = String.Empty
        Dim pkp = String.Empty

        Dim poslednyDokladDatum As Date = Nothing
        Dim eKasaChybaKod As Integer
        Dim eKasaChybaPopis As String = String.Empty

        If GetLastRegisteredReceiptInfo(poslednyDokladDatum, cisloDokladu, status, uid, okp, pkp, eKasaChybaKod, eKasaChybaPopis) <> _NO_ERROR Then
            cisloDokladu = 0
            poslednyDokladDatum = Nothing
        End If

        NacitajBuduce_ParagonCislo_CisloDU_Core(cisloDokladu, poslednyDokladDatum)
    End Sub

    ''' <summary>
    ''' Numbering restarts each calendar month: the next number is last + 1 when the last document
    ''' is from the current year and month, otherwise 1. Example: last 57 this month gives 58, while
    ''' a last document from an earlier month, or a Nothing date (year 1), gives 1.
    ''' </summary>
    Private Sub NacitajBuduce_ParagonCislo_CisloDU_Core(ByVal pPosledneCislo As Integer, ByVal pPoslednyDokladDatum As Date)
        If pPoslednyDokladDatum.Year = Now.Year And pPoslednyDokladDatum.Month = Now.Month Then
            ' ok - máme ten istý (tento) mesiac
        Else
            ' iný mesiac - vynulovať
            pPosledneCislo = 0
        End If

        _Paragon_Cislo = pPosledneCislo + 1
        _Paragon_CisloDU = VratBuduce_CisloDU()
    End Sub

    ''' <summary>
    ''' Starts from today as the integer MMdd (month 3, day 7 gives 307). A positive integer read
    ''' from DU.txt under CestaHDD, after IbaCisla, replaces it; a missing file, unparsable text or
    ''' 0 keeps the default.
    ''' </summary>
    Private Function VratBuduce_CisloDU() As Integer
        Dim tmpHelper As New IO.FileInfo(IO.Path.Combine(CestaHDD, "DU.txt"))

        Dim tmpData As Integer
        Dim tmpNovaData As Integer

        ' default
        tmpData = Convert.ToInt32(String.Format("{0:00}{1:00}", Now.Month, Now.Day))

        ' ak mam subor zoberiem inu
        If tmpHelper.Exists AndAlso Integer.TryParse(IbaCisla(FileToStr(tmpHelper.FullName)), tmpNovaData) AndAlso tmpNovaData > 0 Then
            tmpData = tmpNovaData
        End If

        Return tmpData
    End Function

    ''' <summary>
    ''' Writes Paragon_CisloDU + 1 to DU.txt, e.g. 12 becomes 13. UzavierkaDenna calls it after a
    ''' successful Z report and then reloads the numbers so the new value is used.
    ''' </summary>
    Private Sub ZapisBuduce_CisloDU()
        Dim tmpNovaData As Integer = Paragon_CisloDU + 1
        Dim tmpHelper As New IO.FileInfo(IO.Path.Combine(CestaHDD, "DU.txt"))

        StrToFile(tmpNovaData.ToString, tmpHelper.FullName, False)
    End Sub

#End Region

#Region " Návratové hodnoty "

    ''' <summary>
    ''' Unlike property answers, getData answers carry the value in the first tab field; the second
    ''' parameter is always 0.
    ''' </summary>
    Private Function GetData(ByVal pAlias As Integer, ByRef pNavrat As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pNavrat = String.Empty

        CommandNum = SendCommand("getData", pAlias & CONST_Command_HT & "0", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            pNavrat = ReturnStr.Split(CONST_Command_HT)(0)
            Return _NO_ERROR
        End If
    End Function

    Private Function GetCounter(ByVal pAlias As Integer, ByVal pDPH As Integer, ByRef pNavrat As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pNavrat = String.Empty

        CommandNum = SendCommand("getCounter", pAlias & CONST_Command_HT & pDPH & CONST_Command_HT & "0", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            pNavrat = ReturnStr.Split(CONST_Command_HT)(0)
            Return _NO_ERROR
        End If
    End Function

    ''' <summary>
    ''' getTotalizer is sent as 1, 0 and the alias; TotalZaDenUhradaFaktury uses it for the invoice
    ''' and invoice-refund totalizers.
    ''' </summary>
    Private Function GetTotalizer(ByVal pAlias As Integer, ByRef pNavrat As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pNavrat = String.Empty

        CommandNum = SendCommand("getTotalizer", "1" & CONST_Command_HT & "0" & CONST_Command_HT & pAlias, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            pNavrat = ReturnStr.Split(CONST_Command_HT)(0)
            Return _NO_ERROR
        End If
    End Function

    ''' <summary>
    ''' Reports an active request only when the response has exactly six fields and the sixth is 1;
    ''' any other shape leaves pAktivna False and still returns success.
    ''' </summary>
    Private Function GetInspectionRequest(pTypServisu As Integer, ByRef pAktivna As Boolean) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pAktivna = False

        CommandNum = SendCommand("gIR", pTypServisu.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        If ReturnStr.Split(CONST_Command_HT).Length = 6 Then
            pAktivna = (ReturnStr.Split(CONST_Command_HT)(5) = "1")
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Acknowledges the request type just reported by GetInspectionRequest; ServisnyZasahKontrola
    ''' calls it right after showing the warning.
    ''' </summary>
    Private Function AffirmInspectionRequest(pTypServisu As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("aIR", pTypServisu.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Builds a 16-character transaction ID from six characters of a GUID, six of a random file
    ''' name and four random letters. Each source is repeated three times before IbaPismena and
    ''' uppercasing, so Left has three times as much text to take six characters from; if fewer
    ''' remain, the ID is shorter.
    ''' </summary>
    Private Function VratUnikatneID16() As String
        Dim id1 As String = Left(IbaPismena(String.Format("{0}{0}{0}", Guid.NewGuid())).ToUpper, 6)
        Dim id2 As String = Left(IbaPismena(String.Format("{0}{0}{0}", IO.Path.GetRandomFileName())).ToUpper, 6)
        Dim idNahodneAZ As String = ""

        For i = 1 To 4
            idNahodneAZ &= VratNahodnePismeno()
        Next

        Return $"{id1}{id2}{idNahodneAZ}"
    End Function

    ''' <summary>
    ''' CInt rounds Rnd()*25 to a whole number from 0 to 25, so the result is a capital letter from
    ''' A (65) to Z (90). Randomize reseeds from the timer on every call.
    ''' </summary>
    Private Function VratNahodnePismeno() As String
        Randomize()
        Return Chr(CInt(Rnd() * 25) + 65)
    End Function

    ''' <summary>
    ''' Scales to an integer count of 10^pPocetDesatin units and truncates toward zero, never
    ''' rounding: 12.3456 with 3 decimals gives 12345, and -1.2349 gives -1234. With 3 decimals,
    ''' values above 2,147,483.647 exceed the Integer range and CInt throws an OverflowException.
    ''' </summary>
    Private Function FormatDecimalToInt(ByVal pCislo As Decimal, pPocetDesatin As Integer) As Integer
        Return CInt(Math.Truncate(pCislo * CDec(10 ^ pPocetDesatin)))
    End Function

    ''' <summary>
    ''' Four decimals with a dot regardless of culture, e.g. 12.5 gives 12.5000; printRecCash
    ''' amounts use this format.
    ''' </summary>
    Private Function FormatDecimalToString(ByVal p_imputNumber As Decimal) As String
        Return p_imputNumber.ToString("0.0000", System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Paragony "
    ''' <summary>
    ''' Sends one item through SaleItemNum with price, quantity and unit price in thousandths; e.g.
    ''' price 3.75 and quantity 2 become 3750 and 2000. The pre-line and post-line are always empty.
    ''' </summary>
    Private Function SaleItem(ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As Decimal, ByVal p_quantity As Decimal, ByVal p_vatId As Integer, ByVal p_unitPrice As Decimal, ByVal p_unitName As String, ByVal p_Referencia As String) As Integer
        Dim CommandNum As Integer
        Dim p_flagSpecialRegulation As Integer = -1

        ' VAT id 3 is the only one sent with special-regulation flag 0, and all others send -1;
        ' ItemAdjust applies the same rule.
        If p_vatId = 3 Then p_flagSpecialRegulation = 0

        CommandNum = _EFox_SaleItemNum(Handle, p_type, p_itemName, FormatDecimalToInt(p_price, 3), FormatDecimalToInt(p_quantity, 3), p_vatId, p_flagSpecialRegulation, FormatDecimalToInt(p_unitPrice, 3), p_unitName, p_Referencia, String.Empty, String.Empty)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    Private Function ItemAdjust(ByVal p_type As Integer, ByVal p_description As String, ByVal p_value As Decimal, ByVal p_vatId As Integer) As Integer
        Dim CommandNum As Integer
        Dim p_flagSpecialRegulation As Integer = -1

        If p_vatId = 3 Then p_flagSpecialRegulation = 0

        CommandNum = _EFox_ItemAdjustNum(Handle, p_type, p_description, FormatDecimalToInt(p_value, 3), p_vatId, p_flagSpecialRegulation, String.Empty, String.Empty)

        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    Private Function PrintRecMessage(ByVal pMsgType As Integer, ByVal pMessage As String) As Integer
        Dim CommandNum As Integer

        CommandNum = _EFox_PrintRecMessage(Handle, pMsgType, pMessage)

        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Both amounts are truncated to thousandths, and p_paymentTyp is a payment entry number as set
    ''' up by PaymentsRegistration.
    ''' </summary>
    Private Function Payment(ByVal p_totalValue As Decimal, ByVal p_paymentValue As Decimal, ByVal p_paymentTyp As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
        Dim CommandNum As Integer

        CommandNum = _EFox_PaymentIdNum(Handle, FormatDecimalToInt(p_totalValue, 3), FormatDecimalToInt(p_paymentValue, 3), p_paymentTyp, p_preLine, p_posLine)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If
        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Prints text as message lines of a fiscal document. It trims the whole text, splits on CR and
    ''' drops LF, so CRLF and CR endings both work, then filters characters, cuts each line to
    ''' SirkaTlace and skips blank lines. Empty or Nothing input succeeds with nothing printed. The
    ''' first failed line returns False, and the lines before it stay printed.
    ''' </summary>
    Private Function PridajTextoveRiadky(ByVal pText As String) As Boolean
        If String.IsNullOrEmpty(pText) Then Return True
        pText = pText.Trim

        Dim tmpRiadok As String
        For Each tmpRiadok In pText.Split(CChar(vbCr))
            tmpRiadok = tmpRiadok.Replace(vbLf, "")
            tmpRiadok = IbaPovoleneZnaky(tmpRiadok)
            If tmpRiadok.Length > SirkaTlace Then tmpRiadok = Left(tmpRiadok, SirkaTlace)
            If String.IsNullOrEmpty(tmpRiadok.Trim()) Then Continue For
            If PrintRecMessage(2, tmpRiadok) <> _NO_ERROR Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Shows the device's extended code and error text next to the failed command and DLL code; if
    ''' either property cannot be read, nothing is shown.
    ''' </summary>
    Private Sub ZobrazLastError(ByVal pPrikaz As String, ByVal pChyba As Integer)
        Dim chybaKod As String = String.Empty
        Dim chybaPopis As String = String.Empty
        If GetProperty("ErrorExtension", chybaKod) = _NO_ERROR AndAlso GetProperty("ErrorString", chybaPopis) = _NO_ERROR Then
            MBx("Počas komunikácie došlo ku chybe!", $"Príkaz: {pPrikaz}, kód chyby: {pChyba} ({chybaKod}).", chybaPopis)
        End If
    End Sub

    Private Function PrintRecTotal(ByVal p_Celkom As Decimal, ByVal p_CelkomZaokruhlene As Decimal, pPlatidlo As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        CommandNum = SendCommand("printRecTotal", FormatDecimalToString(p_Celkom) & CONST_Command_HT & FormatDecimalToString(p_CelkomZaokruhlene) & CONST_Command_HT & pPlatidlo.ToString & CONST_Command_HT & CONST_Command_HT, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If
        Return _NO_ERROR
    End Function

    Private Function PrintRecTotalChange(ByVal p_Celkom As Decimal, ByVal p_Vydavok As Decimal, pPlatidlo As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        CommandNum = SendCommand("printRecTotalChange", FormatDecimalToString(p_Celkom) & CONST_Command_HT & FormatDecimalToString(p_Vydavok) & CONST_Command_HT & pPlatidlo.ToString & CONST_Command_HT & CONST_Command_HT, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If
        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Prints the open Paragon as one fiscal receipt in this order: payment-sum check, logo on,
    ''' BeginFiscal, header, a separator message, items with their notes, payments, seller and
    ''' footer lines, EndFiscalReceipt, logo off. Any failure returns False at once, with the
    ''' document possibly still open and the logo on. pSkutocneCislo is set only after a successful
    ''' end.
    ''' </summary>
    Private Function PrintFiscalReceipt(p_IdFa As String, ByVal p_Hlavicka As String, ByVal p_Pata As String, ByVal p_Predavac As String, ByRef pSkutocneCislo As Integer) As Boolean
        Dim typSadzbyDPH As Integer

        Dim blnReturnOK As Boolean = True
        Dim iRetSAL As Integer = _NO_ERROR 'return value
        pSkutocneCislo = 0

        ' With tendered payments recorded, their sum must cover the receipt before anything is
        ' sent to the device.
        If Paragon.Platidla.Pouzite Then
            If Paragon.Platidla.JeSucetOK = False Then
                MBx("PrintFiscalReceipt: súčet platidiel nie je dostatočný!")
                Return False
            End If
        End If

        'zapneme logo na začiatku
        TlaceneLogoZapnut()

        iRetSAL = BeginFiscal(p_IdFa, eDokladTyp.Blocek)

        If iRetSAL <> _NO_ERROR Then
            ZobrazLastError("BeginFiscal", iRetSAL)
            Return False
        End If

        If PridajTextoveRiadky(p_Hlavicka) = False Then Return False

        ' A type-4 message with no text follows the header; if it fails, the method returns
        ' without showing the device error.
        iRetSAL = PrintRecMessage(4, String.Empty)
        If iRetSAL <> _NO_ERROR Then
            Return False
        End If

        ' vlastny výpis položiek

        For Each item As Paragon.Polozka In Paragon.Obsah
            ' orezanie nazvu
            Dim tmpNazov As String = IbaPovoleneZnaky(item.Nazov)
            If tmpNazov.Length > SirkaTlace Then tmpNazov = Left(tmpNazov, SirkaTlace)

            Dim tmptotalValue As Decimal = item.Cena
            Dim tmpquantity As Decimal = item.Mnozstvo

            ' cena za položku
            Dim tmpJednotkovaCenaString As String = Num2Str(item.JednotkovaCena, 2, 4)
            Dim tmpunitPrice As Decimal = item.JednotkovaCena

            ' nazov mnozstva
            Dim tmpNazovMnozstva As String = IbaPovoleneZnaky(item.NazovMnozstva)
            ' A unit name starting with a digit is dropped when the unit-price text contains a
            ' dot, and the name is then cut to three characters; e.g. kg stays kg, while 100g is
            ' cleared whenever the price text has a dot.
            If tmpNazovMnozstva.Length > 0 AndAlso (Char.IsDigit(Convert.ToChar(Left(tmpNazovMnozstva, 1))) And tmpJednotkovaCenaString.Contains(".")) Then
                tmpNazovMnozstva = ""
            End If
            tmpNazovMnozstva = Left(tmpNazovMnozstva, 3)

            ' Maps the item's VAT letter to a device VAT id: A to 1 and B to 2 unless that rate is
            ' 0 (then 3), C or 0 to 3, and 4 and 5 unchanged. Zero rates come from NacitajDPH,
            ' including when VAT summary printing is off.
            Select Case item.SadzbaDPH
                Case "A"
                    typSadzbyDPH = 1
                    If DPH_A = 0 Then typSadzbyDPH = 3
                Case "B"
                    typSadzbyDPH = 2
                    If DPH_B = 0 Then typSadzbyDPH = 3
                Case "C", "0"
                    typSadzbyDPH = 3
                Case "4"
                    typSadzbyDPH = 4
                Case "5"
                    typSadzbyDPH = 5
            End Select

            ' Only the digits of the return reference are kept; Storno items send them as the
            ' original-document reference.
            Dim VratenieReferenciaID As String = IbaCisla(item.ReferenciaVratenie)

            ' Item types map to DLL calls: Normalna is a type 1 sale; Zlava and Zaporna are type 1
            ' adjustments and Prirazka a type 2 adjustment; Storno, VratnyObal and
            ' OpravaPriBlokovani are type 3 sales; Poznamka prints its name as text lines.
            Select Case item.Typ
                Case ePolozkaTyp.Normalna
                    ' cena, MJ, DPH, Nazov
                    iRetSAL = SaleItem(1, tmpNazov, tmptotalValue, tmpquantity, typSadzbyDPH, tmpunitPrice, tmpNazovMnozstva, Nothing)
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("SaleItem-Normalna", iRetSAL)
                        Return False
                    End If
                Case ePolozkaTyp.Zlava
                    iRetSAL = ItemAdjust(1, tmpNazov, tmptotalValue, typSadzbyDPH)
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("ItemAdjust-Zlava", iRetSAL)
                        Return False
                    End If
                Case ePolozkaTyp.Prirazka
                    iRetSAL = ItemAdjust(2, tmpNazov, tmptotalValue, typSadzbyDPH)
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("ItemAdjust-Prirazka", iRetSAL)
                        Return False
                    End If
                Case ePolozkaTyp.Storno
                    ' cena, MJ, DPH, Nazov
                    iRetSAL = SaleItem(3, tmpNazov, tmptotalValue, tmpquantity, typSadzbyDPH, tmpunitPrice, tmpNazovMnozstva, VratenieReferenciaID)
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("SaleItem-Storno", iRetSAL)
                        Return False
                    End If
                ' Returnable packaging is sent with VAT id 4 and an empty reference, whatever the
                ' item's VAT letter.
                Case ePolozkaTyp.VratnyObal
                    ' cena, MJ, DPH = 4, Nazov
                    iRetSAL = SaleItem(3, tmpNazov, tmptotalValue, tmpquantity, 4, tmpunitPrice, tmpNazovMnozstva, "")
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("SaleItem-VratnyObal", iRetSAL)
                        Return False
                    End If
                ' The reference is the receipt number followed by the daily-closing number, e.g.
                ' 58 and 307 give 58307.
                Case ePolozkaTyp.OpravaPriBlokovani
                    ' cena, MJ, DPH, Nazov, referencia na bloček
                    iRetSAL = SaleItem(3, tmpNazov, tmptotalValue, tmpquantity, typSadzbyDPH, tmpunitPrice, tmpNazovMnozstva, $"{Paragon_Cislo}{Paragon_CisloDU}")
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("SaleItem-OpravaPriBlokovani", iRetSAL)
                        Return False
                    End If
                Case ePolozkaTyp.Zaporna
                    iRetSAL = ItemAdjust(1, tmpNazov, tmptotalValue, typSadzbyDPH)
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("ItemAdjust-Zaporna", iRetSAL)
                        Return False
                    End If
                Case ePolozkaTyp.Poznamka
                    If Not PridajTextoveRiadky(item.Nazov) Then Return False
            End Select

            ' Each item, a Poznamka included, gets its own note lines printed right after it.
            If Not PridajTextoveRiadky(item.Poznamka) Then Return False

        Next

        ' In rounding mode, each tendered Platidlo is sent with its five-cent amount and its own
        ' entry id; with no tendered payments, the whole total is sent once with entry 1 at
        ' RoundNaPatCentov. Outside rounding mode, the exact total is sent once with entry 1. The
        ' first argument is always the unrounded receipt total.
        If JeZaokruhlovanieNaPatCentov Then
            If Paragon.Platidla.Pouzite Then
                ' skontrolovaný súčet z platidiel
                For Each plat As Platidla.Platidlo In Paragon.Platidla.Zoznam
                    iRetSAL = Payment(Paragon.SumaCelkom, plat.CiastkaNaPatCentov, plat.Typ, "", "")
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("Payment cyklus", iRetSAL)
                        Return False
                    End If
                Next
            Else
                iRetSAL = Payment(Paragon.SumaCelkom, RoundNaPatCentov(Paragon.SumaCelkom), 1, "", "")
                If iRetSAL <> _NO_ERROR Then
                    ZobrazLastError("Payment", iRetSAL)
                    Return False
                End If
            End If
        Else
            iRetSAL = Payment(Paragon.SumaCelkom, Paragon.SumaCelkom, 1, "", "")
            If iRetSAL <> _NO_ERROR Then
                ZobrazLastError("Payment", iRetSAL)
                Return False
            End If
        End If

        If PridajTextoveRiadky(p_Predavac) = False Then Return False

        If PridajTextoveRiadky(p_Pata) = False Then Return False

        ' Ends the receipt with up to ten attempts; only after it succeeds is the device's
        ' registered number read back into pSkutocneCislo.
        iRetSAL = EndFiscalReceipt()

        If iRetSAL <> _NO_ERROR Then
            ZobrazLastError("EndFiscalReceipt", iRetSAL)
            Return False
        End If

        ' ziskat cislo vlastneho blocku
        pSkutocneCislo = VratPosledne_ParagonCislo()

        'vypneme logo na konci
        TlaceneLogoVypnut()

        Return blnReturnOK
    End Function

    ''' <summary>Zahájenie fiškálnej časti dokladu.</summary>
    ''' <param name="pTransactionId">ID transakcie.</param>
    ''' <param name="pTyp">Typ dokladu.</param>
    Private Function BeginFiscal(pTransactionId As String, pTyp As eDokladTyp) As Integer
        ' The function's own name serves as the receipt-type variable. It starts at 0, so
        ' Nedefinovany is rejected with _ERROR before any DLL call.
        Select Case pTyp
            Case eDokladTyp.Blocek
                BeginFiscal = 1
            Case eDokladTyp.Vklad
                BeginFiscal = 3
            Case eDokladTyp.Vyber
                BeginFiscal = 4
            Case eDokladTyp.UhradaFa
                BeginFiscal = 5
        End Select
        If BeginFiscal = 0 Then Return _ERROR

        ' Processing mode 1 and the same transaction ID are passed on every attempt.
        Dim iRetBF = _EFox_BeginReceipt(Handle, BeginFiscal, 1, pTransactionId)

        ' ak bude eKasa nedostupná, skúšame to znova
        Dim pokracovat As Boolean = True
        Dim pokusy As Integer
        ' Retries only codes 601 to 605, which BeginFiscalSpracujChybu warns about, and each retry
        ' resets the printer first. Trace: failed attempts 1 to 3 keep the loop running, and
        ' attempt 4 still makes one more call but ends the loop, so BeginReceipt runs at most five
        ' times. Any other code ends after the first failure.
        While iRetBF <> _NO_ERROR AndAlso pokracovat

            pokracovat = False

            pokusy += 1

            ' 231 and 236 only add a message; they are outside the retry set, so the loop ends and
            ' the code is returned.
            If iRetBF = 231 Then
                MBx("Bola aktivovaná požiadavka na aktualizáciu firmware!", "Je potrebný reštart aplikácie.")
            End If

            If iRetBF = 236 Then
                MBx("Platnosť certifikátu vypršala, alebo ešte nezačal platiť!", "Je potrebné aktualizovať autentifikačné údaje.")
            End If

            If BeginFiscalSpracujChybu(iRetBF) Then
                pokracovat = (pokusy <= 3) ' pokracujeme len ak ide o prve 3 pokusy
                ResetFiscalPrinter()
                iRetBF = _EFox_BeginReceipt(Handle, BeginFiscal, 1, pTransactionId)
            End If

        End While

        If iRetBF <> _NO_ERROR Then Return iRetBF

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns True, after showing a warning, only for codes 601 to 605, which BeginFiscal then
    ''' resets and retries.
    ''' </summary>
    Private Function BeginFiscalSpracujChybu(ByVal pChyba As Integer) As Boolean
        Dim tmpHlaska As String = String.Empty

        Select Case pChyba
            Case 601
                tmpHlaska = "Nastala chyba komunikácie s CHDÚ."
            Case 602
                tmpHlaska = "CHDÚ je zaneprázdnené, operáciu teraz nie je možné vykonať."
            Case 603
                tmpHlaska = "Pri práci s CHDÚ vznikla interná chyba."
            Case 604
                tmpHlaska = "Doklad bol zamietnutý serverom eKASA."
            Case 605
                tmpHlaska = "Nedostatok miesta pre uloženie kópie dokladu. Bol dosiahnutý maximálny možný počet vytlačených riadkov na jeden doklad. Doklad už nie je možné riadne dokončiť."
        End Select

        If String.IsNullOrEmpty(tmpHlaska) = False Then
            MBv(tmpHlaska, $"BeginReceipt, kód chyby: {pChyba}.")
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tries up to ten times. After each failure the printer is reset, and when the reset itself
    ''' returns 226 the loop waits 250 ms before the next attempt. The last attempt's code is
    ''' returned.
    ''' </summary>
    Private Function EndFiscalReceipt() As Integer
        Dim pokusy As Integer = 0
        Dim iRetEF As Integer
        Do
            pokusy += 1
            iRetEF = _EFox_EndFiscalReceipt(Handle, True)
            If iRetEF <> _NO_ERROR Then
                If ResetFiscalPrinter() = 226 Then
                    System.Threading.Thread.Sleep(250)
                End If
            End If
        Loop Until iRetEF = _NO_ERROR Or pokusy >= 10

        If iRetEF <> _NO_ERROR Then Return iRetEF
        Return _NO_ERROR
    End Function

    Private Function EndFiscalReceiptOld(ByVal pSeparation As Boolean) As Integer
        Dim pokusy As Integer = 0
        Dim iRetEF As Integer = _NO_ERROR

        Do
            pokusy += 1
            iRetEF = _EFox_EndFiscalReceipt(Handle, pSeparation)
        Loop Until iRetEF = _NO_ERROR Or pokusy >= 3

        If iRetEF <> _NO_ERROR Then
            If iRetEF = 111 Then
                ResetFiscalPrinter()
            End If
            Return iRetEF
        End If
        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Paired with TlaceneLogoVypnut after the document; when a receipt or an invoice payment
    ''' fails part way, its caller switches the logo off. Does nothing when no logo is stored.
    ''' </summary>
    Private Sub TlaceneLogoZapnut()
        If GrafickeLogo Then SetProperty("HeaderBitmap", "1")
    End Sub

    ''' <summary>
    ''' Counterpart of TlaceneLogoZapnut. The successful path of each document calls it, and
    ''' ParagonUzatvorit, ParagonUhradaFa and ParagonUhradaFaMultiUzatvorit call it after a failure.
    ''' </summary>
    Private Sub TlaceneLogoVypnut()
        If GrafickeLogo Then SetProperty("HeaderBitmap", "0")
    End Sub

    ''' <summary>
    ''' A failed or unclear query counts as a closed cover; TestPapierChyba and TestPapierSkoroChyba
    ''' likewise treat a failed query as no paper problem.
    ''' </summary>
    Private Function TestOtvorenyKryt() As Boolean
        Dim JeOtvorene As Boolean

        If GetCoverOpen(JeOtvorene) = _NO_ERROR Then
            If JeOtvorene = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function TestPapierChyba() As Boolean
        Dim PapierChyba As Boolean

        If GetRecEmpty(PapierChyba) = _NO_ERROR Then
            If PapierChyba = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function TestPapierSkoroChyba() As Boolean
        Dim blnSkoroChybaPapier As Boolean

        If GetRecNearEnd(blnSkoroChybaPapier) = _NO_ERROR Then
            If blnSkoroChybaPapier = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function GetRecNearEnd(ByRef pSkoroChybaPapier As Boolean) As Integer
        Dim returnStr As String = String.Empty
        Dim commandNum As Integer

        pSkoroChybaPapier = False

        commandNum = SendCommand("getProperty", "14", returnStr)
        If commandNum <> _NO_ERROR Then
            Return commandNum
        End If

        Select Case returnStr.Split(CONST_Command_HT)(1)
            Case "0"
                pSkoroChybaPapier = False
            Case "1"
                pSkoroChybaPapier = True
            Case Else
                Return _ERROR
        End Select

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Parses the second field as the status number; Integer.Parse throws on non-numeric text.
    ''' </summary>
    Private Function GetTransactionStatus(pTransactionId As String, ByRef pTransactionStatus As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("getTransactionStatus", pTransactionId, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        pTransactionStatus = Integer.Parse(ReturnStr.Split(CONST_Command_HT)(1))

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Turns the numeric status into a name: 1 to 6 map to their names and other numbers to
    ''' FP_TS_UNKNOWN. A failed query returns False with an empty string. ParagonUzatvorit and
    ''' ParagonExistuje compare these names.
    ''' </summary>
    Private Function GetTransactionStatus(p_Id As String, ByRef p_Navrat As String) As Boolean
        Dim StatusInt As Integer
        Dim StatusStr As String = ""
        Dim returnOK As Boolean = True

        '      FP_TS_UNKNOWN = 1                               ///< Transaction status is unknown
        '      FP_TS_DONE = 2                                  ///< Transaction was successfully finished
        '      FP_TS_ABORTED = 3                               ///< Transaction was ended by calling abort
        '      FP_TS_VOIDED = 4                                ///< Transaction was voided (used only by old devices)
        '      FP_TS_FAILED = 5                                ///< Transaction failed
        '      FP_TS_STARTED = 6                               ///< Transaction is still/already started

        If GetTransactionStatus(p_Id, StatusInt) <> _NO_ERROR Then
            returnOK = False
        Else
            Select Case StatusInt
                Case 1 ' FP_TS_UNKNOWN
                    StatusStr = "FP_TS_UNKNOWN"
                Case 2 ' FP_TS_DONE
                    StatusStr = "FP_TS_DONE"
                Case 3 ' FP_TS_ABORTED
                    StatusStr = "FP_TS_ABORTED"
                Case 4 ' FP_TS_VOIDED
                    StatusStr = "FP_TS_VOIDED"
                Case 5 ' FP_TS_FAILED
                    StatusStr = "FP_TS_FAILED"
                Case 6 ' FP_TS_STARTED
                    StatusStr = "FP_TS_STARTED"
                Case Else
                    StatusStr = "FP_TS_UNKNOWN"
            End Select
        End If

        p_Navrat = StatusStr
        Return returnOK
    End Function

    Private Function ImmediatelySound() As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("soundImmediate", "", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Only Z and X are accepted; anything else returns _ERROR without contacting the device.
    ''' </summary>
    Private Function PrintXZReport(ByVal pTyp As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandName As String = String.Empty
        Dim CommandNum As Integer

        Select Case pTyp
            Case "Z"
                CommandName = "printZReport"
            Case "X"
                CommandName = "printXReport"
            Case Else
                Return _ERROR
        End Select

        CommandNum = SendCommand(CommandName, "", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' An X report succeeds when its command does, while a Z report also needs DayOpened to answer
    ''' closed afterwards. The note is printed as a separate non-fiscal document only after that
    ''' success, and its outcome does not change the result.
    ''' </summary>
    Private Function PrintXZReport(ByVal pTyp As String, ByVal pPoznamka As String) As Boolean
        Dim ReturnOK As Boolean
        Dim ReturnUzavierkaOK As Boolean

        If PrintXZReport(pTyp) = _NO_ERROR Then ReturnOK = True

        If ReturnOK Then
            Select Case pTyp
                Case "X"
                    ReturnUzavierkaOK = True
                Case "Z"
                    ReturnUzavierkaOK = (Not DayOpened())
            End Select
        End If

        If ReturnUzavierkaOK And String.IsNullOrEmpty(pPoznamka) = False Then
            PrintNonFiscalReceipt(pPoznamka)
        End If

        Return (ReturnUzavierkaOK)
    End Function

    ''' <summary>
    ''' Prints text as one non-fiscal document. LF becomes CR and doubled CR collapses, so 'A\r\nB'
    ''' becomes 'A\r\rB' and then 'A\rB', and CRLF, LF and CR endings split alike. Lines are
    ''' filtered, cut to SirkaTlace and skipped when blank. A failed line still closes the document
    ''' before returning False.
    ''' </summary>
    Private Function PrintNonFiscalReceipt(ByVal p_Text As String, Optional p_OdstrihnutPapier As Boolean = True) As Boolean
        Dim PrintRetNumber As Integer

        PrintRetNumber = BeginNonFiscal()
        If PrintRetNumber <> _NO_ERROR Then
            Return False
        End If

        p_Text = p_Text.Replace(CONST_Command_NL, CChar(vbCr))    ' uniformita \n
        p_Text = p_Text.Replace(vbCr & vbCr, vbCr)

        Dim tmpRiadok As String
        For Each tmpRiadok In p_Text.Split(CChar(vbCr))
            tmpRiadok = IbaPovoleneZnaky(tmpRiadok)
            If tmpRiadok.Length > SirkaTlace Then tmpRiadok = Left(tmpRiadok, SirkaTlace)
            If String.IsNullOrEmpty(tmpRiadok.Trim) Then Continue For
            PrintRetNumber = PrintNormal(tmpRiadok)
            If PrintRetNumber <> _NO_ERROR Then
                EndNonFiscal(p_OdstrihnutPapier)
                Return False
            End If
        Next

        PrintRetNumber = EndNonFiscal(p_OdstrihnutPapier)
        If PrintRetNumber <> _NO_ERROR Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Code 231 adds the firmware-update message; the code is returned either way.
    ''' </summary>
    Private Function BeginNonFiscal() As Integer
        Dim iResult As Integer
        iResult = _EFox_BeginNonFiscal(Handle)
        If iResult <> _NO_ERROR Then
            If iResult = 231 Then
                MBx("Bola aktivovaná požiadavka na aktualizáciu firmware!", "Je potrebný reštart aplikácie.")
            End If
            Return iResult
        End If
        Return _NO_ERROR
    End Function

    Private Function PrintNormal(ByVal p_text As String) As Integer
        Dim iResult As Integer
        iResult = _EFox_PrintNormal(Handle, p_text)
        If iResult <> _NO_ERROR Then
            Return iResult
        End If
        Return _NO_ERROR
    End Function

    Private Function EndNonFiscal(ByVal p_separation As Boolean) As Integer
        Dim iResult As Integer

        iResult = _EFox_EndNonFiscal(Handle, p_separation)
        If iResult <> _NO_ERROR Then
            Return iResult
        End If

        Return _NO_ERROR
    End Function

#End Region

#Region " CSV súbory "
    ''' <summary>
    ''' Empties both business-day journal CSV files under CestaHDD. UzavierkaDenna calls it after a
    ''' successful Z report, and CSVJeKonzistentny reads the same files.
    ''' </summary>
    Private Sub CSVVymaz()
        Dim s1 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDay.csv"))
        Dim s2 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDayItems.csv"))

        StrToFile("", s1.FullName, False)
        StrToFile("", s2.FullName, False)
    End Sub
#End Region

#Region " Vlastné procedúry "

    ''' <summary>
    ''' Falls back to 40 characters when the property cannot be read or converted.
    ''' </summary>
    Private Function PocetZnakovNaRiadok() As Integer
        Const defaultHodnota As Integer = 40
        Dim tmpData As String = String.Empty
        Dim tmpPocetZnakov As Integer = 0

        If GetProperty("FontALineLength", tmpData) <> _NO_ERROR Then Return defaultHodnota

        Try

            tmpPocetZnakov = Convert.ToInt32(tmpData)

        Catch ex As Exception

            tmpPocetZnakov = defaultHodnota

        End Try

        Return tmpPocetZnakov

    End Function

    ''' <summary>
    ''' Keeps the text before the first space of the protocol property, e.g. '1.19 abc' gives 1.19;
    ''' ProtokolNum converts this value.
    ''' </summary>
    Private Function VratProtokol() As String
        Dim defaultHodnota As String = "--- DEMO ---"
        Dim tmpData As String = ""

        If GetProperty("ProtocolVersion", tmpData) <> _NO_ERROR Then Return defaultHodnota

        Dim tmpDataS() = tmpData.Split(" "c)
        defaultHodnota = tmpDataS(0)

        Return defaultHodnota
    End Function

    ''' <summary>
    ''' Firmware text comes from the first field of getData alias FP_GD_FP_FIRMWARE.
    ''' </summary>
    Private Function VratFirmware() As String
        Dim defaultHodnota As String = "--- DEMO ---"
        Dim tmpData As String = ""

        If GetData(FP_GD_FP_FIRMWARE, tmpData) <> _NO_ERROR Then Return defaultHodnota

        defaultHodnota = tmpData

        Return defaultHodnota
    End Function

    Private Function VratSN() As String
        Dim tmpData As String = ""

        If GetProperty("SerialNumber", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        Return tmpData
    End Function

    ''' <summary>
    ''' Only DKP is passed through IbaCisla; the other identity readers return the raw value.
    ''' </summary>
    Private Function VratDKP() As String
        Dim tmpData As String = ""

        If GetProperty("eKasaDKP", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        tmpData = IbaCisla(tmpData)

        Return tmpData
    End Function

    Private Function VratIcDPH() As String
        Dim tmpData As String = ""

        If GetProperty("eKasaIcDPH", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        Return tmpData
    End Function

    Private Function VratICO() As String
        Dim tmpData As String = ""

        If GetProperty("eKasaICO", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        Return tmpData
    End Function

    Private Function VratDIC() As String
        Dim tmpData As String = ""

        If GetProperty("eKasaDIC", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        Return tmpData
    End Function

    ''' <summary>
    ''' Falls back to 256 items when the value is unreadable or not a number.
    ''' </summary>
    Private Function VratMaximalnyPocetPoloziek() As Integer
        Const defaultHodnota As Integer = 256
        Dim tmpData As String = String.Empty
        Dim tmpPocetPoloziek As Integer = 0

        If GetProperty("NumDataMsgItems", tmpData) <> _NO_ERROR Then Return defaultHodnota

        Try

            tmpPocetPoloziek = Convert.ToInt32(tmpData)

        Catch ex As Exception

            tmpPocetPoloziek = defaultHodnota

        End Try

        Return tmpPocetPoloziek

    End Function

    ''' <summary>
    ''' A logo is assumed when bitmap memory exists and part of it is used: size 1000 with 600 free
    ''' gives True, and 1000 free gives False. A failed query leaves its value at 0.
    ''' </summary>
    Private Function VratPouzitieGrafickehoLoga() As Boolean
        Dim tmpData As String = ""

        Dim tmpBitmapMemorySize As Integer
        If GetProperty("BitmapMemorySize", tmpData) = _NO_ERROR Then tmpBitmapMemorySize = Convert.ToInt32(tmpData)

        Dim tmpBitmapMemoryFreeSpace As Integer
        If GetProperty("BitmapMemoryFreeSpace", tmpData) = _NO_ERROR Then tmpBitmapMemoryFreeSpace = Convert.ToInt32(tmpData)

        Dim tmpBlnPouzitie As Boolean

        If tmpBitmapMemorySize > 0 AndAlso tmpBitmapMemoryFreeSpace < tmpBitmapMemorySize Then
            tmpBlnPouzitie = True
        Else
            tmpBlnPouzitie = False
        End If

        Return tmpBlnPouzitie

    End Function

    ''' <summary>
    ''' Each ZaDenPocet* reader returns 0 for a failed or unconvertible answer, so
    ''' TotalZaDenPocetPredaj subtracts nothing for it.
    ''' </summary>
    Private Function ZaDenPocetDokladov() As Integer
        Dim tmpData As String = ""

        If GetData(FP_GD_FISCAL_REC_CNT, tmpData) <> _NO_ERROR Then Return 0

        Dim pocet As Integer

        Try

            pocet = Convert.ToInt32(tmpData)

        Catch ex As Exception

            pocet = 0

        End Try

        Return pocet

    End Function

    Private Function ZaDenPocetVklad() As Integer
        Dim tmpData As String = ""

        If GetData(FP_GD_CASH_IN_CNT, tmpData) <> _NO_ERROR Then Return 0

        Dim pocet As Integer

        Try

            pocet = Convert.ToInt32(tmpData)

        Catch ex As Exception

            pocet = 0

        End Try

        Return pocet

    End Function

    Private Function ZaDenPocetVyber() As Integer
        Dim tmpData As String = ""

        If GetData(FP_GD_CASH_OUT_CNT, tmpData) <> _NO_ERROR Then Return 0

        Dim pocet As Integer

        Try

            pocet = Convert.ToInt32(tmpData)

        Catch ex As Exception

            pocet = 0

        End Try

        Return pocet

    End Function

    Private Function ZaDenPocetUhradaFaktury() As Integer
        Dim tmpData As String = ""

        If GetData(FP_GD_SIMP_INVOICE, tmpData) <> _NO_ERROR Then Return 0

        Dim pocet As Integer

        Try

            pocet = Convert.ToInt32(tmpData)

        Catch ex As Exception

            pocet = 0

        End Try

        Return pocet

    End Function

    ''' <summary>
    ''' Reads one VAT entry: the second field is the group kind, and the third is the rate with its
    ''' last five characters dropped before an integer conversion, so '20.0000' would give 20. An
    ''' unreadable kind returns _ERROR; an unreadable rate gives 0 and still reports success.
    ''' </summary>
    Private Function GetVatEntry(ByVal pVatId As Byte, ByRef pVatFlag As Byte, ByRef pVatRate As Decimal) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pVatRate = 0
        pVatFlag = 0

        CommandNum = SendCommand("getVatEntry", pVatId.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            Try
                pVatFlag = Convert.ToByte(ReturnStr.Split(CONST_Command_HT)(1))
            Catch ex As Exception
                Return _ERROR
            End Try
            Try
                pVatRate = Convert.ToInt32(ReturnStr.Split(CONST_Command_HT)(2).Substring(0, ReturnStr.Split(CONST_Command_HT)(2).Length - 5))
            Catch ex As Exception
                pVatRate = 0
            End Try
            Return _NO_ERROR
        End If
    End Function

    ''' <summary>
    ''' Turns the kind number into its FP_VF_* name (empty for unknown) and the rate into text,
    ''' which NacitajDPH converts back with Convert.ToDecimal.
    ''' </summary>
    Private Function GetVatEntries(ByVal pKtoraDPH As Integer, ByRef pHodnotaDPH As String, ByRef pSkupina As String) As Boolean
        Dim P_VAT_Rate As Decimal
        Dim P_VAT_Id As Byte = Convert.ToByte(pKtoraDPH)
        Dim P_VAT_Flag As Byte = 0

        P_VAT_Rate = 0
        If GetVatEntry(P_VAT_Id, P_VAT_Flag, P_VAT_Rate) <> _NO_ERROR Then
            Return False
        End If

        Select Case P_VAT_Flag
            Case 1 'FP_VF_NORMAL
                pSkupina = "FP_VF_NORMAL"
            Case 2 'FP_VF_NONTAXABLE
                pSkupina = "FP_VF_NONTAXABLE"
            Case 3 'FP_VF_CONTAINER
                pSkupina = "FP_VF_CONTAINER"
            Case 4 'FP_VF_UNUSED
                pSkupina = "FP_VF_UNUSED"
            Case 5 'FP_VF_SIMPINVOICE
                pSkupina = "FP_VF_SIMPINVOICE"
            Case Else
                pSkupina = String.Empty
        End Select

        pHodnotaDPH = P_VAT_Rate.ToString

        Return True
    End Function

    ''' <summary>
    ''' Checks VAT groups 1 to 5 in order. Groups 1 and 2 must be normal and supply DPH_A and DPH_B,
    ''' and group 3 must be non-taxable; a wrong kind shows an error and disables sales. Groups 4
    ''' and 5 only enable returnable packaging or invoice payments when the kind matches and the
    ''' rate is 0. A group that cannot be read is skipped without a message.
    ''' </summary>
    Private Sub NacitajDPH()
        Dim DPHvalue As String = String.Empty
        Dim DPHskupina As String = String.Empty

        If GetVatEntries(1, DPHvalue, DPHskupina) Then

            If DPHskupina.Equals("FP_VF_NORMAL") Then
                _DPH_A = Convert.ToDecimal(DPHvalue)
            Else
                MBx("Nie je možné načítať nastavenie DPH z " & Nazov & "!", "Skupina 1.")
                _JeMoznyPredaj = False
            End If

        End If

        DPHvalue = String.Empty
        DPHskupina = String.Empty
        If GetVatEntries(2, DPHvalue, DPHskupina) Then

            If DPHskupina.Equals("FP_VF_NORMAL") Then
                _DPH_B = Convert.ToDecimal(DPHvalue)
            Else
                MBx("Nie je možné načítať nastavenie DPH z " & Nazov & "!", "Skupina 2.")
                _JeMoznyPredaj = False
            End If

        End If

        DPHvalue = String.Empty
        DPHskupina = String.Empty

        If GetVatEntries(3, DPHvalue, DPHskupina) Then
            If DPHskupina.Equals("FP_VF_NONTAXABLE") Then
                _DPH_C = 0
            Else
                MBx("Nie je možné načítať nastavenie DPH z " & Nazov & "!", "Skupina 3 musí byť nezdaniteľná.")
                _JeMoznyPredaj = False
            End If
        End If

        DPHvalue = String.Empty
        DPHskupina = String.Empty

        If GetVatEntries(4, DPHvalue, DPHskupina) Then

            If DPHskupina.Equals("FP_VF_CONTAINER") Then
                If Convert.ToDecimal(DPHvalue) = 0 Then
                    _JeMoznyPredajVratneObaly = True
                Else
                    MBx("Nie je možné načítať nastavenie DPH z " & Nazov & "!", "Skupina 4 musia byť vratné obaly.")
                End If
            End If

        End If

        DPHvalue = String.Empty
        DPHskupina = String.Empty

        If GetVatEntries(5, DPHvalue, DPHskupina) Then

            If DPHskupina.Equals("FP_VF_SIMPINVOICE") Then
                If Convert.ToDecimal(DPHvalue) = 0 Then
                    _JeMoznyPredajUhradaFa = True
                Else
                    MBx("Nie je možné načítať nastavenie DPH z " & Nazov & "!", "Skupina 5 musia byť úhrady faktúr.")
                End If
            End If

        End If


        Dim SkupinyDPH As String = String.Empty
        ' With VAT summary printing off, all three rates are forced to 0, so receipts send A and B
        ' items as VAT id 3.
        If GetProperty("VatSummaryPrinting", SkupinyDPH) = _NO_ERROR Then
            ' zobrazovanie DPH skupin
            If SkupinyDPH = "0" Then
                _DPH_A = 0
                _DPH_B = 0
                _DPH_C = 0
            End If
        End If

    End Sub
#End Region

#Region " Spravovanie platidiel "

    ''' <summary>
    ''' Defaults to an empty name and type 1, and a response that cannot be parsed returns _ERROR.
    ''' </summary>
    Private Function GetPaymentEntry(ByVal pId As Byte, ByRef pNazov As String, ByRef pTyp As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        pNazov = String.Empty
        pTyp = 1

        CommandNum = SendCommand("getPaymentEntry", pId.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            Try
                pNazov = ReturnStr.Split(CONST_Command_HT)(1)
                pTyp = Convert.ToInt32(ReturnStr.Split(CONST_Command_HT)(2))
            Catch ex As Exception
                Return _ERROR
            End Try

            Return _NO_ERROR
        End If
    End Function

    Private Function SetPaymentEntry(ByVal pId As Byte, ByVal pNazov As String, ByVal pTyp As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("setPaymentEntry", pId.ToString & CONST_Command_HT & pNazov & CONST_Command_HT & pTyp.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        Else
            Return _NO_ERROR
        End If
    End Function

#End Region


#Region " MsgBox wrappers "

    ''' <summary>
    ''' Joins the non-empty lines with CRLF and shows them under the module name: type 0 as an
    ''' error, 1 as a warning, 2 as information; any other type shows nothing. An empty first line
    ''' followed by a second line gives a message that starts with a line break.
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
    ''' Opens the handle for the configured connection type. A 0 handle hides the splash and shows
    ''' which port or address failed. An undefined type returns True without connecting.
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

#Region " Verzia "

    Public Shared ReadOnly Property Verzia() As String
        Get
            Return VerziaFM
        End Get
    End Property

    Public Shared ReadOnly Property VerziaDatum() As String
        Get
            Return VerziaFMDatum
        End Get
    End Property

    Public Shared ReadOnly Property Nazov() As String
        Get
            Return NazovFM
        End Get
    End Property

    ''' <summary>
    ''' Replaces a comma with a dot before converting with the invariant culture, so the result
    ''' does not depend on the current culture. Any conversion failure gives 999.
    ''' </summary>
    Public ReadOnly Property ProtokolNum As Double
        Get
            Try
                Return Convert.ToDouble(Protokol.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 999
            End Try
        End Get
    End Property

#End Region

#Region " Bloček Posledný "

    Public ReadOnly Property ParagonUhradaFaMulti_SumaCelkom As Double
        Get
            If UhradaFaMulti Is Nothing Then
                Return 0
            End If
            Return UhradaFaMulti.SumaCelkom
        End Get
    End Property


    ''' <summary>
    ''' The Paragon_* totals read the open receipt object and return 0, or an empty ID, when no
    ''' receipt exists.
    ''' </summary>
    Public ReadOnly Property Paragon_SumaCelkom As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom
        End Get
    End Property


    Public ReadOnly Property Paragon_SumaCelkom_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_C
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaCelkom_0 As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_0
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaDPH_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaDPH_C
        End Get
    End Property

    ''' <summary>
    ''' The amount without VAT is the group total minus the group VAT, e.g. 12.00 minus 2.00 gives
    ''' 10.00.
    ''' </summary>
    Public ReadOnly Property Paragon_SumaBez_A As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_A - Paragon.SumaDPH_A
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaBez_B As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_B - Paragon.SumaDPH_B
        End Get
    End Property

    Public ReadOnly Property Paragon_SumaBez_C As Double
        Get
            If Paragon Is Nothing Then
                Return 0
            End If
            Return Paragon.SumaCelkom_C - Paragon.SumaDPH_C
        End Get
    End Property

    Public ReadOnly Property Paragon_ID As String
        Get
            If Paragon Is Nothing Then
                Return ""
            End If

            Return Paragon.ID
        End Get
    End Property


    Public ReadOnly Property ParagonUlozitTextovuKopiu As Boolean
        Get
            If TreningovyRezimZapnuty Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Width LCDText uses to pad or cut both display rows.
    ''' </summary>
    Public ReadOnly Property LCDPocetZnakov As Integer = 16

#End Region

#Region " Platidlá - Ku koncovému paragónu je pripárovaný konkrétny typ platidla "

    ''' <summary>
    ''' The Paragon_Platidla* members forward to the receipt's payment set and return defaults when
    ''' the receipt or its payment set is missing; the ParagonUhradaFaMulti_Platidla* members do the
    ''' same for the invoice-payment object.
    ''' </summary>
    Public ReadOnly Property Paragon_PlatidlaZostava As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Zostava
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaVydat As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Vydavok
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaCelkom As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Celkom
        End Get
    End Property

    Public ReadOnly Property Paragon_PlatidlaZaokruhlenie As Decimal
        Get
            If Paragon?.Platidla Is Nothing Then Return 0

            Return Paragon.Platidla.Zaokruhlenie
        End Get
    End Property

    Public Sub Paragon_PlatidlaInicializacia(Celkom As Decimal)
        If Paragon?.Platidla Is Nothing Then Return

        Paragon.Platidla.Inicializacia(Celkom)
    End Sub

    Public Sub Paragon_PlatidlaReset()
        If Paragon?.Platidla Is Nothing Then Return

        Paragon.Platidla.Reset()
    End Sub

    Public ReadOnly Property Paragon_PlatidlaPouzite As Boolean
        Get
            If Paragon?.Platidla Is Nothing Then Return False

            Return Paragon.Platidla.Pouzite
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaZostava As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Zostava
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaVydat As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Vydavok
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaCelkom As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Celkom
        End Get
    End Property

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaZaokruhlenie As Decimal
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return 0

            Return UhradaFaMulti.Platidla.Zaokruhlenie
        End Get
    End Property

    Public Sub ParagonUhradaFaMulti_PlatidlaInicializacia(Celkom As Decimal)
        If UhradaFaMulti?.Platidla Is Nothing Then Return

        UhradaFaMulti.Platidla.Inicializacia(Celkom)
    End Sub

    Public Sub ParagonUhradaFaMulti_PlatidlaReset()
        If Me.UhradaFaMulti?.Platidla Is Nothing Then Return

        Me.UhradaFaMulti.Platidla.Reset()
    End Sub

    Public ReadOnly Property ParagonUhradaFaMulti_PlatidlaPouzite As Boolean
        Get
            If UhradaFaMulti?.Platidla Is Nothing Then Return False

            Return UhradaFaMulti.Platidla.Pouzite
        End Get
    End Property

    ''' <summary>
    ''' The Pridat* forwarders test for a missing owner object and show an error naming the calling
    ''' method before returning False.
    ''' </summary>
    Public Function ParagonUhradaFaMulti_PlatidlaPridatHotovost(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatHotovost)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatHotovost(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatKarta(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatKarta)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatKarta(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatGastroListok(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatGastroListok)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatGastroListok(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatPoukazka(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatPoukazka)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatPoukazka(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatKupon(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatKupon)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatKupon(Ciastka)
    End Function

    Public Function ParagonUhradaFaMulti_PlatidlaPridatVydavok(Ciastka As Decimal) As Boolean
        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMulti_PlatidlaPridatVydavok)!")
            Return False
        End If

        Return UhradaFaMulti.Platidla.PridatVydavok(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatHotovost(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatHotovost)!")
            Return False
        End If

        Return Paragon.Platidla.PridatHotovost(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatKarta(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatKarta)!")
            Return False
        End If

        Return Paragon.Platidla.PridatKarta(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatGastroListok(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatGastroListok)!")
            Return False
        End If

        Return Paragon.Platidla.PridatGastroListok(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatPoukazka(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatPoukazka)!")
            Return False
        End If

        Return Paragon.Platidla.PridatPoukazka(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatKupon(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPlatidloPridatKupon)!")
            Return False
        End If

        Return Paragon.Platidla.PridatKupon(Ciastka)
    End Function

    Public Function Paragon_PlatidlaPridatVydavok(Ciastka As Decimal) As Boolean
        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (Paragon_PlatidlaPridatVydavok)!")
            Return False
        End If

        Return Paragon.Platidla.PridatVydavok(Ciastka)
    End Function

#End Region

#Region " Konštruktor a voľný objekt "

    ''' <summary>Konštruktor triedy modulu (FM) pre komunikáciu s fiškálnou tlačiarňou Elcom EFox eKasa.</summary>
    ''' <param name="pCestaHDD">Cesta k priečinku DATA.</param>
    ''' <param name="pPort">Číslo COM portu.</param>
    ''' <param name="pPortRychlost">Prenosová rýchlosť COM portu.</param>
    ''' <param name="pLanAdresa">LAN adresa, <c>Nothing</c> ak nepoužíva LAN.</param>
    ''' <param name="pLanPort">LAN port, <c>0</c> ak nepoužíva LAN.</param>
    Public Sub New(ByVal pCestaHDD As String, ByVal pPort As Integer, ByVal pPortRychlost As Integer, ByVal pLanAdresa As String, ByVal pLanPort As Integer)

        ' Validates before storing anything: a data path is required, and so is either a COM port
        ' or a LAN address.
        If String.IsNullOrEmpty(pCestaHDD) Then Throw New Exception("Cesta HDD nie je zadaná!")
        If pPort = 0 AndAlso String.IsNullOrEmpty(pLanAdresa) Then Throw New Exception("COM port alebo LAN adresa nie sú zadané!")

        _CestaHDD = AddBs(pCestaHDD)

        ' The connection type follows from the arguments. A LAN address with a positive port means
        ' LAN at address:port; otherwise speed 0 means USB on COMn, and any other speed means
        ' RS232. Example: port 3 with speed 0 gives USB on COM3, and port 3 with speed 9600 gives
        ' RS232 on COM3 at 9600.
        If String.IsNullOrEmpty(pLanAdresa) = False AndAlso pLanPort > 0 Then
            _TypSpojenia = eTypKomunikacie.LAN
            _ComPort = String.Empty
            _ComPortRychlost = 0
            _LanAdresa = String.Format("{0}:{1}", pLanAdresa, pLanPort)
        Else
            If pPortRychlost = 0 Then
                _TypSpojenia = eTypKomunikacie.USB
                _ComPort = String.Format("COM{0}", pPort)
                _ComPortRychlost = 0
                _LanAdresa = String.Empty
            Else
                _TypSpojenia = eTypKomunikacie.COM
                _ComPort = String.Format("COM{0}", pPort)
                _ComPortRychlost = pPortRychlost
                _LanAdresa = String.Empty
            End If
        End If
    End Sub

    ''' <summary>
    ''' Connects and prepares the device in a fixed order: power saving off, connect, return the
    ''' printer to idle, read properties, load VAT groups and apply settings. It then checks dates,
    ''' firmware, service requests, cover and paper, and loads the next numbers. Only a failed
    ''' connection or state read returns False; the later checks only warn.
    ''' </summary>
    Public Function Inicializacia() As Boolean
        Splash.Text($"Štart {Nazov}", 0)
        Dim StavTlaciarne As Integer

        ' Errors from switching off power saving are ignored, so initialization continues
        ' regardless.
        Try
            Uspora.Vypnut()
            Splash.Text("Vypnutie úsporného režimu počítača", 0)
        Catch ex As Exception
        End Try

        Splash.Text("Prebieha spojenie s fiškálnou tlačiarňou", 0)

        If Spojenie() = False Then
            Return False
        End If

        _OK = True

        Splash.Text("Načítanie stavu tlačiarne", 0)
        If GetFiscalPrinterState(StavTlaciarne) <> _NO_ERROR Then
            MBx($"Nepodarilo sa načítať stav fiškálnej tlačiarne")
            Splash.Schovat()
            Return False
        End If

        ' State 4 is finished with EndFiscalReceipt, state 1 is left as it is, and any other
        ' state, 6 included, is reset.
        Select Case StavTlaciarne
            Case 4 'FP_PS_FISCAL_RECEIPT_ENDING
                EndFiscalReceipt()
            Case 6 'FP_PS_REPORT
                ResetFiscalPrinter()
            Case 1 'FP_PS_MONITOR ok
            Case Else
                ResetFiscalPrinter()
        End Select

        Splash.Text("Načítanie vlastností tlačiarne", 0)

        _SirkaTlace = PocetZnakovNaRiadok()
        _Firmware = VratFirmware()
        _Protokol = VratProtokol()
        _SN = VratSN()

        _DKP = VratDKP()
        _IcDPH = VratIcDPH()
        _ICO = VratICO()
        _DIC = VratDIC()

        _GrafickeLogo = VratPouzitieGrafickehoLoga()
        _MaximalnyPocetPoloziek = VratMaximalnyPocetPoloziek()

        ' Sales are enabled before NacitajDPH so that a misconfigured VAT group can switch them
        ' off again.
        _JeMoznyPredaj = True

        Splash.Text("Načítanie DPH hladín tlačiarne", 0)
        NacitajDPH()

        Splash.Text("Nastavenie vlastností tlačiarne", 0)
        ' Forces training off, automatic drawer opening off and transaction-ID printing off, and
        ' makes the five payment entries match the expected names and types.
        EndTraining()
        AutomatickeOtvaranieZasuvky(False)
        TlacTransactionID(False)
        PaymentsRegistration()

        Splash.Text("Kontrola dátumov tlačiarne", 0)
        ' Its result is not used here, so a date mismatch only warns during start-up;
        ' ParagonVytvorit repeats the check and blocks on it.
        TestDatumJeRozdiel()

        Splash.Text("Kontrola aktualizácie firmware", 0)
        TestAktualizaciaFirmware()

        Splash.Text("Kontrola servisných zásahov tlačiarne", 0)
        ServisnyZasahKontrola()

        Splash.Text("Kontrola krytu a papiera tlačiarne", 0)

        If TestOtvorenyKryt() Then MBx(ChybaOtvorenyKryt)
        If TestPapierChyba() Then MBx(ChybaPapier)
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        NacitajBuduce_ParagonCislo_CisloDU()

        Splash.Text("Inicializácia OK", 0)
        System.Threading.Thread.Sleep(250)
        Splash.Schovat()

        Return True
    End Function

    Private Sub Vypis__Data_Properties()
        Dim navrat As String
        Dim cely As String = String.Empty
        For i = 0 To 100
            navrat = String.Empty
            GetData(i, navrat)
            cely = $"{cely}{vbCrLf}GETDATA {i:000} = ""{navrat}"""
        Next

        For i = 0 To 100
            navrat = String.Empty
            SendCommand("getproperty", i.ToString(), navrat)
            cely = $"{cely}{vbCrLf}GETPROPERTY {i:000} = ""{navrat}"""
        Next

        StrToFile(cely, "d:\eK.txt", False)
    End Sub

    ''' <summary>
    ''' Restores power saving, ignoring errors, and disconnects a nonzero handle. A failed
    ''' disconnect returns False and keeps the handle, so the call can be repeated.
    ''' </summary>
    Public Function Destroy() As Boolean
        Try
            Uspora.ObnovitPovodne()
        Catch ex As Exception
        End Try

        If Handle <> 0 AndAlso _EFox_Disconnect(Handle) <> _NO_ERROR Then Return False
        _Handle = 0

        Return True
    End Function

#End Region

#Region " Basic - Práca s tlačiarňou a odosielaní informácií "

    Public Function Ping() As Integer
        If OK = False Then Return _NO_ERROR

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns Nothing when the module is not ready, no day is open, or the start date cannot be
    ''' read.
    ''' </summary>
    Public Function DatumCasObchodnyDenVrat() As Date
        Dim tmpOD As Date

        If OK = False Then Return Nothing

        If DayOpened() = False Then Return Nothing

        If GetDate(eDatumTyp.ZaciatokObchodnehoDna, tmpOD) = False Then Return Nothing

        If tmpOD = Nothing Then Return Nothing

        Return tmpOD

    End Function

    ''' <summary>
    ''' Expects exactly 14 characters as YYYYMMDDHHMMSS and rebuilds them as YYYY-MM-DDTHH:MM:SS.
    ''' Convert.ToDateTime then rejects impossible values, such as month 13, before SetDateTime
    ''' sends the date to the device.
    ''' </summary>
    Public Function DatumCasNastav(ByVal p_YYYYMMDDHHMMSS As String) As Boolean

        Dim tmpDatum As String
        Dim tmpDatum2 As Date

        If OK = False Then Return False
        If p_YYYYMMDDHHMMSS.Length <> 14 Then Return False

        tmpDatum = String.Format("{0}-{1}-{2}T{3}:{4}:{5}",
                                p_YYYYMMDDHHMMSS.Substring(0, 4),
                                p_YYYYMMDDHHMMSS.Substring(4, 2),
                                p_YYYYMMDDHHMMSS.Substring(6, 2),
                                p_YYYYMMDDHHMMSS.Substring(8, 2),
                                p_YYYYMMDDHHMMSS.Substring(10, 2),
                                p_YYYYMMDDHHMMSS.Substring(12, 2))

        Try
            tmpDatum2 = Convert.ToDateTime(tmpDatum)
        Catch ex As Exception
            Return False
        End Try

        If SetDateTime(tmpDatum2) <> _NO_ERROR Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Clears the whole display first when either row is blank. Both rows are then padded or cut to
    ''' LCDPocetZnakov, so 'Coffee' gets ten trailing spaces, and written at rows 1 and 2, column 1.
    ''' A failed first row stops before the second.
    ''' </summary>
    Public Function LCDText(pRiadok1 As String, pRiadok2 As String) As Boolean
        Dim tmpData As Boolean

        If OK = False Then Return False

        If pRiadok1.Trim().Length = 0 Or pRiadok2.Trim().Length = 0 Then ClearDisplay(0)

        pRiadok1 = Left(pRiadok1.PadRight(LCDPocetZnakov), LCDPocetZnakov)
        pRiadok2 = Left(pRiadok2.PadRight(LCDPocetZnakov), LCDPocetZnakov)

        If DisplayTextAt(1, 1, pRiadok1) <> _NO_ERROR Then Return False

        tmpData = True

        If DisplayTextAt(2, 1, pRiadok2) <> _NO_ERROR Then Return False

        tmpData = True

        Return tmpData

    End Function

    Public Function LCDTextVymazat() As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If ClearDisplay(0) = _NO_ERROR Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    Public Function ZasuvkaOtvorit(ByVal pCisloZasuvky As Integer) As Boolean

        Dim tmpData As Boolean

        If OK = False Then

            Return False

        End If

        If CashDrawerOpen(pCisloZasuvky) = _NO_ERROR Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Runs the cover and paper checks before resetting, so a printer with an open cover is not
    ''' reset.
    ''' </summary>
    Public Function Reset() As Boolean

        Dim tmpData As Boolean

        If TestTlaciarnePredTlacou() = False Then Return False

        If ResetFiscalPrinter() = _NO_ERROR Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData
    End Function

    ''' <summary>
    ''' Starts a new receipt. It refuses when one is already open, checks cover, paper and date, and
    ''' resets a printer whose state is not 1. It then refreshes the next numbers and creates the
    ''' Paragon with a new 16-character transaction ID.
    ''' </summary>
    Public Function ParagonVytvorit() As Boolean
        Dim returnStatusPS As String = ""

        If OK = False Then
            Return False
        End If

        If Paragon IsNot Nothing Then
            MBx("Už existuje objekt bločku (ParagonVytvorit)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then
            Return False
        End If

        If TestDatumJeRozdiel() = False Then
            Return False
        End If

        If GetProperty("PrinterState", returnStatusPS) = _NO_ERROR AndAlso returnStatusPS <> "1" Then
            ResetFiscalPrinter()
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        _Paragon = New Paragon(VratUnikatneID16(), Me) ' identifikácia transakcie
        _Paragon_VytlacenyOK = False

        Return True

    End Function

    ''' <summary>
    ''' Drops the open receipt without contacting the device, so ParagonVytvorit can start a new
    ''' one.
    ''' </summary>
    Public Function ParagonZahodit() As Boolean

        _Paragon = Nothing

        Return True

    End Function

    ''' <summary>
    ''' The public add methods differ only in item type and fixed arguments: VratnyObal always uses
    ''' VAT 4, Poznamka passes zeros and empty fields, and only Storno carries a reference.
    ''' </summary>
    Public Function ParagonPolozkaPridat(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Normalna)

    End Function

    Public Function ParagonPolozkaPridatZlava(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Zlava)

    End Function

    Public Function ParagonPolozkaPridatPrirazka(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Prirazka)

    End Function

    Public Function ParagonPolozkaPridatZapornaPolozka(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.Zaporna)

    End Function

    Public Function ParagonPolozkaPridatStorno(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String, Referencia As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, Referencia, ePolozkaTyp.Storno)

    End Function

    Public Function ParagonPolozkaPridatVratnyObal(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, "4", MJ, Poznamka, String.Empty, ePolozkaTyp.VratnyObal)

    End Function

    Public Function ParagonPolozkaPridatOpravaPriBlokovani(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String, Poznamka As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, Mnozstvo, JednotkovaCena, DPH, MJ, Poznamka, String.Empty, ePolozkaTyp.OpravaPriBlokovani)

    End Function

    Public Function ParagonPolozkaPridatPoznamka(ID As String, Nazov As String) As Boolean

        Return ParagonPolozkaPridat(ID, Nazov, 0, 0, String.Empty, String.Empty, String.Empty, String.Empty, ePolozkaTyp.Poznamka)

    End Function

    ''' <summary>
    ''' Validates one item before adding it to the open receipt; Poznamka skips the numeric rules.
    ''' Quantity must be above 0, at most 999 999 and have at most three decimals (1.2345 fails,
    ''' since it rounds to 1.235). Unit price must be above 0 and at most 999 999. Their product
    ''' must lie between 0.01 and 9 999 999, so 0.005 times 1 fails.
    ''' </summary>
    Private Function ParagonPolozkaPridat(ID As String, Nazov As String, Mnozstvo As Double, JednotkovaCena As Double, DPH As String, MJ As String,
                                          Poznamka As String, Referencia As String, Typ As ePolozkaTyp) As Boolean

        ' Both values are converted to Decimal first, so every check below compares exact decimal
        ' values.
        Dim tmpMnozstvo As Decimal = Convert.ToDecimal(Mnozstvo)
        Dim tmpJednotkovaCena As Decimal = Convert.ToDecimal(JednotkovaCena)

        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(ID.Trim) Then
            MBx("Chýba ID položky (ParagonPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(Nazov.Trim) Then
            MBx("Chýba názov položky (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo <= 0 Then
            MBx("Množstvo nemôže byť nulové alebo záporne (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo > 999999 Then
            MBx("Množstvo nemôže byť väčšie ako 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso Math.Abs(tmpMnozstvo - Math.Round(tmpMnozstvo, 3, MidpointRounding.AwayFromZero)) > 0 Then
            MBx("Množstvo nemôže byť na viac ako 3 desatinné miesta (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpJednotkovaCena <= 0 Then
            MBx("Cena nemôže byť nulová alebo záporná (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpJednotkovaCena > 999999 Then
            MBx("Cena nemôže byť väčšia ako 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo * tmpJednotkovaCena > 9999999 Then
            MBx("Cena krát množstvo nemôže byť väčšia ako 9 999 999 (ParagonPolozkaPridat)!")
            Return False
        End If

        If Typ <> ePolozkaTyp.Poznamka AndAlso tmpMnozstvo * tmpJednotkovaCena < 0.01D Then
            MBx("Cena krát množstvo nemôže byť menšia ako 0,01 (ParagonPolozkaPridat)!")
            Return False
        End If

        ' Returnable packaging needs VAT group 4 enabled by NacitajDPH, and a Storno item needs a
        ' reference.
        If Typ = ePolozkaTyp.VratnyObal Then
            If JeMoznyPredajVratneObaly = False Then
                MBx("Nie je nastavená štvrtá DPH skupina pre používanie vratných obalov (ParagonPolozkaPridat)!")
                Return False
            End If
        End If

        If Typ = ePolozkaTyp.Storno Then
            If String.IsNullOrEmpty(Referencia) Then
                MBx("Nie je nastavená referencia pre storno položku (ParagonPolozkaPridat)!")
                Return False
            End If
        End If

        Paragon.PolozkaPridat(ID, Nazov, tmpMnozstvo, tmpJednotkovaCena, DPH, MJ, Poznamka, Referencia, Typ)

        Return True

    End Function

    ''' <summary>
    ''' Prints the open receipt and decides whether it succeeded. The daily document count is read
    ''' before printing for a later comparison, and the drawer is opened and any non-default design
    ''' sent as FormatProfile beforehand.
    ''' </summary>
    Public Function ParagonUzatvorit(p_Hlavicka As String, p_Pata As String, p_Predavac As String) As Boolean

        Dim returnStr As String = ""
        Dim hodnotaVPamätiPocetPredaj1 As Integer = 0
        Dim hodnotaVPamätiPocetPredaj2 As Integer = 0
        Dim hodnotaCislaVlastnehoBlocku As Integer

        If OK = False Then Return False

        If Paragon Is Nothing Then
            MBx("Neexistuje objekt bločku (ParagonUzatvorit)!")
            Return False
        End If

        If Paragon.PolozkyPocet = 0 Then
            MBx("Bloček neobsahuje žiadne položky (ParagonUzatvorit)!")
            Return False
        End If

        If Paragon.PolozkyPocet > MaximalnyPocetPoloziek Then
            MBx($"Bloček obsahuje viac položiek ({Paragon.PolozkyPocet}) ako je technický limit ({MaximalnyPocetPoloziek}) zariadenia (ParagonUzatvorit)!")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        hodnotaVPamätiPocetPredaj1 = ZaDenPocetDokladov()
        CashDrawerOpen(1)

        If Paragon_Design <> 3 Then
            SetProperty("FormatProfile", Paragon_Design.ToString)
        End If

        _Paragon_VytlacenyOK = PrintFiscalReceipt(Paragon_ID, p_Hlavicka, p_Pata, p_Predavac, hodnotaCislaVlastnehoBlocku)
        ' A receipt that failed part way left the logo switched on.
        If Not _Paragon_VytlacenyOK Then TlaceneLogoVypnut()

        ' prepíše sa len vtedy ak prišla aspoň nejaká hodnota

        If hodnotaCislaVlastnehoBlocku > 0 Then
            ' The device's registered number replaces the predicted one only when a number was
            ' read, since 0 means none.
            _Paragon_Cislo = hodnotaCislaVlastnehoBlocku
        End If

        ' A text copy is saved only for a printed receipt outside training mode, under the
        ' daily-closing and receipt numbers.
        If Paragon_VytlacenyOK And ParagonUlozitTextovuKopiu Then
            Paragon.UlozNaDisk(Paragon_CisloDU, Paragon_Cislo)
        End If

        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        'transactionStatus

        If GetTransactionStatus(Paragon_ID, returnStr) = True Then
            ' When the transaction is not reported done, the document counter decides: it must
            ' have risen by exactly one. Example: 10 before and 11 after keeps True, while 10
            ' after sets False. A failed status query leaves the printing result unchanged.
            If returnStr = "FP_TS_DONE" Then
                ' hotové
            Else

                ' kontrola či sa paragon vytlačil podľa počtu dokladov
                hodnotaVPamätiPocetPredaj2 = ZaDenPocetDokladov()
                If hodnotaVPamätiPocetPredaj1 <> (hodnotaVPamätiPocetPredaj2 - 1) Then
                    _Paragon_VytlacenyOK = False
                End If

            End If
        End If

        Return Paragon_VytlacenyOK

    End Function

    ''' <summary>
    ''' Unknown state numbers give an empty string, while failures give text starting with Chyba.
    ''' </summary>
    Public Function Stav() As String
        ' vracia stav tlačiarne
        ' * FP_PS_MONITOR                                 = 1,    ///< Printer is waiting for command
        ' * FP_PS_FISCAL_RECEIPT                          = 2,    ///< Printer is printing fiscal document
        ' * FP_PS_FISCAL_RECEIPT_TOTAL                    = 3,    ///< Printer is printing fiscal document and the payment part is active
        ' * FP_PS_FISCAL_RECEIPT_ENDING                   = 4,    ///< (NOT SUPPLIED) Printer is printing fiscal document after subtotal
        ' * FP_PS_NONFISCAL                               = 5,    ///< Printer is printing non-fiscal document
        ' * FP_PS_REPORT                                  = 6,    ///< Printer is printing report
        ' * FP_PS_LOCKED                                  = 7,    ///< Printer is locked. Needed to break printing.
        ' * FP_PS_PROGRESS                                = 8     ///< (NOT SUPPLIED) Printer is processing data

        Dim tmpStav As Integer

        If OK = False Then Return "Chyba - !OK"

        If GetFiscalPrinterState(tmpStav) <> _NO_ERROR Then
            Return "Chyba - PrinterState"
        End If

        Select Case tmpStav
            Case 1 ' FP_PS_MONITOR
                Return "FP_PS_MONITOR"
            Case 2 ' FP_PS_FISCAL_RECEIPT
                Return "FP_PS_FISCAL_RECEIPT"
            Case 3 ' FP_PS_FISCAL_RECEIPT_TOTAL
                Return "FP_PS_FISCAL_RECEIPT_TOTAL"
            Case 4 ' FP_PS_FISCAL_RECEIPT_ENDING
                Return "FP_PS_FISCAL_RECEIPT_ENDING"
            Case 5 ' FP_PS_NONFISCAL
                Return "FP_PS_NONFISCAL"
            Case 6 ' FP_PS_REPORT
                Return "FP_PS_REPORT"
            Case 7 ' FP_PS_LOCKED
                Return "FP_PS_LOCKED"
            Case 8 ' FP_PS_PROGRESS
                Return "FP_PS_PROGRESS"
            Case Else
                Return String.Empty
        End Select

    End Function

    Public Function DatumCasVrat() As Date
        Dim tmpPND As Date

        If OK = False Then Return Nothing

        If GetDate(eDatumTyp.Aktualny, tmpPND) = False Then Return Nothing

        If tmpPND = Nothing Then Return Nothing

        Return tmpPND

    End Function

    Public Function Beep() As Boolean

        Dim tmpData As Boolean

        If OK = False Then

            Return False

        End If

        If ImmediatelySound() = _NO_ERROR Then

            tmpData = True

        Else

            tmpData = False

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Runs the Z report only when a day is open and the device date is not behind the business-day
    ''' start. After success it re-enables sales, writes the next daily-closing number, reloads
    ''' numbering so the new DU.txt value is used, and empties the journal CSV files.
    ''' </summary>
    Public Function UzavierkaDenna(ByVal pPoznamka As String) As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        'kontrola či je v tlačiarni vôbec nejaký bloček
        If DayOpened() = False Then
            MBv($"{Nazov} neobsahuje žiadne bločky, denná uzávierka nie je potrebná!")
            Return False
        End If

        'kontrola dátumu vzhľadom aktuálneho dátumu
        If JeKontrolaDatumovChyba(eKontrolaDatumov.JePosunutyDatum) Then
            MBx("Aktuálny dátum je menší ako dátum otvoreného obchodného dňa!", "Je potrebné opraviť aktuálny dátum.")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        tmpData = PrintXZReport("Z", pPoznamka)
        If tmpData Then
            _JeMoznyPredaj = True
            ZapisBuduce_CisloDU()
            NacitajBuduce_ParagonCislo_CisloDU()
            CSVVymaz()
        End If

        Return tmpData

    End Function

    Public Function PriamaTlac(pText As String) As Boolean
        Dim tmpData As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        tmpData = PrintNonFiscalReceipt(pText)

        Return tmpData

    End Function

    ''' <summary>
    ''' X report that leaves the business day open; numbering is refreshed first, as for the other
    ''' documents.
    ''' </summary>
    Public Function UzavierkaDennaPriebezna(ByVal p_Poznamka As String) As Boolean

        If OK = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        NacitajBuduce_ParagonCislo_CisloDU()

        Return PrintXZReport("X", p_Poznamka)

    End Function

    Public Function JournalTextObsadenaPamat() As Double

        Return 0

    End Function

    Public Function JournalBinaryObsadenaPamat() As Double

        Return 0

    End Function

    Public Function JournalExportClear() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Builds ISO-style dates and lets Convert.ToDateTime reject impossible ones, such as day 30 of
    ''' month 2, before the printer check and the print. The report runs from 00:00 on the first day
    ''' to 23:59 on the last.
    ''' </summary>
    Public Function UzavierkaIntervalova(ByVal p_RokOd As Integer, ByVal p_MesiacOd As Integer, ByVal p_DenOd As Integer, ByVal p_RokDo As Integer, ByVal p_MesiacDo As Integer, ByVal p_DenDo As Integer, ByVal p_Podrobna As Boolean, ByVal p_Poznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim tmpDatumOd As String
        Dim tmpDatumDo As String
        Dim tmpDatumOdD As Date
        Dim tmpDatumDoD As Date

        tmpDatumOd = String.Format("{0:0000}-{1:00}-{2:00}T00:00:00", p_RokOd, p_MesiacOd, p_DenOd)
        tmpDatumDo = String.Format("{0:0000}-{1:00}-{2:00}T00:00:00", p_RokDo, p_MesiacDo, p_DenDo)

        If OK = False Then Return False

        Try

            tmpDatumOdD = Convert.ToDateTime(tmpDatumOd)
            tmpDatumDoD = Convert.ToDateTime(tmpDatumDo)

        Catch ex As Exception

            Return False

        End Try

        If TestTlaciarnePredTlacou() = False Then Return False

        tmpData = PrintReport(tmpDatumOdD, tmpDatumDoD, p_Podrobna, p_Poznamka)

        Return tmpData

    End Function

    ''' <summary>
    ''' Finds the last day of the month as the first day plus one month minus one day, so month 2 of
    ''' a leap year gives 29, and prints a summary interval report for the whole month.
    ''' </summary>
    Public Function UzavierkaMesacna(ByVal p_Rok As Integer, ByVal p_Mesiac As Integer, ByVal p_Poznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim pDatum As String
        Dim pDatumStart As Date
        Dim pDatumEnd As Date
        Dim Den As Integer

        pDatum = String.Format("{0:0000}-{1:00}-01T00:00:00", p_Rok, p_Mesiac)

        Try

            pDatumStart = Convert.ToDateTime(pDatum)

        Catch ex As Exception

            Return False

        End Try

        pDatumEnd = pDatumStart.AddMonths(1)

        pDatumEnd = pDatumEnd.AddDays(-1)

        Den = pDatumEnd.Day

        tmpData = UzavierkaIntervalova(p_Rok, p_Mesiac, 1, p_Rok, p_Mesiac, Den, False, p_Poznamka)

        Return tmpData

    End Function

    ''' <summary>
    ''' Switches training mode on the device and keeps TreningovyRezimZapnuty in step with it;
    ''' ParagonUlozitTextovuKopiu stops saving text copies while the mode is on.
    ''' </summary>
    Public Function TreningovyRezim(ByVal p_Zapnut As Boolean) As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        ' Ak tlačiareň príkaz odmietne, režim ostáva, ako bol.
        Dim bolZapnuty As Boolean = TreningovyRezimZapnuty
        TreningovyRezimZapnuty = p_Zapnut

        If p_Zapnut Then

            If BeginTraining() = _NO_ERROR Then
                tmpData = True
            Else
                tmpData = False
            End If

        Else

            If EndTraining() = _NO_ERROR Then
                tmpData = True
            Else
                tmpData = False
            End If

        End If

        If Not tmpData Then TreningovyRezimZapnuty = bolZapnuty

        Return tmpData

    End Function

    ''' <summary>
    ''' Cash deposit: the amount must be positive. The printer is checked and reset if not idle,
    ''' numbering is refreshed and the drawer opened, and then Cash prints the deposit under a new
    ''' transaction ID. ZasuvkaVyber follows the same steps as a withdrawal.
    ''' </summary>
    Public Function ZasuvkaVklad(ByVal pSuma As Double, ByVal pPoznamka As String) As Boolean

        Dim ReturnStr As String = String.Empty

        If OK = False Then Return False
        If pSuma <= 0 Then
            MBx("Suma nemôže byť menšia alebo rovná nule (ZasuvkaVklad)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", ReturnStr) = _NO_ERROR Then
            If ReturnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If
        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        CashDrawerOpen(1)
        Return (Cash(VratUnikatneID16(), Convert.ToDecimal(pSuma), pPoznamka, False) = _NO_ERROR)

    End Function

    Public Function ZasuvkaVyber(ByVal pSuma As Double, ByVal pPoznamka As String) As Boolean

        Dim ReturnStr As String = String.Empty

        If OK = False Then Return False
        If pSuma <= 0 Then
            MBx("Suma nemôže byť menšia alebo rovná nule (ZasuvkaVyber)!")
            Return False
        End If

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", ReturnStr) = _NO_ERROR Then
            If ReturnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If

        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        CashDrawerOpen(1)

        Return (Cash(VratUnikatneID16(), Convert.ToDecimal(pSuma), pPoznamka, True) = _NO_ERROR)

    End Function

    Public Function FiServUlozNastavenie(ByVal Com As Integer, ByVal Tcp As Integer, ByVal Typ As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns the device fiscal state from property 2, or 0 when the module is not ready or the
    ''' value cannot be read.
    ''' </summary>
    Public Function StavFM() As Integer
        Dim tmp As Integer

        If OK = False Then Return 0

        If GetFiscalState(tmp) <> _NO_ERROR Then
            Return 0
        End If

        Return tmp

    End Function

    Public Function ZostavajuceDU() As Integer
        Return 999
    End Function

    Public Function DPH_Nastavit(ByVal p_Dan_A As Double, ByVal p_Dan_B As Double, ByVal p_Dan_C As Double) As Boolean
        If OK = False Then Return False
        Return True
    End Function

    Public Function PlatcaDaneNastavit(ByVal p_Zapnut As Boolean) As Boolean
        If OK = False Then Return False
        Return True
    End Function

    Public Function PlatcaDaneNastavitServis(ByVal Zapnut As Boolean) As Boolean

        If OK = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Defaults to True, even when the module is not ready; only a VatSummaryPrinting value of 0
    ''' gives False.
    ''' </summary>
    Public Function PlatcaDane() As Boolean

        Dim ReturnStr As String = ""

        Dim tmpData As Boolean

        If OK = False Then Return True

        tmpData = True

        If GetProperty("VatSummaryPrinting", ReturnStr) = _NO_ERROR Then

            If ReturnStr = "0" Then

                tmpData = False

            End If

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Grand total parsed with the invariant culture; 0 when the value cannot be read.
    ''' </summary>
    Public Function TotalZaCelkom() As Double

        Dim tmpReturn As String = String.Empty

        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_GRAND_TOTAL, tmpReturn) = _NO_ERROR Then

            Try

                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                tmpData = 0

            End Try

        End If

        Return tmpData

    End Function

    ''' <summary>
    ''' Daily sales total without invoice payments: the daily total minus the net invoice totalizer,
    ''' e.g. 500 minus 120 gives 380. Returning Nothing from a Double function yields 0.
    ''' </summary>
    Public Function TotalZaDenPredaj() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return Nothing

        If GetData(FP_GD_DAILY_TOTAL, tmpReturn) = _NO_ERROR Then

            Try

                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)

            Catch ex As Exception

                tmpData = 0

            End Try

        End If

        Return tmpData - TotalZaDenUhradaFaktury()

    End Function

    Public Function TotalZaDenVklad() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_CASH_IN_TOTAL, tmpReturn) = _NO_ERROR Then
            Try
                tmpData = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                tmpData = 0
            End Try
        End If

        Return tmpData

    End Function

    Public Function TotalZaDenVyber() As Double

        Dim tmpReturn As String = String.Empty
        Dim tmpData As Double = 0

        If OK = False Then Return 0

        If GetData(FP_GD_CASH_OUT_TOTAL, tmpReturn) = _NO_ERROR Then
            Try
                tmpData = Val(tmpReturn)
            Catch ex As Exception
                tmpData = 0
            End Try
        End If

        Return tmpData

    End Function


    ''' <summary>
    ''' Net invoice payments are the invoice totalizer minus the invoice-refund totalizer, each
    ''' taken as 0 when unreadable; e.g. 150 and 30 give 120.
    ''' </summary>
    Public Function TotalZaDenUhradaFaktury() As Double
        Dim tmpReturn As String = String.Empty

        Dim invoiceTotalizer As Double
        Dim invoiceRefundTotalizer As Double

        If OK = False Then
            Return 0
        End If

        If GetTotalizer(FP_GT_INVOICE, tmpReturn) = _NO_ERROR Then

            Try
                invoiceTotalizer = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                invoiceTotalizer = 0
            End Try

        End If

        If GetTotalizer(FP_GT_INVOICE_REFUND, tmpReturn) = _NO_ERROR Then

            Try
                invoiceRefundTotalizer = Convert.ToDouble(tmpReturn, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                invoiceRefundTotalizer = 0
            End Try

        End If

        Return invoiceTotalizer - invoiceRefundTotalizer

    End Function

    ''' <summary>
    ''' Sales documents are all fiscal documents minus deposits, withdrawals and invoice payments,
    ''' e.g. 20 - 2 - 1 - 3 = 14.
    ''' </summary>
    Public Function TotalZaDenPocetPredaj() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetDokladov() - ZaDenPocetVklad() - ZaDenPocetVyber() - ZaDenPocetUhradaFaktury()

    End Function

    Public Function TotalZaDenPocetVklad() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetVklad()

    End Function

    Public Function TotalZaDenPocetVyber() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetVyber()

    End Function

    Public Function TotalZaDenPocetUhradaFaktury() As Integer

        If OK = False Then Return Nothing

        Return ZaDenPocetUhradaFaktury()

    End Function

    ''' <summary>
    ''' Checks the business-day CSV journals against the device. The document file must have one
    ''' line per sales document, each document's amount must equal the signed sum of its item lines,
    ''' and the sum of all documents must match TotalZaDenPredaj to two decimals. Missing files or
    ''' read errors return False.
    ''' </summary>
    Public Function CSVJeKonzistentny() As Boolean

        Dim s1 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDay.csv"))
        Dim s2 As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(CestaHDD, "Journal\BussinessDayItems.csv"))

        Dim SumaSumarum As Double = 0
        Dim SumaDokladu As Double = 0
        Dim SumaPoloziek As Double = 0

        Dim LinkyShema1() As String = New String() {""}
        Dim LinkyShema2() As String = New String() {""}

        Dim strPoradieDokladId As String = ""
        Dim strPoradieDokladId2 As String = ""
        Dim strPoradieDokladType As String = ""

        Dim JeChyba As Boolean = False

        '-----------------------------------------------------------------------

        If OK = False Then Return False

        If s1.Exists = False Or s2.Exists = False Then Return False

        '-----------------------------------------------------------------------

        Try

            LinkyShema1 = System.IO.File.ReadAllLines(s1.FullName)
            LinkyShema2 = System.IO.File.ReadAllLines(s2.FullName)

        Catch ex As Exception

            JeChyba = True

        End Try

        '-----------------------------------------------------------------------

        If JeChyba Then Return False

        ' test počtu dokladov

        If LinkyShema1.Length <> TotalZaDenPocetPredaj() Then Return False

        '-----------------------------------------------------------------------

        For Each LinkaShema1 In LinkyShema1

            Try

                ' Document lines are semicolon-separated with quotes stripped. The fourth field is
                ' the amount and the sixteenth links to the item lines; a line that cannot be
                ' parsed counts as amount 0 with no link.
                SumaDokladu = Convert.ToDouble(LinkaShema1.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)

                strPoradieDokladId = LinkaShema1.Split(CChar(";"))(15).Replace(Chr(34), "")

            Catch ex As Exception

                SumaDokladu = 0

                strPoradieDokladId = ""

            End Try

            '-------------------------------------------------------------------

            If Not String.IsNullOrEmpty(strPoradieDokladId) Then

                SumaPoloziek = 0

                For Each LinkaShema2 In LinkyShema2

                    strPoradieDokladId2 = LinkaShema2.Split(CChar(";"))(0).Replace(Chr(34), "")

                    strPoradieDokladType = LinkaShema2.Split(CChar(";"))(1).Replace(Chr(34), "")

                    If strPoradieDokladId.Equals(strPoradieDokladId2) Then

                        Try

                            ' Item types PRI, PRIRV, PRIAV1 and PRIA2 add the amount in their
                            ' fourth field, and PRIV, PRIR, PRIA1 and PRIAV2 subtract it; other
                            ' types and unparsable amounts count as 0. Example: PRI 10.00 and PRIV
                            ' 2.50 give 7.50.
                            Select Case strPoradieDokladType
                                Case "PRI", "PRIRV", "PRIAV1", "PRIA2"
                                    SumaPoloziek = SumaPoloziek + Convert.ToDouble(LinkaShema2.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)
                                Case "PRIV", "PRIR", "PRIA1", "PRIAV2"
                                    SumaPoloziek = SumaPoloziek - Convert.ToDouble(LinkaShema2.Split(CChar(";"))(3).Replace(Chr(34), ""), System.Globalization.CultureInfo.InvariantCulture)
                            End Select

                        Catch ex As Exception

                            SumaPoloziek = SumaPoloziek + 0

                        End Try

                    End If

                    ' Rounding to six places after each line keeps floating-point residue from
                    ' breaking the exact comparison with the document amount.
                    SumaPoloziek = Math.Round(SumaPoloziek, 6, MidpointRounding.AwayFromZero)

                Next

            End If

            '-------------------------------------------------------------------

            If SumaDokladu <> SumaPoloziek Then Return False

            SumaSumarum = SumaSumarum + SumaDokladu

        Next

        '-----------------------------------------------------------------------

        If Round(SumaSumarum, 2) <> Round(TotalZaDenPredaj(), 2) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Single invoice payment. It needs VAT group 5 enabled, checks and resets the printer, opens
    ''' the drawer and prints through PrintInvoice with the invoice-payment object's ID, which is
    ''' empty when no such object exists.
    ''' </summary>
    Public Function ParagonUhradaFa(pTextUhrady As String, pSuma As Double, pPoznamka As String) As Boolean

        Dim tmpData As Boolean
        Dim returnStr As String = String.Empty

        If OK = False Then Return False

        If JeMoznyPredajUhradaFa = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        If GetProperty("PrinterState", returnStr) = _NO_ERROR Then
            If returnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        CashDrawerOpen(1)

        tmpData = PrintInvoice(False, ParagonUhradaFa_ID, pTextUhrady, pSuma, pPoznamka)
        If Not tmpData Then TlaceneLogoVypnut()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        Return tmpData

    End Function

    ''' <summary>
    ''' A transaction counts as existing when the device reports it done or still started; an empty
    ''' ID or a failed query gives False.
    ''' </summary>
    Public Function ParagonExistuje(ByVal p_Id As String) As Boolean

        Dim tmpData As Boolean
        Dim returnStr As String = String.Empty

        tmpData = False

        If OK = False Then

            Return False

        End If

        If String.IsNullOrEmpty(p_Id) Then

            Return False

        End If

        If GetTransactionStatus(p_Id, returnStr) = True Then

            If returnStr = "FP_TS_DONE" Or returnStr = "FP_TS_STARTED" Then

                tmpData = True

            End If

        End If

        Return tmpData

    End Function

    Public Function LCDDatumCas() As Boolean

        Dim tmpData As Boolean

        If OK = False Then Return False

        If DisplayTextAt(0, 0, "") <> _NO_ERROR Then Return False

        tmpData = True

        Return tmpData
    End Function

    ''' <summary>
    ''' Starts an invoice-payment object the way ParagonVytvorit starts a receipt. It refuses a
    ''' second object, needs VAT group 5, checks printer and date, resets a printer that is not
    ''' idle, refreshes numbering and assigns a new transaction ID.
    ''' </summary>
    Public Function ParagonUhradaFaMultiVytvorit() As Boolean

        Dim returnStr As String = ""

        If OK = False Then Return False

        If Me.UhradaFaMulti IsNot Nothing Then
            MBx("Už existuje objekt úhrady faktúry (ParagonUhradaFaMultiVytvorit)!")
            Return False
        End If

        If JeMoznyPredajUhradaFa = False Then Return False

        If TestTlaciarnePredTlacou() = False Then Return False

        If TestDatumJeRozdiel() = False Then Return False

        If GetProperty("PrinterState", returnStr) = _NO_ERROR Then

            If returnStr = "1" Then
                ' OK
            Else
                ResetFiscalPrinter()
            End If

        End If

        NacitajBuduce_ParagonCislo_CisloDU()

        _UhradaFaMulti = New UhradaFaMulti(VratUnikatneID16(), Me) ' identifikácia transakcie

        Return True
    End Function

    ''' <summary>
    ''' The amount may be negative, which PrintInvoice prints as a refund item, but it may not be 0
    ''' or above 999 999.
    ''' </summary>
    Public Function ParagonUhradaFaMultiPolozkaPridat(ByVal Text As String, ByVal Cena As Double, ByVal Poznamka As String) As Boolean

        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If String.IsNullOrEmpty(Text.Trim) Then
            MBx("Chýba názov položky (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If Cena = 0 Then
            MBx("Cena nemôže byť nulová (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        If Cena > 999999 Then
            MBx("Cena nemôže byť väčšia ako 999 999 (ParagonUhradaFaMultiPolozkaPridat)!")
            Return False
        End If

        UhradaFaMulti.PolozkaPridat(Text, Convert.ToDecimal(Cena), Poznamka)

        Return True

    End Function

    ''' <summary>
    ''' Accepts exactly one item and prints it with the object's total and ID; p_Pata is printed as
    ''' the note after the item.
    ''' </summary>
    Public Function ParagonUhradaFaMultiUzatvorit(p_Hlavicka As String, p_Pata As String, p_Predavac As String) As Boolean

        If OK = False Then Return False

        If UhradaFaMulti Is Nothing Then
            MBx("Neexistuje objekt úhrady faktúry (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        If UhradaFaMulti.PolozkyPocet = 0 Then
            MBx("Úhrada faktúry neobsahuje žiadne položky (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        If UhradaFaMulti.PolozkyPocet > 1 Then
            MBx("Úhrada faktúry obsahuje viac ako jednu položku (ParagonUhradaFaMultiUzatvorit)!")
            Return False
        End If

        NacitajBuduce_ParagonCislo_CisloDU()
        CashDrawerOpen(1)
        Dim Result = PrintInvoice(True, UhradaFaMulti.ID, UhradaFaMulti.Obsah(0).Text, UhradaFaMulti.SumaCelkom, p_Pata)
        If Not Result Then TlaceneLogoVypnut()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)

        Return Result

    End Function

    Public Function ParagonUhradaFaMultiZahodit() As Boolean

        _UhradaFaMulti = Nothing

        Return True
    End Function

    Public Function ComPortAutodetect() As Integer

        Return 0

    End Function

    Public Function UzavierkaIntervalovaSubor(ByVal RokOd As Integer, ByVal MesiacOd As Integer, ByVal DenOd As Integer, ByVal RokDo As Integer, ByVal MesiacDo As Integer, ByVal DenDo As Integer, ByVal AjVytlacit As Boolean, ByRef Obsah As String, ByRef Subor As IO.FileInfo) As Boolean
        Obsah = String.Empty
        Subor = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Runs one state query on a BackgroundWorker and waits at most 2.5 seconds by polling
    ''' CancellationPending, which the worker sets through CancelAsync when it finishes. A timeout
    ''' returns False.
    ''' </summary>
    Public Function TestKomunikacie() As Boolean

        TestKomunikacieVysledok = False

        TestKomunikacieBGW = New System.ComponentModel.BackgroundWorker With {
            .WorkerSupportsCancellation = True,
            .WorkerReportsProgress = True
        }

        TestKomunikacieBGW.RunWorkerAsync()

        ' čakanie najviac 2,5 sec

        Dim tmpCasStart As Date = Now
        Dim tmpCasDuration As TimeSpan
        Dim canceled As Boolean

        Do
            canceled = TestKomunikacieBGW.CancellationPending
            tmpCasDuration = Now - tmpCasStart

        Loop Until canceled = True Or tmpCasDuration.TotalMilliseconds > 2500

        TestKomunikacieBGW.Dispose()
        TestKomunikacieBGW = Nothing

        Return TestKomunikacieVysledok
    End Function

    ''' <summary>
    ''' The result is stored in the shared field before CancelAsync, so the waiting loop finds it
    ''' set once it stops.
    ''' </summary>
    Private Sub TestBGW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles TestKomunikacieBGW.DoWork

        Dim tmpInt As Integer

        TestKomunikacieVysledok = (GetFiscalPrinterState(tmpInt) = _NO_ERROR)

        TestKomunikacieBGW.CancelAsync()

    End Sub

    Public Function VratParagonyPoslednehoObchodnehoDna(ByRef Paragony As List(Of BinaryJournalItem)) As Boolean

        Paragony = New List(Of BinaryJournalItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratNeodoslaneDoklady(ByRef pDoklady As List(Of NeodoslanyDokladItem)) As Boolean

        pDoklady = New List(Of NeodoslanyDokladItem)

        If OK = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Prints the unsent-data report through PrintUnsentDataMsgReport; only the command's success
    ''' is returned.
    ''' </summary>
    Public Function TlacNeodoslaneDoklady() As Boolean

        If OK = False Then Return False

        Return PrintUnsentDataMsgReport() = _NO_ERROR

    End Function

    Public Function OdosliPosledny(ByRef pCislo As String) As Boolean

        If OK = False Then Return False

        Return True

    End Function


    Public Function OdosliVsetky() As Boolean

        Return True

    End Function

    Public Function NastavitTlaciaren(ByVal pRychlost As Integer) As Boolean

        Return True

    End Function

    Public Function TlacitStatus() As Boolean

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratDnesneDoklady(ByRef pDoklady As List(Of DokladItem)) As Boolean

        pDoklady = New List(Of DokladItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function VratZaDatumDoklady(ByRef pDoklady As List(Of DokladItem), ByVal pDatum As Date) As Boolean

        If pDatum.Date = Now.Date Then

            Return VratDnesneDoklady(pDoklady)

        Else

            pDoklady = New List(Of DokladItem)

            If OK = False Then Return False

            Return True

        End If

    End Function

    Public Function VratDenneUzavierky(ByRef pUzavierky As List(Of DennaUzavierkaItem), ByVal pDatumOd As Date, ByVal pDatumDo As Date) As Boolean

        pUzavierky = New List(Of DennaUzavierkaItem)

        If OK = False Then Return False

        Return True

    End Function

    Public Function DuplikatParagonZobrazit(v1 As Integer, v2 As Integer, v3 As Integer, v4 As Integer) As String
        Return String.Empty
    End Function

    Public Function DuplikatParagonJournal(p_Rok As Integer, p_Mesiac As Integer, p_Den As Integer, p_Cislo As Integer) As Boolean
        Return True
    End Function

    Public Function UlozDokladyPoslednehoObchodnehoDnaDoCsv() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Prints a duplicate through printDuplicateReceipt and then warns if paper is running low.
    ''' </summary>
    Public Function DuplikatParagon(Rok As Integer, Mesiac As Integer, Den As Integer, Cislo As Integer) As Boolean
        If Me.OK = False Then Return False

        Dim returnOk As Boolean = PrintDuplicateReceipt()
        If TestPapierSkoroChyba() Then MBv(ChybaSkoroPapier)
        Return returnOk
    End Function

    Public Function HlaseniePolohy(pTyp As Integer, pAdresaUlica As String, pAdresaSupisne As String, pAdresaOrientacne As String, pAdresaMesto As String, pAdresaPSC As String, pGpsLatitude As Single, pGpsLongitude As Single, pEc As String) As Boolean
        Return True
    End Function

    Public Function PoslednaPoloha(ByRef pTyp As Integer, ByRef pAdresaUlica As String, ByRef pAdresaSupisne As String, ByRef pAdresaOrientacne As String, ByRef pAdresaMesto As String, ByRef pAdresaPSC As String, ByRef pGpsLatitude As Single, ByRef pGpsLongitude As Single, ByRef pEc As String) As Boolean
        pTyp = 0
        pAdresaUlica = String.Empty
        pAdresaSupisne = String.Empty
        pAdresaOrientacne = String.Empty
        pAdresaMesto = String.Empty
        pAdresaPSC = String.Empty
        pGpsLatitude = 0
        pGpsLongitude = 0
        pEc = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' Turns the location type into a label and one line of text: 1 joins the address parts with
    ''' spaces, 2 gives GPS coordinates in invariant format, 3 gives the vehicle registration. Other
    ''' types keep the default label and empty text.
    ''' </summary>
    Public Function PoslednaPolohaString(ByRef pTyp As String, ByRef pText As String) As Boolean
        Dim returnOK As Boolean
        Dim pTypInt As Integer
        Dim pAdresaUlica As String = String.Empty
        Dim pAdresaSupisne As String = String.Empty
        Dim pAdresaOrientacne As String = String.Empty
        Dim pAdresaMesto As String = String.Empty
        Dim pAdresaPSC As String = String.Empty
        Dim pEc As String = String.Empty
        Dim pGpsLatitude As Single
        Dim pGpsLongitude As Single

        pTyp = "Neznámy typ"
        pText = String.Empty

        returnOK = PoslednaPoloha(pTypInt, pAdresaUlica, pAdresaSupisne, pAdresaOrientacne, pAdresaMesto, pAdresaPSC, pGpsLatitude, pGpsLongitude, pEc)

        If returnOK Then
            Select Case pTypInt
                Case 1 'poloha adresa
                    pTyp = "Adresa"
                    pText = $"{pAdresaUlica} {pAdresaSupisne} {pAdresaOrientacne} {pAdresaMesto} {pAdresaPSC}"
                Case 2 'poloha gps
                    pTyp = "GPS"
                    pText = $"Latitude: {pGpsLatitude.ToString(Globalization.CultureInfo.InvariantCulture)}, Longitude: {pGpsLongitude.ToString(Globalization.CultureInfo.InvariantCulture)}"
                Case 3 'poloha ec
                    pTyp = "EČ vozidla"
                    pText = pEc
            End Select
        End If

        Return returnOK
    End Function

    ''' <summary>
    ''' Checks inspection requests of types 1 and 2, warns about each active one and acknowledges it
    ''' right afterwards.
    ''' </summary>
    Private Sub ServisnyZasahKontrola()
        Dim blnAktivnaZalozna As Boolean
        If GetInspectionRequest(1, blnAktivnaZalozna) = _NO_ERROR Then
            If blnAktivnaZalozna Then
                MBv("Fiškálna tlačiareň si vyžaduje kontrolu záložnej batérie!", "Prosím volajte servisnú organizáciu.")
                AffirmInspectionRequest(1)
            End If
        End If

        Dim blnAktivnaPlanovana As Boolean
        If GetInspectionRequest(2, blnAktivnaPlanovana) = _NO_ERROR Then
            If blnAktivnaPlanovana Then
                MBv("Fiškálna tlačiareň si vyžaduje plánovanú kontrolu!", "Prosím volajte servisnú organizáciu.")
                AffirmInspectionRequest(2)
            End If
        End If
    End Sub

#End Region

#Region " Služobné / Špeciálne situácie "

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

#Region " Nastavenie FM "

    ''' <summary>
    ''' Writes AutomaticDrawerOpening as 1 or 0. Inicializacia turns it off, and the closing methods
    ''' open drawer 1 themselves.
    ''' </summary>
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
    ''' Makes payment entries 1 to 5 carry these names and types; Payment uses the same entry
    ''' numbers.
    ''' </summary>
    Private Sub PaymentsRegistration()
        PaymentKontrola(1, "Hotovosť", 3)
        PaymentKontrola(2, "Platobná karta", 4)
        PaymentKontrola(3, "Gastro lístok", 5)
        PaymentKontrola(4, "Poukážka", 5)
        PaymentKontrola(5, "Kupón", 5)
    End Sub

    ''' <summary>
    ''' Rewrites an entry only when its name or type differs; if the entry cannot be read, nothing
    ''' is written.
    ''' </summary>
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

#Region " Servisné funkcie "

    ''' <summary>
    ''' Formats as ddMMyyyyHHmmss with two-digit parts and an unpadded year, so day 5 of month 3
    ''' makes the string start with 0503.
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

#Region " Reporty "
    ' eKasa: Print_Report


    Private Function PrintReport(ByVal pReportType As Integer, ByVal pPrintoutType As Integer, ByVal pStartPoint As String, ByVal pEndPoint As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        ' Report type, printout type and the two time points go out as four tab fields.
        CommandNum = SendCommand("printReport", pReportType & CONST_Command_HT & pPrintoutType & CONST_Command_HT & pStartPoint & CONST_Command_HT & pEndPoint, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Interval report of type 2 from ddMMyyyy0000 on the first day to ddMMyyyy2359 on the last,
    ''' with printout 1 for detailed and 2 for summary. A note is printed as a non-fiscal document
    ''' only after the report succeeds, and a failed note also fails the result.
    ''' </summary>
    Private Function PrintReport(ByVal pDatumCasOd As Date, ByVal pDatumCasDo As Date, ByVal pPodrobna As Boolean, ByVal pPoznamka As String) As Boolean
        Dim p_Result As Boolean = True
        Dim returnPoznamkaOK As Boolean = True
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
            returnPoznamkaOK = PrintNonFiscalReceipt(pPoznamka)
        End If

        Return (p_Result And returnPoznamkaOK)
    End Function

    ''' <summary>
    ''' Reads property 2 and parses its second field; StavFM returns this value.
    ''' </summary>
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

#Region " Bloček "

    ''' <summary>
    ''' Invoice payment as one fiscal document: one item with VAT group 5 and quantity 1, where the
    ''' sign picks a sale (1) or a refund (3) of the absolute amount. Note lines and payments follow
    ''' as in PrintFiscalReceipt. Example: -20 prints a refund item of 20, while the payment total
    ''' stays -20.
    ''' </summary>
    Private Function PrintInvoice(p_Multi As Boolean, p_Id As String, p_TextUhrady As String, p_Suma As Double, p_Poznamka As String) As Boolean
        Dim iResult As Integer

        Dim Mnozstvo As Decimal = 1 '100% základ
        Dim VAT_Group As Integer = 5

        ' The payment-sum check applies only to the multi object with tendered payments.
        If p_Multi AndAlso UhradaFaMulti.Platidla.Pouzite Then
            ' suhlas suctu
            If UhradaFaMulti.Platidla.JeSucetOK = False Then
                MBx("PrintInvoice: súčet platidiel nie je dostatočný!")
                Return False
            End If
        End If

        TlaceneLogoZapnut()

        iResult = BeginFiscal(p_Id, eDokladTyp.UhradaFa)

        If iResult <> _NO_ERROR Then
            ZobrazLastError("BeginFiscal", iResult)
            Return False
        End If

        Dim TypPolozky As Integer

        If p_Suma >= 0 Then
            TypPolozky = 1
        Else
            TypPolozky = 3
        End If

        Dim tmpSuma As Decimal = Math.Abs(p_Suma)
        iResult = SaleItem(TypPolozky, p_TextUhrady, tmpSuma, Mnozstvo, VAT_Group, tmpSuma, String.Empty, String.Empty)
        If iResult <> _NO_ERROR Then
            ZobrazLastError("SaleItem-FA", iResult)
            Return False
        End If

        If PridajTextoveRiadky(p_Poznamka) = False Then Return False

        If JeZaokruhlovanieNaPatCentov Then
            If p_Multi AndAlso UhradaFaMulti.Platidla.Pouzite Then
                ' skontrolovaný súčet z platidiel
                For Each plat In UhradaFaMulti.Platidla.Zoznam
                    iResult = Payment(UhradaFaMulti.SumaCelkom, plat.CiastkaNaPatCentov, plat.Typ, "", "")
                    If iResult <> _NO_ERROR Then
                        ZobrazLastError("Payment cyklus", iResult)
                        Return False
                    End If
                Next
            Else
                iResult = Payment(p_Suma, RoundNaPatCentov(p_Suma), 1, "", "")
                If iResult <> _NO_ERROR Then
                    ZobrazLastError("Payment", iResult)
                    Return False
                End If
            End If
        Else
            iResult = Payment(p_Suma, p_Suma, 1, "", "")
            If iResult <> _NO_ERROR Then
                ZobrazLastError("Payment", iResult)
                Return False
            End If
        End If

        iResult = EndFiscalReceipt()
        If iResult <> _NO_ERROR Then
            ZobrazLastError("EndFiscalReceipt", iResult)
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
        Dim iResult As Integer

        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        ' The logo is switched on before BeginFiscal, and any early return below leaves it on,
        ' since only the successful path switches it off.
        TlaceneLogoZapnut()

        ' Deposits and withdrawals map to receipt types 3 and 4 in BeginFiscal.
        If Not pVyber Then
            iResult = BeginFiscal(pTransactionId, eDokladTyp.Vklad)
        Else
            iResult = BeginFiscal(pTransactionId, eDokladTyp.Vyber)
        End If

        If iResult <> _NO_ERROR Then
            ZobrazLastError("BeginFiscal-Cash", iResult)
            Return iResult
        End If

        CommandNum = SendCommand("printRecCash", FormatDecimalToString(pSuma) & CONST_Command_HT & "1", ReturnStr)
        If CommandNum <> _NO_ERROR Then
            ZobrazLastError("printRecCash", CommandNum)
            Return CommandNum
        End If

        If PridajTextoveRiadky(pPopis) = False Then Return _ERROR

        iResult = EndFiscalReceipt()
        If iResult <> _NO_ERROR Then
            ZobrazLastError("EndFiscalReceipt", iResult)
            Return iResult
        End If

        TlaceneLogoVypnut()

        Return _NO_ERROR

    End Function
#End Region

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

        ' Fields are assigned in order, so a response cut short keeps the fields read before the
        ' failure even though _ERROR is returned; VratPosledne_ParagonCislo uses the number
        ' regardless of the code.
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

    ''' <summary>
    ''' Requests the unsent-data report for the range from midnight seven days ago until now, both
    ''' in ddMMyyyyHHmm. A failure resets the printer before the code is returned.
    ''' </summary>
    Private Function PrintUnsentDataMsgReport() As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer
        CommandNum = SendCommand("printUnsentDataMsgReport", "1" & CONST_Command_HT & "1" & CONST_Command_HT & Now.Date.AddDays(-7).ToString("ddMMyyyyHHmm") & CONST_Command_HT & Now.ToString("ddMMyyyyHHmm"), ReturnStr)
        '                                                     byDevLinkAddress   byTimeRange    od   -->    do
        If CommandNum <> _NO_ERROR Then
            ResetFiscalPrinter()
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Returns only whether the command succeeded; the response text is not examined.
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
