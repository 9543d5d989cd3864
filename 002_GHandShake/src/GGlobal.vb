''' <summary>
''' Gathers the enumerations, property-name and end-date key constants, socket timeouts and shared
''' helpers that the request code uses to talk to the server. The helpers turn a chip type or a full
''' serial-number string into an EACHS2Coding, build UTIDs and bar-code serial numbers, and check
''' whether a server port answers. One shared flag, set through SetModeSerialNumberOnly, changes the
''' coding, UTID and UTID-to-serial helpers. When the flag is on, codings become EACHS2CNoCoding and
''' UTIDs are bare serial numbers. Because the flag is shared, it should be set before any coding or
''' UTID is built, or values made before and after the switch will differ in form.
''' </summary>
Public Class GGlobal

   ''' <summary>
   ''' GRequest.AddTSProperty stores one of these on each TS property, and EACHS2ActionToString
   ''' turns it into text.
   ''' </summary>
   Public Enum EACHS2Action
      EACHS2ANone = 0
      EACHS2AInsert = 1
      EACHS2ADelete = 2
      EACHS2AUpdate = 3
    End Enum

  ''' <summary>
  ''' GRequest.Send uses the directory file exchange only for EACHS2TTDirectory; any other value,
  ''' EACHS2TTSocket included, goes through the socket.
  ''' </summary>
  Public Enum EACHS2TransmitType
    EACHS2TTDirectory = 1
    EACHS2TTSocket = 2
  End Enum

    ''' <summary>
    ''' Flags meant to be combined with Or, each one a separate bit; EACHS2IOAll is 0 and so sets
    ''' none of them, while SuppressRawData Or SuppressGate, for example, gives &amp;H5. The
    ''' GRequest inquiry helpers default to EACHS2IOAll.
    ''' </summary>
    Public Enum EACHS2InquiryOption
        EACHS2IOAll = &H0
        EACHS2IOSuppressRawData = &H1
        EACHS2IOSuppressCheckpoint = &H2
        EACHS2IOSuppressGate = &H4
        EACHS2IOSuppressArea = &H8
        EACHS2IOSuppressVenue = &H10
        EACHS2IOSuppressTSProperty = &H20
        EACHS2IOSuppressDetailledPermissionInformation = &H40
        EACHS2IONewXMLLayout = &H80
        EACHS2IOIncludeErroneous = &H100
        EACHS2IOUserCounter = &H200
        EACHS2IOOtherTicketingSystems = &H400
        EACHS2IOExtendedChecks = &H800
        EACHS2IOBelongsToDateForVariableDayChange = &H1000
        EACHS2IOTimeStamp = &H2000
        EACHS2IOCurrentAndUsedValue = &H4000
    End Enum

    Public Enum EACHS2Coding

    EACHS2CBarCodeInvisibleStandard2Of5 = &H0
        EACHS2CBarCodeInvisibleInterleaved2Of5 = &H1
        EACHS2CBarCodeInvisibleUPCA = &H2
        EACHS2CBarCodeInvisibleUPCE = &H3
        EACHS2CBarCodeInvisibleEAN = &H4
        EACHS2CBarCodeInvisibleCode39 = &H5
        EACHS2CBarCodeInvisibleCode128 = &H6
        EACHS2CBarCodeInvisibleCodabar = &H7
        EACHS2CBarCodeInvisibleCode93 = &H8
        EACHS2CBarCodeInvisibleMSI = &H9
        EACHS2CBarCodeInvisiblePlessey = &HA
        EACHS2CBarCodeInvisible2DBarCode = &HB
        ''' <summary>
        ''' Each visible bar-code value is the invisible one with the same low byte plus &amp;H100,
        ''' for example Code39 is &amp;H5 invisible and &amp;H105 visible; QRCode at &amp;H10E has
        ''' no invisible counterpart here.
        ''' </summary>
        EACHS2CBarCodeVisibleStandard2Of5 = &H100
        EACHS2CBarCodeVisibleInterleaved2Of5 = &H101
        EACHS2CBarCodeVisibleUPCA = &H102
        EACHS2CBarCodeVisibleUPCE = &H103
        EACHS2CBarCodeVisibleEAN = &H104
        EACHS2CBarCodeVisibleCode39 = &H105
        EACHS2CBarCodeVisibleCode128 = &H106
        EACHS2CBarCodeVisibleCodabar = &H107
        EACHS2CBarCodeVisibleCode93 = &H108
        EACHS2CBarCodeVisibleMSI = &H109
        EACHS2CBarCodeVisiblePlessey = &H10A
        EACHS2CBarCodeVisible2DBarCode = &H10B
        EACHS2CBarCodeVisibleQRCode = &H10E
        ''' <summary>
        ''' The radio-frequency values and RF_Flexspace all lie from &amp;H1000000 upward, above
        ''' every bar-code value, and EACHS2CNoCoding at &amp;H2000000 is what MakeCoding returns
        ''' when no coding applies.
        ''' </summary>
        EACHS2CRadioFrequencyRF_ChipV4150SwatchAccess = &H100000B
        EACHS2CRadioFrequencyRF_ChipV4150Keycard = &H1000008
        EACHS2CRadioFrequencyGemC240_Technology = &H100000E
        KeycardIsoCombiLegic = &H1000015
        KeyCardEcoIsoDual = &H1000019
        KeyTicketIsoDual = &H100001A
        EACHS2CRadioFrequencyISO_Technology = &H100001D
        EACHS2CRadioFrequencyISO_DUAL_Technology = &H100001E
        RF_Flexspace = &H1000001
        EACHS2CNoCoding = &H2000000
    End Enum

  Public Enum EACHS2CounterType
    ''' <summary>
    ''' None is -1, so 0 here does not mean "none" but the system counter.
    ''' </summary>
    EACHS2CTNone = -1
        EACHS2CTSystemCounter = 0
        EACHS2CTUserCounter = 1
    End Enum

    ''' <summary>
    ''' Numbers fall in blocks starting at 10000, 11000, 20000 and 30000, which line up with the
    ''' ENS, ENE and ENW parts of the names.
    ''' </summary>
    Public Enum EACHS2ErrorNumber
        EACHS2ENNone = 0
        EACHS2ENSUnknownRecordType = 10000
        EACHS2ENSUnknownInterfaceVersion = 10001
        EACHS2ENSUnknownTicketingServer = 10002
        EACHS2ENSDuplicateID = 10003
        EACHS2ENSInvalidXMLRecord = 10004
        EACHS2ENSHSHInternalError = 11000
        EACHS2ENSHSHDatabaseError = 11001
        EACHS2ENEInvalidActionType = 20000
        EACHS2ENEUnknownXMLElement = 20001
        EACHS2ENEUnknownTSPorpertyID = 20006
        EACHS2ENEInvalidCoding = 20009
        EACHS2ENEInvalidBlockingType = 20010
        EACHS2ENEInvalidBlockingReason = 20011
        ''' <summary>
        ''' When the request is an inquiry and this is the first error in the answer, GRequest.Send
        ''' keeps the status Success instead of ErrorsInResponse.
        ''' </summary>
        EACHS2ENEUnknownTicket = 20017
        EACHS2ENWNonExistingProperty = 30000
        EACHS2ENWAlreadyExistingProperty = 30001
  End Enum

  Public Enum EACHS2ErrorType
    EACHS2ETNone = 0
    EACHS2ETCritical = 1
    EACHS2ETError = 2
    EACHS2ETWarning = 3
  End Enum

  Public Enum EACHS2TransactionStatus
    Success = 0
  End Enum

  Public Enum EACHS2InquiryType
    EACHS2ITTicketUsage = 1
    EACHS2ITTransactions = 2
    EACHS2ITPermissions = 3
    EACHS2ITTimeTicketPeriod = 4
    EACHS2ITCounter = 5
    EACHS2ITPoints = 6
    EACHS2ITDays = 7
  End Enum

  Public Enum EACHS2BlockingType
    EACHS2BTDataCarrierBlocking = 0
    EACHS2BTPermissionBlocking = 1
  End Enum

  Public Enum EACHS2BlockingReason
    EACHS2BRTicketBlocked = 0
    EACHS2BRTicketWasStolen = 1
    EACHS2BRTicketWasLost = 2
    EACHS2BRTicketWasCancelled = 3
    EACHS2BRTicketWasRenewed = 4
    EACHS2BRTicketWasNotPaid = 5
  End Enum

  Public Enum EACHS2InquiryPermissionStatus
        ''' <summary>
        ''' The AddInquiryPermissions overload without a status passes None.
        ''' </summary>
        None = 0
        Blocked = 1
        Valid = 2
        All = 3
        AllWithoutExpired = 4
    End Enum

    ' Nom des propriétés utilisées par les DM1 car elles ne sont pas récupérables en XML ( sauf "PHOTO" par "ENCODEDPICTURE")

    Public Const PROPERTY_Product_Category As String = "Product_Category"
    Public Const PROPERTY_Person_Category As String = "Person_Category"
    Public Const PROPERTY_B2B_Customer As String = "B2B_Customer"
    Public Const PROPERTY_B2C_Customer As String = "B2C_Customer"
    Public Const PROPERTY_Additional_Attribute As String = "Additional_Attribute"
    Public Const PROPERTY_Price_Group As String = "Price_Group"
    Public Const PROPERTY_Product As String = "Product"
    Public Const PROPERTY_Product_Type As String = "Product_Type"
    Public Const PROPERTY_Validity_Type As String = "Validity_Type"
    Public Const PROPERTY_Validity As String = "VALIDITY"
    Public Const PROPERTY_Validity_Category As String = "Validity_Category"
    Public Const PROPERTY_POINTS As String = "POINTS"
    Public Const PROPERTY_DAYS As String = "DAYS"
    Public Const PROPERTY_TIMETICKETPERIOD As String = "TIMETICKETPERIOD"
    Public Const PROPERTY_PHOTO As String = "PHOTO"


    Public Const PROP_VALUE_NONE As String = "_NONE_"

    ''' <summary>
    ''' Key and value strings share the "HS2-EndDate" prefix, and each value string starts with its
    ''' key's text, for example ENDDATE_UNITDAY is the ENDDATE_UNIT text followed by "-d".
    ''' </summary>
    Public Const ENDDATE_TYPE As String = "HS2-EndDate-Type"
    Public Const ENDDATE_TYPEFIXED As String = "HS2-EndDate-Type-Fixed"
    Public Const ENDDATE_TYPECOMPOSED As String = "HS2-EndDate-Type-Composed"
    Public Const ENDDATE_VALUE As String = "HS2-EndDate-Value"
    Public Const ENDDATE_UNIT As String = "HS2-EndDate-Unit"
    Public Const ENDDATE_UNITYEAR As String = "HS2-EndDate-Unit-y"
    Public Const ENDDATE_UNITMONTH As String = "HS2-EndDate-Unit-m"
    Public Const ENDDATE_UNITWEEK As String = "HS2-EndDate-Unit-w"
    Public Const ENDDATE_UNITDAY As String = "HS2-EndDate-Unit-d"
    Public Const ENDDATE_UNITHOUR As String = "HS2-EndDate-Unit-h"
    Public Const ENDDATE_UNITMIN As String = "HS2-EndDate-Unit-n"
    Public Const ENDDATE_UNITNUMBER As String = "HS2-EndDate-UnitNumber"
    Public Const ACTIVESEASONCODE As String = "HS2-ActiveSeasonCode"
    Public Const ENDDATE_DEPOSIT As String = "HS2-EndDate-Deposit-Value"

    Public Shared SocketSendTimeOut As Integer = 2000

    ''' <summary>
    ''' Default receive timeout in milliseconds for GRequest.Send, also used when Send is given 0 or
    ''' less. Being Shared and not Const, a change at run time affects all later sends.
    ''' </summary>
    Public Shared SocketReadTimeOut As Integer = 20000

    Public Shared bLogSocketTime As Boolean = False

    ' Si elle n'est pas activée ( classe spécifique DM1 ) alors les codings et UTID sont construits normalement,
    ' sinon seuls les numéros de série sont utilisés.
    Private Shared _modeSerialNumberOnly As Boolean = False


    ''' <summary>
    ''' Any value other than Insert, Delete or Update, EACHS2ANone included, becomes "None".
    ''' </summary>
    Public Shared Function EACHS2ActionToString(ByVal action As EACHS2Action) As String

      Select Case action
         Case EACHS2Action.EACHS2AInsert
            Return "Insert"
         Case EACHS2Action.EACHS2ADelete
            Return "Delete"
         Case EACHS2Action.EACHS2AUpdate
            Return "Update"
         Case Else
            Return "None"
      End Select
   End Function


    ''' <summary>
    ''' Takes the text before the first hyphen as the chip type and maps it through the other
    ''' overload; if that text is not an integer, for example "abc-123", the result is
    ''' EACHS2CNoCoding.
    ''' </summary>
    Public Shared Function MakeCoding(serialNumberFull As String) As EACHS2Coding
        Dim parts = serialNumberFull.Split("-"c)
        If parts.Length = 0 Then
            Return EACHS2Coding.EACHS2CNoCoding
        End If
        Dim chipId As Integer
        If Not Integer.TryParse(parts(0), chipId) Then
            Return EACHS2Coding.EACHS2CNoCoding
        End If
        ' CType accepts any integer, so a number that matches no listed chip type falls into Case
        ' Else of the other overload and also gives EACHS2CNoCoding.
        Return MakeCoding(CType(chipId, GDevice.GDeclaration.EChipType))
    End Function


    Public Shared Function MakeCoding(ByVal chipId As GDevice.GDeclaration.EChipType) As EACHS2Coding

        ' In serial-number-only mode every chip type gives EACHS2CNoCoding before the Select is
        ' reached.
        If _modeSerialNumberOnly Then
            Return EACHS2Coding.EACHS2CNoCoding
        End If


        Select Case chipId

            ' Iso dual Legic, vu que les DM1 utilise legic alors dual ISO legic
            Case GDevice.GDeclaration.EChipType.GCHIP_DESFireEv2_SingleLayer

                Return EACHS2Coding.KeycardIsoCombiLegic

            Case GDevice.GDeclaration.EChipType.GCHIP_CARD_KEY
                Return EACHS2Coding.EACHS2CRadioFrequencyRF_ChipV4150Keycard

            Case GDevice.GDeclaration.EChipType.GCHIP_SwatchAccess
                Return EACHS2Coding.EACHS2CRadioFrequencyRF_ChipV4150SwatchAccess


            ' Type Inconnu, possible errueur de lecture ou anti collision
            Case GDevice.GDeclaration.EChipType.GCHIP_UNKNOWN
                Return EACHS2Coding.EACHS2CNoCoding

            ' 12 Pour les DM2 
            Case GDevice.GDeclaration.EChipType.GCHIP_BarCodeInvisibleInterleaved2Of5
                Return EACHS2Coding.EACHS2CBarCodeInvisibleInterleaved2Of5

            Case GDevice.GDeclaration.EChipType.GCHIP_DESFireEv2_DualLayer
                Return EACHS2Coding.EACHS2CRadioFrequencyISO_DUAL_Technology

            Case GDevice.GDeclaration.EChipType.GCHIP_ISO
                Return EACHS2Coding.EACHS2CRadioFrequencyISO_Technology

            Case GDevice.GDeclaration.EChipType.GCHIP_GemC
                Return EACHS2Coding.EACHS2CRadioFrequencyGemC240_Technology

            Case GDevice.GDeclaration.EChipType.G_ECO_CARD
                Return EACHS2Coding.KeyCardEcoIsoDual


            Case GDevice.GDeclaration.EChipType.G_TICKET
                Return EACHS2Coding.KeyTicketIsoDual


            Case GDevice.GDeclaration.EChipType.RF_Flexspace
                Return EACHS2Coding.RF_Flexspace


            ' Unlisted chip types give the same EACHS2CNoCoding as GCHIP_UNKNOWN and as
            ' serial-number-only mode, so the result alone does not tell these cases apart.
            Case Else
                Return EACHS2Coding.EACHS2CNoCoding
        End Select

    End Function

    ''' <summary>
    ''' Outside serial-number-only mode the whole string goes to FormatSerialNumberWithLuhnKey. In
    ''' that mode only the serial number split off by ExtractChipIdAndSerialNumber is returned, and
    ''' the chip ID is dropped.
    ''' </summary>
    Public Shared Function MakeUTID(serialNumberFull As String) As String

        If _modeSerialNumberOnly Then
            Dim chipId As GDevice.GDeclaration.EChipType
            Dim serialNumber As String = Nothing
            GDevice.GGDevice.ExtractChipIdAndSerialNumber(serialNumberFull, chipId, serialNumber)
            Return serialNumber
        End If

        Return GBasic.GGBasic.FormatSerialNumberWithLuhnKey(serialNumberFull, True)

    End Function


    ''' <summary>
    ''' Counterpart of the string overload for callers that already hold the chip type and serial
    ''' number separately.
    ''' </summary>
    Public Shared Function MakeUTID(ByVal chipId As GDevice.GDeclaration.EChipType, serialNumber As String) As String

        If _modeSerialNumberOnly Then
            Return serialNumber
        End If

        Return GDevice.GGDevice.MakeSerialNumberWithCheckDigit(chipId, serialNumber)
    End Function


    ''' <summary>
    ''' Pads the cash desk ID to three digits and the ticket number to seven, so 12 and 345 give
    ''' "0120000345". Larger numbers are not cut, so 1234 and 345 give an eleven-character string.
    ''' </summary>
    Public Shared Function MakeSerialNumberBarCode(CashDeskID As Integer, TicketNumber As Integer) As String
        Return CashDeskID.ToString("000") & TicketNumber.ToString("0000000")
    End Function

    ''' <summary>
    ''' Undoes UTID building by keeping only the serial-number part; in serial-number-only mode a
    ''' UTID already is that serial number and comes back unchanged.
    ''' </summary>
    Public Shared Function MakeSerialNumberBarCode(UTID As String) As String
        If _modeSerialNumberOnly Then
            Return UTID
        End If

        Dim chipId As GDevice.GDeclaration.EChipType
        Dim serialNumber As String = Nothing
        GDevice.GGDevice.ExtractChipIdAndSerialNumber(UTID, chipId, serialNumber)
        Return serialNumber

    End Function


    Public Shared Function MakeUTIDBarCode(CashDeskID As Integer, TicketNumber As Integer) As String

        Dim serialNumberBarCode As String = MakeSerialNumberBarCode(CashDeskID, TicketNumber)

        If _modeSerialNumberOnly Then
            Return serialNumberBarCode
        End If

        ' Uses the interleaved 2 of 5 chip type, the same one MakeCoding maps to
        ' EACHS2CBarCodeInvisibleInterleaved2Of5, so a bar-code UTID and its coding come from one
        ' chip type.
        Return GDevice.GGDevice.MakeSerialNumberWithCheckDigit(GDevice.GDeclaration.EChipType.GCHIP_BarCodeInvisibleInterleaved2Of5, serialNumberBarCode)
    End Function


    ''' <summary>
    ''' Sets the shared flag read by MakeCoding, both MakeUTID overloads,
    ''' MakeSerialNumberBarCode(UTID) and MakeUTIDBarCode; it stays in effect for all later calls
    ''' until it is set again.
    ''' </summary>
    Public Shared Sub SetModeSerialNumberOnly(bOn As Boolean)
        _modeSerialNumberOnly = bOn
    End Sub

    ''' <summary>
    ''' Probes the port with a fixed 5000 timeout that does not depend on SocketSendTimeOut or
    ''' SocketReadTimeOut. On failure the view carries TransmissionError and the GError filled by
    ''' GSocket.IsAlive; otherwise it carries Success. GRequest.Test is marked obsolete in favour of
    ''' this method.
    ''' </summary>
    Public Shared Function IsAlive(serverName As String, port As Integer) As GResponseView

        Dim sock As New GSocket

        Dim err As GBasic.GError = Nothing
        If (Not sock.IsAlive(serverName, port, err, 5000)) Then
            Dim responseErr = New GResponseView(GResponseView.StatusEnum.TransmissionError)
            responseErr.GBError = err
            Return responseErr
        End If
        
        Return New GResponseView(GResponseView.StatusEnum.Success)
    End Function

End Class
