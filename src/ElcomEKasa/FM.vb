Namespace ElcomEKasa
''' <summary>
''' Objekt hlavnej triedy modulu (FM) pre komunikáciu s fiškálnou tlačiarňou Elcom EFox eKasa.
''' </summary>
Partial Public Class FM

#Region " Konštanty návratových hodnôt "
    ''' <summary>
    ''' Zero from any device call means success. Any other value is a device or library error code
    ''' and is passed up unchanged.
    ''' </summary>
    Private Const _NO_ERROR As Integer = 0
    ''' <summary>
    ''' Local failure code, returned when a response cannot be interpreted or an argument has no
    ''' mapping.
    ''' </summary>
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
    ''' Aliases sent with the getData command. FP_GT_INVOICE and FP_GT_INVOICE_REFUND are passed to
    ''' getTotalizer instead. Every value is sent exactly as written here.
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

#Region " Enumerácie "
    ''' <summary>
    ''' BeginFiscal maps these document kinds to device receipt types: Blocek 1, Vklad 3, Vyber 4,
    ''' UhradaFa 5. Nedefinovany has no mapping and makes BeginFiscal return _ERROR.
    ''' </summary>
    Private Enum eDokladTyp
        Nedefinovany
        Blocek
        Vklad
        Vyber
        UhradaFa
    End Enum

    ''' <summary>
    ''' The constructor picks this from the given port, speed and LAN address. Only LAN enables the
    ''' reconnect-and-retry in SendCommand.
    ''' </summary>
    Private Enum eTypKomunikacie
        Nedefinovane
        USB
        LAN
        COM
    End Enum

    ''' <summary>
    ''' The third field of getLastRegisteredReceiptInfo is cast straight to this enum, so values 0
    ''' to 7 must keep the device numbering.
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

    ''' <summary>Objekt, ktorý šetrí zdrojmi operačného systému.</summary>
    Private ReadOnly Uspora As New UspornyRezim

    ''' <summary>
    ''' Set by TreningovyRezim. While it is True, ParagonUlozitTextovuKopiu is False and no text
    ''' copy of a receipt is saved to disk.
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

    Public ReadOnly Property DPH_A As Decimal

    Public ReadOnly Property DPH_B As Decimal

    Public ReadOnly Property DPH_C As Decimal

    Public ReadOnly Property ComPort As String

    Public ReadOnly Property ComPortRychlost As Integer

    Public ReadOnly Property LanAdresa As String

    Public ReadOnly Property RDP As Boolean

    Public ReadOnly Property LCDComPort As String

    ''' <summary>
    ''' Characters per printed line, read from FontALineLength, or 40 if unreadable. Every printed
    ''' text line is cut to this length, never wrapped.
    ''' </summary>
    Public ReadOnly Property SirkaTlace As Integer

    ''' <summary>
    ''' Item limit read from NumDataMsgItems, or 256 if unreadable. ParagonUzatvorit refuses
    ''' receipts with more items than this.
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
    ''' Read from eKasaDKP and passed through IbaCisla. It holds "--- DEMO ---" when the read fails.
    ''' </summary>
    Public ReadOnly Property DKP As String

    Public ReadOnly Property DIC As String

    Public ReadOnly Property IcDPH As String

    Public ReadOnly Property ICO As String

    Public ReadOnly Property Heslo As String

    ''' <summary>
    ''' True only when VAT group 4 is a container group with rate 0. Returnable packaging items are
    ''' refused otherwise.
    ''' </summary>
    Public ReadOnly Property JeMoznyPredajVratneObaly As Boolean

    ''' <summary>
    ''' True only when VAT group 5 is a simplified-invoice group with rate 0. Invoice payments are
    ''' refused otherwise.
    ''' </summary>
    Public ReadOnly Property JeMoznyPredajUhradaFa As Boolean

    ''' <summary>
    ''' Inicializacia sets this True just before NacitajDPH. NacitajDPH can only clear it, when
    ''' group 1, 2 or 3 has an unexpected type.
    ''' </summary>
    Public ReadOnly Property JeMoznyPredaj As Boolean

    ''' <summary>
    ''' Next receipt number within the current month: the last registered number plus one. After
    ''' printing it is replaced by the real number, but only when that number is positive.
    ''' </summary>
    Public ReadOnly Property Paragon_Cislo As Integer

    ''' <summary>
    ''' Daily closing number. It comes from DU.txt when that file holds a positive number, otherwise
    ''' from the month and day written as MMdd.
    ''' </summary>
    Public ReadOnly Property Paragon_CisloDU As Integer

    Public ReadOnly Property Paragon_VytlacenyOK As Boolean

    ''' <summary>
    ''' When True, the header bitmap is switched on before each fiscal document and switched off
    ''' after it.
    ''' </summary>
    Public ReadOnly Property GrafickeLogo As Boolean

    Private _paragon_Design As Integer = 3

    ''' <summary>
    ''' Only values 1 to 4 are accepted; anything else is ignored silently. 3 is the default, and
    ''' ParagonUzatvorit sends FormatProfile only for other values.
    ''' </summary>
    Public Property Paragon_Design As Integer
        Get
            Return _paragon_Design
        End Get
        Set(value As Integer)
            If value > 0 And value < 5 Then
                _paragon_Design = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty when no invoice payment object exists. ParagonUhradaFa then starts its document with
    ''' this empty transaction ID.
    ''' </summary>
    Public ReadOnly Property ParagonUhradaFa_ID As String
        Get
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
    ''' The Connect functions return a connection handle, and 0 means the connection failed. All
    ''' string arguments in these imports are marshalled as ANSI LPStr.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectUSB")>
    Private Shared Function _EFox_ConnectUSB(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPort As String) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectTCP")>
    Private Shared Function _EFox_ConnectTCP(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pAddresa As String) _
       As Integer
    End Function

    ''' <summary>
    ''' Spojenie always passes 2 as pDevLinkAdr.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="ConnectRS232")>
    Private Shared Function _EFox_ConnectRS232(
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pPort As String, ByVal pCommSpeed As Integer, ByVal pDevLinkAdr As Byte) _
       As Integer
    End Function

    ''' <summary>
    ''' Returns 0 on success. The response text is then fetched separately with
    ''' GetLastCommandResponse on the same handle.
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
    ''' Copies the last response into the StringBuilder. pBufferLen must not exceed its capacity. A
    ''' negative result is an error.
    ''' </summary>
    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="GetLastCommandResponse")>
    Private Shared Function _EFox_GetLastCommandResponse(
       ByVal pHandle As Integer,
       <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)>
          ByVal pCommandResponse As System.Text.StringBuilder, ByVal pBufferLen As Integer) _
       As Integer
    End Function

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="Disconnect")>
    Private Shared Function _EFox_Disconnect(ByVal pHandle As Integer) As Integer
    End Function


    ''' <summary>
    ''' pTypDokladu is the value chosen in BeginFiscal, and pAkoSpracovat is always passed as 1
    ''' here. pTransactionID is the ID later queried with getTransactionStatus.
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
    ''' pSeparation is marshalled as a single byte, unlike EndNonFiscal, which passes a four-byte
    ''' Win32 BOOL.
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
    ''' Both amounts are integers with three implied decimals, produced by FormatDecimalToInt.
    ''' pPaymentId refers to the payment entries written by PaymentsRegistration.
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
    ''' Price, quantity and unit price are integers with three implied decimals. SaleItem passes
    ''' f_szSpecialRegulation as 0 for VAT id 3 and -1 for all others.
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
    ''' f_nValue has three implied decimals, as in SaleItemNum.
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

    <Runtime.InteropServices.DllImport("eKasaEFoxComm.dll", EntryPoint:="BeginNonFiscal")>
    Private Shared Function _EFox_BeginNonFiscal(ByVal pHandle As Integer) As Integer
    End Function

    ''' <summary>
    ''' f_szSeparation is marshalled as a four-byte Win32 BOOL.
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
    ''' Compares the local computer date with constDatumPlatnostiZaokruhlovaniaNaPatCentov. From
    ''' that day on, cash payment amounts pass through five-cent rounding.
    ''' </summary>
    Public Shared ReadOnly Property JeZaokruhlovanieNaPatCentov As Boolean
        Get
            Return (Now.Date >= constDatumPlatnostiZaokruhlovaniaNaPatCentov)
        End Get
    End Property
