''' <summary>
''' Keeps one printer's partner, contract and data-carrier codes and stores six of them in a config
''' section named "Printer" followed by PrinterId. PrinterId must be set before Load, Save or
''' Delete, because it selects the section. Load changes a field only when its stored text is
''' non-empty, so current values survive missing keys. Save clears the section and writes it again
''' in full. IsValid also checks UserCompanyCode and ContractorServiceURL, which this class never
''' reads from or writes to the config.
''' </summary>
Public Class GDriverParam
    Public PrinterId As Double
    Public UserCompanyCode As New GBasic.GBString
    Public ContractorServiceURL As New GBasic.GBString
    Public Partner_CompanyCode As New GBasic.GBString
    Public Partner_Code As New GBasic.GBString
    Public Contract_CompanyCode As New GBasic.GBString
    Public Contract_Code As New GBasic.GBString
    Public DataCarrierInfoCode As New GBasic.GBString
    Public DataCarrierInfoCompanyCode As New GBasic.GBString
    Private _config As GBasic.GConfig
    Private _printerCode As Int16
    Public Sub New(ByVal Config As GBasic.GConfig)
        _config = Config
    End Sub
    Public Sub Load()
        ' The section name comes from the Double's ToString, so PrinterId 3 maps to "Printer3".
        Dim section As String = "Printer" & PrinterId.ToString
        Dim buf As String = ""
        _config.ReadString(section, "Partner_CompanyCode", "", buf, False)
        If buf <> "" Then Partner_CompanyCode.Value = buf

        ' The buffer is cleared before each read so that text from the previous key can never be
        ' assigned to this field.
        buf = ""
        _config.ReadString(section, "Partner_Code", "", buf, False)
        If buf <> "" Then Partner_Code.Value = buf

        buf = ""
        _config.ReadString(section, "Contract_CompanyCode", "", buf, False)
        If buf <> "" Then Contract_CompanyCode.Value = buf

        buf = ""
        _config.ReadString(section, "Contract_Code", "", buf, False)
        If buf <> "" Then Contract_Code.Value = buf

        buf = ""
        _config.ReadString(section, "DataCarrierInfoCode", "", buf, False)
        If buf <> "" Then Me.DataCarrierInfoCode.Value = buf

        buf = ""
        _config.ReadString(section, "DataCarrierInfoCompanyCode", "", buf, False)
        If buf <> "" Then Me.DataCarrierInfoCompanyCode.Value = buf
    End Sub
    Public Sub Save()
        ' Each array has seven slots (indices 0 to 6), but only 0 to 5 are filled, and
        ' WriteSection is given a count of 6.
        Dim key(6) As String
        Dim value(6) As String

        Dim section As String = "Printer" & PrinterId.ToString
        key(0) = "Partner_CompanyCode"
        value(0) = Me.Partner_CompanyCode.Value

        key(1) = "Partner_Code"
        value(1) = Me.Partner_Code.Value

        key(2) = "Contract_CompanyCode"
        value(2) = Me.Contract_CompanyCode.Value

        key(3) = "Contract_Code"
        value(3) = Me.Contract_Code.Value

        key(4) = "DataCarrierInfoCode"
        value(4) = Me.DataCarrierInfoCode.Value

        key(5) = "DataCarrierInfoCompanyCode"
        value(5) = Me.DataCarrierInfoCompanyCode.Value

        ' Deleting first removes any other keys in the section, so it ends up holding exactly
        ' these six.
        _config.DeleteSection(section)
        _config.WriteSection(section, 6, key, value)
    End Sub
    Public Sub Delete()
        Dim section As String = "Printer" & PrinterId.ToString
        _config.DeleteSection(section)
    End Sub
    Public Function IsValid() As Boolean
        ' Because the checks use And, not AndAlso, every check runs. The URL may be relative or
        ' absolute but must be well formed.
        Return (Me.UserCompanyCode.Value <> "") And
            (Me.Partner_CompanyCode.Value <> "") And (Me.Partner_Code.Value <> "") And
            (Me.Partner_Code.Value <> "") And (Me.Contract_CompanyCode.Value <> "") And
            (Me.Contract_Code.Value <> "") And (Me.DataCarrierInfoCompanyCode.Value <> "") And
            (Me.DataCarrierInfoCode.Value <> "") And Uri.IsWellFormedUriString(Me.ContractorServiceURL.Value, UriKind.RelativeOrAbsolute)
    End Function
End Class
