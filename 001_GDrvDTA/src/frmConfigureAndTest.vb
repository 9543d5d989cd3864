' Lets the user pick a customer partner, one of its contracts and a more-info card for a driver's
' parameters, test the device status with them, and then save or revert. On load it snapshots six
' codes from DriverParam, fills the three combos and reselects stored values. A partner change
' rebuilds the contract list from that partner. Every combo change runs UpdateContext, which calls
' GetData to copy the selections into DriverParam and enables OK and Get status only when every
' check passes. OK saves DriverParam, and Cancel writes the snapshot back.
Imports LorvaNor
Public Class frmConfigureAndTest

    ''' <summary>
    ''' The caller must set driver before the form loads, since Load, LoadMessage and the combo
    ''' loaders all read from it.
    ''' </summary>
    Public driver As GGDrvDTA
    ''' <summary>
    ''' When False, Load disables OK and the three combos, and UpdateContext returns at once, so the
    ''' form can only display codes and test the status.
    ''' </summary>
    Public allowConfig As Boolean

    ''' <summary>
    ''' Indexes of this form's texts within its message domain, passed to MMessage.FindMessage.
    ''' </summary>
    Private Enum ELabel
        ETitle = 0
        ElblPartner = 1
        ElblContract = 2
        EMsgStatusOK = 3
        EMsgStatusNOK = 4
        EcmdGetStatus = 5
        ElblMICard = 6
    End Enum

    ''' <summary>
    ''' Set only by cmbPartner_Change; GetData refuses to succeed while it is Nothing.
    ''' </summary>
    Private Partner As GDta.GPartner
    ' The codes as the dialog found them; Cancel puts them back.
    Private savedCodes As New List(Of KeyValuePair(Of GBasic.GBString, String))

    Private Sub frmConfigureAndTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Partner = Nothing
        With driver.DriverParam
            ' The snapshot is taken before any combo is filled or selected, so it holds the codes
            ' as stored, not as changed by selection events.
            For Each code In {.Partner_CompanyCode, .Partner_Code, .Contract_CompanyCode, .Contract_Code, .DataCarrierInfoCompanyCode, .DataCarrierInfoCode}
                savedCodes.Add(New KeyValuePair(Of GBasic.GBString, String)(code, code.Value))
            Next
        End With
        LoadMessage()
        LoadComboPartner()
        ' A stored selection is restored only when both company code and code are non-empty.
        If driver.DriverParam.Partner_CompanyCode.Value <> "" And driver.DriverParam.Partner_Code.Value <> "" Then
            cmbPartner.SelectItemByCodeAndSuffix(driver.DriverParam.Partner_Code.Value, driver.DriverParam.Partner_CompanyCode.Value)
        End If
        ' Unless cmbPartner_Change has already set Partner, this yields an empty contract list.
        LoadComboContract()
        If driver.DriverParam.Contract_CompanyCode.Value <> "" And driver.DriverParam.Contract_Code.Value <> "" Then
            cmbContract.SelectItemByCodeAndSuffix(driver.DriverParam.Contract_Code.Value, driver.DriverParam.Contract_CompanyCode.Value)
        End If
        LoadComboMI()
        If driver.DriverParam.DataCarrierInfoCompanyCode.Value <> "" And driver.DriverParam.DataCarrierInfoCode.Value <> "" Then
            cmbMICard.SelectItemByCodeAndSuffix(driver.DriverParam.DataCarrierInfoCode.Value, driver.DriverParam.DataCarrierInfoCompanyCode.Value)
        End If
        cmdOK.Enabled = allowConfig
        cmbPartner.Enabled = allowConfig
        cmbContract.Enabled = allowConfig
        cmbMICard.Enabled = allowConfig
        UpdateContext()
    End Sub

    Private Sub LoadComboPartner()
        Dim ItemList As New GBasic.GItemList(False, False)
        ' Only partners of type Customer become items; a Nothing list leaves the combo empty.
        Dim partnerList As List(Of GDta.GPartner) = GDta.GGDta.GetPartners(driver.DriverParam.UserCompanyCode)
        If partnerList IsNot Nothing Then
            For Each partner As GDta.GPartner In partnerList
                If partner.Type = GDta.GDeclaration.EPartnerType.Customer Then
                    ' The item's suffix is the partner's company code, so cmbPartner_Change can
                    ' later pass suffix then code to Find; for example, code P1 in company C1
                    ' becomes an item with Code P1 and Suffix C1, looked up as Find(C1, P1).
                    ItemList.Add(New GBasic.GItem(partner.Code.Value, partner.CompanyCode.Value, partner.Label.Value))
                End If
            Next
        End If
        cmbPartner.SetItemList(ItemList)
    End Sub

    Private Sub LoadComboContract()
        If Partner Is Nothing Then
            cmbContract.SetItemList(New GBasic.GItemList(False, False))
            Exit Sub
        End If

        Dim partnerContractList As List(Of GDta.GPartnerContract)
        partnerContractList = Partner.GetContracts()

        Dim ItemList As New GBasic.GItemList(False, False)
        Dim item As GBasic.GItem
        Dim contract As New GDta.GContract

        ' A single GContract is reused as the lookup buffer; contracts that Find cannot locate are
        ' skipped silently.
        For Each partnerContract As GDta.GPartnerContract In partnerContractList
            If contract.Find(partnerContract.Contract_CompanyCode, partnerContract.Contract_Code) Then
                item = New GBasic.GItem
                item.Code = contract.Code.Value
                item.Suffix = contract.CompanyCode.Value
                item.Label = contract.Label.Value
                ItemList.Add(item)
            End If
        Next

        cmbContract.SetItemList(ItemList)
    End Sub

    Private Sub LoadMessage()
        ' The title is the translated text followed by the local printer code.
        Text = GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ETitle) & " " & driver.Printer.LocalPrinterCode.ToString
        cmdOK.Text = GGlobal.GUIGUIGlobal_definst.GU.Translator.GetGlobalMessage(GUI.GDeclaration.EGGUIDglobalMessages.EcmdOK)
        cmdCancel.Text = GGlobal.GUIGUIGlobal_definst.GU.Translator.GetGlobalMessage(GUI.GDeclaration.EGGUIDglobalMessages.EcmdCancel)
        cmdGetStatus.Text = GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.EcmdGetStatus)
        lblPartner.Text = GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ElblPartner)
        lblContract.Text = GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ElblContract)
        lblMICard.Text = GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ElblMICard)
    End Sub

    Private Sub LoadComboMI()
        ' With no user company there is no company to read more-info cards from, so the combo is
        ' emptied.
        If driver.DriverParam.UserCompanyCode.Value = "" Then
            cmbMICard.SetItemList(New GBasic.GItemList(False, False))
            Exit Sub
        End If
        Dim company As New GData.GCompany
        GGlobal.GDataGDGlobal_definst.GD.FindCompany(driver.DriverParam.UserCompanyCode, company)
        Dim ItemList As GBasic.GItemList = GData.GMoreInfo.MakeItemList(company, False)
        cmbMICard.SetItemList(ItemList)
    End Sub

    Private Sub cmbPartner_Change(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmbPartner.Change
        ' A fresh GPartner is created on every change; if Find fails, the contract combo keeps its
        ' previous items.
        Partner = New GDta.GPartner
        If Partner.Find(New GBasic.GBString(cmbPartner.GetSelectedSuffix), New GBasic.GBString(cmbPartner.GetSelectedCode)) Then
            LoadComboContract()
        End If
        UpdateContext()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim isOK As Boolean

        isOK = GetData()
        If isOK Then
            driver.DriverParam.Save()
            ' Both combos are disposed before closing, here and in cmdCancel_Click.
            cmbContract.Dispose()
            cmbPartner.Dispose()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Copies partner, contract and card selections into DriverParam in that order and returns
    ''' False at the first empty value, so a failure can leave earlier fields updated and later ones
    ''' unchanged.
    ''' </summary>
    Private Function GetData() As Boolean
        Dim Suffix As String
        Dim Code As String

        If Partner Is Nothing Then
            GetData = False
            Exit Function
        End If

        Suffix = cmbPartner.GetSelectedSuffix
        If Suffix = "" Then
            GetData = False
            Exit Function
        End If
        driver.DriverParam.Partner_CompanyCode.Value = Suffix
        driver.DriverParam.Partner_Code.Value = cmbPartner.GetSelectedCode

        Suffix = cmbContract.GetSelectedSuffix
        If Suffix = "" Then
            GetData = False
            Exit Function
        End If
        driver.DriverParam.Contract_CompanyCode.Value = Suffix
        Code = cmbContract.GetSelectedCode
        If Code = "" Then
            GetData = False
            Exit Function
        End If
        driver.DriverParam.Contract_Code.Value = Code

        Suffix = cmbMICard.GetSelectedSuffix
        If Suffix = "" Then
            GetData = False
            Exit Function
        End If
        driver.DriverParam.DataCarrierInfoCompanyCode.Value = Suffix
        Code = cmbMICard.GetSelectedCode
        If Code = "" Then
            GetData = False
            Exit Function
        End If
        driver.DriverParam.DataCarrierInfoCode.Value = Code

        Return True

    End Function

    Private Sub UpdateContext()
        Dim valid As Boolean
        If allowConfig = False Then
            Exit Sub
        End If

        ' GetData runs on every combo change, so DriverParam follows the current selections even
        ' before OK; only cmdOK calls Save, and Cancel puts the codes back.
        valid = GetData()
        valid = valid And driver.DriverParam.IsValid()

        With GGlobal.GUIGUIGlobal_definst.GU
            ' And is used rather than AndAlso so IsFieldValid runs for all three combos, each
            ' getting its label marked even after an earlier check has failed.
            valid = valid And .IsFieldValid(cmbMICard.SelectedIndex <> -1, lblMICard)
            valid = valid And .IsFieldValid(cmbContract.SelectedIndex <> -1, lblContract)
            valid = valid And .IsFieldValid(cmbPartner.SelectedIndex <> -1, lblPartner)
        End With

        cmdOK.Enabled = valid
        cmdGetStatus.Enabled = valid
    End Sub

    Private Sub cmdGetStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetStatus.Click
        Dim status As Boolean

        ' The wait cursor covers both GetData and the device query, and is reset before any
        ' message box opens.
        Cursor = Cursors.WaitCursor
        status = GetData()
        If status = True Then
            ' The status counts as OK only when GetStatus returns ESuccess; a False from GetData
            ' skips the device call and shows the failure message.
            status = (driver.GetStatus = GDevice.GDeclaration.ERequestStatus.ESuccess)
        End If
        Cursor = Cursors.Default

        If status = True Then
            MsgBox(GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.EMsgStatusOK), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ETitle))
            Exit Sub
        End If

        MsgBox(GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.EMsgStatusNOK), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, GGlobal.MMessage.FindMessage(GGlobal.EDrvDTADomain.EfrmConfigureAndTest, ELabel.ETitle))
    End Sub

    Private Sub cmbContract_Change(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmbContract.Change
        UpdateContext()
    End Sub

    Private Sub cmbMICard_Change(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmbMICard.Change
        UpdateContext()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Restores each of the six snapshotted codes to the value it had on load, so selections
        ' made before Cancel do not remain in DriverParam; nothing is saved.
        For Each saved In savedCodes
            saved.Key.Value = saved.Value
        Next
        cmbContract.Dispose()
        cmbPartner.Dispose()
        Me.Close()
    End Sub
End Class