#End Region

#Region " Základné metódy "
    ''' <summary>
    ''' Sends one text command and fetches its response. Over LAN, error -625 triggers one reconnect
    ''' through Spojenie and a single retry. A failed reconnect shows Spojenie's error box and
    ''' returns -625.
    ''' </summary>
    Private Function SendCommand(ByVal pCommandName As String, ByVal pCommandParams As String, ByRef pReturnedData As String) As Integer
        pReturnedData = String.Empty
        Dim CommandNum As Integer
        ' The capacity of 2048 is passed to the library as the maximum response length.
        Dim CommandStr As New System.Text.StringBuilder(2048)

        CommandNum = _EFox_SendCommand(Handle, pCommandName, pCommandParams)
        If CommandNum = -625 AndAlso TypSpojenia = eTypKomunikacie.LAN Then
            If Spojenie() Then
                CommandNum = _EFox_SendCommand(Handle, pCommandName, pCommandParams)
            End If
        End If
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        ' Only negative values count as errors here; zero and positive results are success.
        CommandNum = _EFox_GetLastCommandResponse(Handle, CommandStr, CommandStr.Capacity)
        If CommandNum < 0 Then
            Return CommandNum
        Else
            pReturnedData = CommandStr.ToString
            Return _NO_ERROR
        End If
    End Function

    ''' <summary>
    ''' Reads property 1. Response fields are separated by horizontal tabs, and the value is in the
    ''' second field. A non-numeric value makes Integer.Parse throw.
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
    ''' Returns True unless the property is read successfully and equals "0". A failed read is
    ''' therefore treated as an open day.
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
    ''' Maps a property name to the device property number. An unknown name sends "0". Only the
    ''' second tab field is returned, and pHodnota is left unchanged on failure.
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
    ''' Uses the same name-to-number table as GetProperty, but without the entries from 75 on; those
    ''' names map to "0". The response content is ignored.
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
    ''' Unknown date types fall back to 4, the current date. On failure pDatum is Nothing, and
    ''' callers check for that before comparing.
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
        Dim NewGetDateTime As Date
        Dim P_Date As String = String.Empty
        Dim CommandNum As Integer

        ' Overwritten below; this value remains only when the command fails.
        pNavrat = Now

        CommandNum = SendCommand("getDate", pDateType.ToString, P_Date)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        ' Only the first 12 characters are used, as ddMMyyyyHHmm, so seconds are dropped. If
        ' parsing fails, the result stays Date's default value, which callers treat as Nothing.
        Date.TryParseExact(
            P_Date.Split(CONST_Command_HT)(1).Substring(0, 12),
            "ddMMyyyyHHmm",
            System.Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.None,
            NewGetDateTime)
        pNavrat = NewGetDateTime

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' LCDText and LCDTextVymazat pass row 0 to clear the whole display.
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

    Private Function DisplayTextAt(ByVal pRiadok As Integer, ByVal pStlpec As Integer, ByVal pText As String) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("displayTextAt", pRiadok.ToString & CONST_Command_HT & pStlpec.ToString & CONST_Command_HT & pText, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Drawer 1 is opened before every receipt, cash movement and invoice payment printed by this
    ''' class.
    ''' </summary>
    Private Function CashDraverOpen(ByVal pZasuvkaCislo As Integer) As Integer
        Dim ReturnStr As String = String.Empty
        Dim CommandNum As Integer

        CommandNum = SendCommand("openDrawer", pZasuvkaCislo.ToString, ReturnStr)
        If CommandNum <> _NO_ERROR Then
            Return CommandNum
        End If

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Any value other than "0" or "1" returns _ERROR, with pJeOtvorene left False.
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

    ''' <summary>
    ''' Same rule for property 13: only "0" and "1" are valid, anything else returns _ERROR with the
    ''' flag False.
    ''' </summary>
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
    ''' Blocks printing and tells the user when the cover is open or the paper is out. A failed
    ''' status read also returns False, but without a message.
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
    ''' After a successful reset, the font attribute from SetTotalBold is sent again. Its result
    ''' does not affect the return value. EndFiscalReceipt compares this result with 226.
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
    ''' Returns False only when the printer's calendar day differs from the computer's, and then
    ''' further operations are refused. A failed read returns True. A gap of an hour or more on the
    ''' same day only warns, e.g. 09:00 against 10:05. A 20-minute gap across midnight, e.g. 23:50
    ''' against 00:10, still blocks because the days differ.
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
    ''' True means a problem was found. No open day or any failed read yields False. JePotrebnaDU
    ''' flags a current date after the business-day start date; JePosunutyDatum flags one before it.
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
    ''' Response fields are: 0 update flag, 1 printer firmware version, 2 CHDÚ version, 3 forced
    ''' flag. A missing field counts as no update. Declining sends deferFirmwareUpdateRequest with
    ''' parameter 2.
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
    ''' Returns 0 when the info cannot be read, because the out parameters are reset before the
    ''' command is sent.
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
    ''' If the last receipt cannot be read, numbering starts again from 1.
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
    ''' Numbers restart every calendar month. A last receipt from an earlier month, or one with no
    ''' date, gives 1. Example: last number 57 in the same month gives 58.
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
    ''' The default is month and day as MMdd, e.g. the fifth of March gives "0305" and thus 305. A
    ''' positive number read from DU.txt in CestaHDD takes precedence.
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
    ''' Overwrites DU.txt with Paragon_CisloDU + 1. VratBuduce_CisloDU reads this value back as the
    ''' next closing number.
    ''' </summary>
    Private Sub ZapisBuduce_CisloDU()
        Dim tmpNovaData As Integer = Paragon_CisloDU + 1
        Dim tmpHelper As New IO.FileInfo(IO.Path.Combine(CestaHDD, "DU.txt"))

        StrToFile(tmpNovaData.ToString, tmpHelper.FullName, False)
    End Sub

#End Region

#Region " Návratové hodnoty "

    ''' <summary>
    ''' For getData the value is in the first tab field, unlike getProperty, which uses the second.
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
    ''' Sends "1", "0" and the alias, in that order. The total is taken from the first tab field.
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
    ''' pAktivna becomes True only when the response has exactly six tab fields and the sixth is
    ''' "1". Any other shape leaves it False while still returning success.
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
    ''' Builds a transaction ID of up to 16 characters: at most 6 from each of two sources after
    ''' IbaPismena, plus 4 random letters. Each source is repeated three times so Left has more
    ''' input to take six characters from.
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
    ''' Rnd returns at least 0 and less than 1, so CInt(Rnd * 25) is 0 to 25, giving a character
    ''' code from 65 (A) to 90 (Z). Randomize reseeds from the system timer on every call.
    ''' </summary>
    Private Function VratNahodnePismeno() As String
        Randomize()
        Return Chr(CInt(Rnd() * 25) + 65)
    End Function

    ''' <summary>
    ''' Scales and truncates rather than rounds: 12.3456 with 3 decimals gives 12345. With 3
    ''' decimals, any value from 2 147 483.648 upward exceeds Integer and makes CInt throw
    ''' OverflowException.
    ''' </summary>
    Private Function FormatDecimalToInt(ByVal pCislo As Decimal, pPocetDesatin As Integer) As Integer
        Return CInt(Math.Truncate(pCislo * CDec(10 ^ pPocetDesatin)))
    End Function

    ''' <summary>
    ''' Always four decimals with a dot, whatever the Windows locale: 5 gives "5.0000".
    ''' </summary>
    Private Function FormatDecimalToString(ByVal p_imputNumber As Decimal) As String
        Return p_imputNumber.ToString("0.0000", System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Paragony "
    ''' <summary>
    ''' VAT id 3 gets special regulation flag 0, all others -1. Price, quantity and unit price are
    ''' truncated to three decimals, e.g. 1.2345 is sent as 1234.
    ''' </summary>
    Private Function SaleItem(ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As Decimal, ByVal p_quantity As Decimal, ByVal p_vatId As Integer, ByVal p_unitPrice As Decimal, ByVal p_unitName As String, ByVal p_Referencia As String) As Integer
        Dim returnErrorNumber As Integer
        Dim paragraphNumber As Integer
        Dim p_flagSpecialRegulation As Integer = -1

        If p_vatId = 3 Then p_flagSpecialRegulation = 0

        paragraphNumber = _EFox_SaleItemNum(Handle, p_type, p_itemName, FormatDecimalToInt(p_price, 3), FormatDecimalToInt(p_quantity, 3), p_vatId, p_flagSpecialRegulation, FormatDecimalToInt(p_unitPrice, 3), p_unitName, p_Referencia, String.Empty, String.Empty)
        If paragraphNumber <> 0 Then
            returnErrorNumber = paragraphNumber
            Return returnErrorNumber
        End If

        returnErrorNumber = _NO_ERROR
        Return returnErrorNumber
    End Function

    ''' <summary>
    ''' Same VAT flag rule and three-decimal truncation as SaleItem. Callers pass type 1 for
    ''' discounts and negative items, and 2 for surcharges.
    ''' </summary>
    Private Function ItemAdjust(ByVal p_type As Integer, ByVal p_description As String, ByVal p_value As Decimal, ByVal p_vatId As Integer) As Integer
        Dim returnErrorNumber As Integer
        Dim paragraphNumber As Integer
        Dim p_flagSpecialRegulation As Integer = -1

        If p_vatId = 3 Then p_flagSpecialRegulation = 0

        paragraphNumber = _EFox_ItemAdjustNum(Handle, p_type, p_description, FormatDecimalToInt(p_value, 3), p_vatId, p_flagSpecialRegulation, String.Empty, String.Empty)

        If paragraphNumber <> 0 Then
            returnErrorNumber = paragraphNumber
            Return returnErrorNumber
        End If

        returnErrorNumber = _NO_ERROR
        Return returnErrorNumber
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
    ''' Both amounts are sent with three implied decimals. p_paymentTyp is a payment entry number;
    ''' entry 1 is registered as cash by PaymentsRegistration.
    ''' </summary>
    Private Function Payment(ByVal p_totalValue As Decimal, ByVal p_paymentValue As Decimal, ByVal p_paymentTyp As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
        Dim returnErrorNumber As Integer
        Dim paragraphNumber As Integer

        paragraphNumber = _EFox_PaymentIdNum(Handle, FormatDecimalToInt(p_totalValue, 3), FormatDecimalToInt(p_paymentValue, 3), p_paymentTyp, p_preLine, p_posLine)
        If paragraphNumber <> 0 Then
            returnErrorNumber = paragraphNumber
            Return returnErrorNumber
        End If
        returnErrorNumber = _NO_ERROR
        Return returnErrorNumber
    End Function

    ''' <summary>
    ''' Prints each CR-separated line as receipt message type 2. LF characters are removed, lines
    ''' are cut to SirkaTlace, and blank lines are skipped. Empty or null text prints nothing and
    ''' counts as success.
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
            If PrintRecMessage(2, tmpRiadok) <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Shows nothing unless both ErrorExtension and ErrorString can be read. The code from the
    ''' failed call is shown next to the extension code.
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
    ''' Sends the receipt in a fixed order: header lines, message type 4, items with their notes,
    ''' payments, seller and footer lines, then EndFiscalReceipt. Any failing step returns False at
    ''' once, with pSkutocneCislo left at 0.
    ''' </summary>
    Private Function PrintFiscalReceipt(p_IdFa As String, ByVal p_Hlavicka As String, ByVal p_Pata As String, ByVal p_Predavac As String, ByRef pSkutocneCislo As Integer) As Boolean
        Dim typSadzbyDPH As Integer

        Dim blnReturnOK As Boolean = True
        Dim iRetSAL As Integer = _NO_ERROR 'return value
        pSkutocneCislo = 0

        ' When tenders were entered, their sum must pass JeSucetOK before anything is sent to the
        ' printer.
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

        ' A type-4 message with empty text separates the header lines from the items.
        iRetSAL = PrintRecMessage(4, String.Empty)
        If iRetSAL <> _NO_ERROR Then
            Return False
        End If

        ' vlastny výpis položiek

        For Each item As Paragon.Polozka In Paragon.Obsah
            ' orezanie nazvu
            Dim tmpNazov As String = IbaPovoleneZnaky(item.Nazov)
            ' Names longer than the print width are cut, never wrapped.
            If tmpNazov.Length > SirkaTlace Then tmpNazov = Left(tmpNazov, SirkaTlace)

            Dim tmptotalValue As Decimal = item.Cena
            Dim tmpquantity As Decimal = item.Mnozstvo

            ' cena za položku
            Dim tmpJednotkovaCenaString As String = Num2Str(item.JednotkovaCena, 2, 4)
            Dim tmpunitPrice As Decimal = item.JednotkovaCena

            ' nazov mnozstva
            Dim tmpNazovMnozstva As String = IbaPovoleneZnaky(item.NazovMnozstva)
            ' A unit name starting with a digit is dropped when the formatted unit price contains
            ' a dot. Otherwise at most three characters of the unit name are kept.
            If tmpNazovMnozstva.Length > 0 AndAlso (Char.IsDigit(Convert.ToChar(Left(tmpNazovMnozstva, 1))) And tmpJednotkovaCenaString.Contains(".")) Then
                tmpNazovMnozstva = ""
            End If
            tmpNazovMnozstva = Left(tmpNazovMnozstva, 3)

            ' Group A or B with a zero rate is sent as group 3, the non-taxable group. This also
            ' happens after NacitajDPH zeroes all rates because VatSummaryPrinting is off.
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

            Dim VratenieReferenciaID As String = IbaCisla(item.ReferenciaVratenie)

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
                ' Returnable packaging always uses item type 3 and VAT id 4, with an empty
                ' reference.
                Case ePolozkaTyp.VratnyObal
                    ' cena, MJ, DPH = 4, Nazov
                    iRetSAL = SaleItem(3, tmpNazov, tmptotalValue, tmpquantity, 4, tmpunitPrice, tmpNazovMnozstva, "")
                    If iRetSAL <> _NO_ERROR Then
                        ZobrazLastError("SaleItem-VratnyObal", iRetSAL)
                        Return False
                    End If
                ' The reference is Paragon_Cislo followed directly by Paragon_CisloDU, e.g. 12 and
                ' 307 give "12307".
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

            If Not PridajTextoveRiadky(item.Poznamka) Then Return False

        Next

        ' With five-cent rounding, each entered tender is sent with its rounded amount. Without
        ' tenders, one payment on entry 1 is sent for the rounded total. Before rounding applies,
        ' the exact total is paid on entry 1.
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

        ' EndFiscalReceipt retries internally. The real receipt number is read back only after it
        ' succeeds.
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
        ' The function name itself holds the device receipt type until the device call.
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
        ' An unmapped type leaves the value at 0 and returns _ERROR before any device call.
        If BeginFiscal = 0 Then Return _ERROR

        ' Only codes 601 to 605, recognised by BeginFiscalSpracujChybu, are retried, each time
        ' after a reset. With the counter check, this allows at most four retries after the first
        ' call. Any other code, including 231 and 236, ends the loop after its message.
        Dim iRetBF = _EFox_BeginReceipt(Handle, BeginFiscal, 1, pTransactionId)

        ' ak bude eKasa nedostupná, skúšame to znova
        Dim pokracovat As Boolean = True
        Dim pokusy As Integer
        While iRetBF <> _NO_ERROR AndAlso pokracovat

            pokracovat = False

            pokusy += 1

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

        If iRetBF <> 0 Then Return iRetBF

        Return _NO_ERROR
    End Function

    ''' <summary>
    ''' Shows a warning and returns True only for codes 601 to 605. Any other code returns False
    ''' silently, which stops the retries in BeginFiscal.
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
    ''' Tries up to 10 times, resetting the printer after each failure and pausing 250 ms when the
    ''' reset returns 226. If every attempt fails, the last error code is returned.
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

        If iRetEF <> 0 Then Return iRetEF
        Return _NO_ERROR
    End Function

    Private Function EndFiscalReceiptOld(ByVal pSeparation As Boolean) As Integer
        Dim pokusy As Integer = 0
        Dim iRetEF As Integer = _NO_ERROR

        Do
            pokusy += 1
            iRetEF = _EFox_EndFiscalReceipt(Handle, pSeparation)
        Loop Until iRetEF = _NO_ERROR Or pokusy >= 3

        If iRetEF <> 0 Then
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

    Private Sub TlaceneLogoVypnut()
        If GrafickeLogo Then SetProperty("HeaderBitmap", "0")
    End Sub

    ''' <summary>
    ''' A failed status read returns False, so it never blocks; the paper checks below follow the
    ''' same rule.
    ''' </summary>
    Private Function TestOtvorenyKryt() As Boolean
        Dim GetChoverOpen As Boolean

        If GetCoverOpen(GetChoverOpen) = _NO_ERROR Then
            If GetChoverOpen = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function TestPapierChyba() As Boolean
        Dim antiRecEmpty As Boolean

        If GetRecEmpty(antiRecEmpty) = _NO_ERROR Then
            If antiRecEmpty = True Then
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

    ''' <summary>
    ''' Same rule for property 14: only "0" and "1" are valid, anything else returns _ERROR with the
    ''' flag False.
    ''' </summary>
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
    ''' The status number is in the second tab field, and a non-numeric value makes Integer.Parse
    ''' throw. pTransactionStatus is left unchanged on failure.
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
    ''' Returns False only when the status cannot be read. Numbers outside 1 to 6 are reported as
    ''' FP_TS_UNKNOWN.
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

        If GetTransactionStatus(p_Id, StatusInt) <> 0 Then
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
    ''' Only "X" and "Z" are accepted. Anything else returns _ERROR without contacting the printer.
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
    ''' An X report counts as done when the command succeeds. A Z report counts as done only if the
    ''' day is no longer open afterwards, and a failed DayOpened read counts as still open. The note
    ''' prints as a separate non-fiscal document only on success.
    ''' </summary>
    Private Function PrintXZReport(ByVal pTyp As String, ByVal pPoznamka As String) As Boolean
        Dim ReturnOK As Boolean
        Dim ReturnKasaPlatca As Boolean

        If PrintXZReport(pTyp) = _NO_ERROR Then ReturnOK = True

        If ReturnOK Then
            Select Case pTyp
                Case "X"
                    ReturnKasaPlatca = True
                Case "Z"
                    ReturnKasaPlatca = (Not DayOpened())
            End Select
        End If

        If ReturnKasaPlatca And String.IsNullOrEmpty(pPoznamka) = False Then
            PrintNonFiscalReceipt(pPoznamka)
        End If

        Return (ReturnKasaPlatca)
    End Function

    ''' <summary>
    ''' LF is turned into CR and double CRs are collapsed, so CRLF and LF text split into the same
    ''' lines. Blank lines are skipped and the rest are cut to SirkaTlace.
    ''' </summary>
    Private Function PrintNonFiscalReceipt(ByVal p_Text As String, Optional p_OdstrihnutPapier As Boolean = True) As Boolean
        Dim PrintRetNumber As Integer

        PrintRetNumber = BeginNonFiscal()
        If PrintRetNumber <> 0 Then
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
            If PrintRetNumber <> 0 Then
                EndNonFiscal(p_OdstrihnutPapier)
                Return False
            End If
        Next

        PrintRetNumber = EndNonFiscal(p_OdstrihnutPapier)
        If PrintRetNumber <> 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Code 231 also shows the firmware update message before it is returned.
    ''' </summary>
    Private Function BeginNonFiscal() As Integer
        Dim iResult As Integer
        iResult = _EFox_BeginNonFiscal(Handle)
        If iResult <> 0 Then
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
        If iResult <> 0 Then
            Return iResult
        End If
        Return _NO_ERROR
    End Function

    Private Function EndNonFiscal(ByVal p_separation As Boolean) As Integer
        Dim iResult As Integer

        iResult = _EFox_EndNonFiscal(Handle, p_separation)
        If iResult <> 0 Then
            Return iResult
        End If

        Return _NO_ERROR
    End Function

#End Region

#Region " CSV súbory "
    ''' <summary>
    ''' Empties both business-day CSV files without deleting them. Runs after a successful Z report.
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
    ''' Falls back to 40 characters when the property cannot be read or is not a number.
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
    ''' Keeps only the text before the first space. Returns "--- DEMO ---" when the read fails.
    ''' </summary>
    Private Function VratProtokol() As String
        Dim defaultHodnota As String = "--- DEMO ---"
        Dim tmpData As String = ""

        If GetProperty("ProtocolVersion", tmpData) <> _NO_ERROR Then Return defaultHodnota

        Dim tmpDataS() = tmpData.Split(" "c)
        defaultHodnota = tmpDataS(0)

        Return defaultHodnota
    End Function

    Private Function VratFirmware() As String
        Dim defaultHodnota As String = "--- DEMO ---"
        Dim tmpData As String = ""

        If GetData(FP_GD_FP_FIRMWARE, tmpData) <> _NO_ERROR Then Return defaultHodnota

        defaultHodnota = tmpData

        Return defaultHodnota
    End Function

    ''' <summary>
    ''' These readers return "--- DEMO ---" whenever the property cannot be read, and the text is
    ''' stored as is.
    ''' </summary>
    Private Function VratSN() As String
        Dim tmpData As String = ""

        If GetProperty("SerialNumber", tmpData) <> _NO_ERROR Then Return "--- DEMO ---"

        Return tmpData
    End Function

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
    ''' Falls back to 256 when NumDataMsgItems cannot be read or parsed.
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
    ''' A logo is assumed when bitmap memory exists and part of it is used. Example: size 8192 with
    ''' 8192 free gives False; 6000 free gives True.
    ''' </summary>
    Private Function VratPouzitieGrafickehoLoga() As Boolean
        Dim tmpData As String = ""

        Dim tmpBitmapMemorySize As Integer
        If GetProperty("BitmapMemorySize", tmpData) = 0 Then tmpBitmapMemorySize = Convert.ToInt32(tmpData)

        Dim tmpBitmapMemoryFreeSpace As Integer
        If GetProperty("BitmapMemoryFreeSpace", tmpData) = 0 Then tmpBitmapMemoryFreeSpace = Convert.ToInt32(tmpData)

        Dim tmpBlnPouzitie As Boolean

        If tmpBitmapMemorySize > 0 AndAlso tmpBitmapMemoryFreeSpace < tmpBitmapMemorySize Then
            tmpBlnPouzitie = True
        Else
            tmpBlnPouzitie = False
        End If

        Return tmpBlnPouzitie

    End Function

    ''' <summary>
    ''' Returns 0 when the counter cannot be read or parsed. The other daily counters below follow
    ''' the same rule.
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
    ''' The flag comes from the second tab field, and a bad flag returns _ERROR. The rate is the
    ''' third field without its last five characters, parsed as an integer, so any fraction there is
    ''' lost and a bad value gives 0.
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
    ''' Turns the numeric flag into its FP_VF_ name. An unknown flag gives an empty string, which
    ''' none of the checks in NacitajDPH accepts.
    ''' </summary>
    Private Function GetVatEntries(ByVal pKtoraDPH As Integer, ByRef pHodnotaDPH As String, ByRef pSkupina As String) As Boolean
        Dim ReturnFloat As Decimal
        Dim P_VAT_Id As Byte = Convert.ToByte(pKtoraDPH)
        Dim P_VAT_Flag As Byte = 0

        ReturnFloat = 0
        If GetVatEntry(P_VAT_Id, P_VAT_Flag, ReturnFloat) <> _NO_ERROR Then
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

        pHodnotaDPH = ReturnFloat.ToString

        Return True
    End Function

    ''' <summary>
    ''' Groups 1 and 2 must be normal and group 3 non-taxable, or selling is disabled. Groups 4 and
    ''' 5 enable returnable packaging and invoice payments only when the flag matches and the rate
    ''' is 0. A failed read of any group leaves its setting unchanged.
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
        ' With VatSummaryPrinting off, all three rates become 0, so PrintFiscalReceipt sends A and
        ' B items to group 3.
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
    ''' pTyp defaults to 1 and pNazov to empty. A response without a name or type field returns
    ''' _ERROR.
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

End Class
End Namespace
