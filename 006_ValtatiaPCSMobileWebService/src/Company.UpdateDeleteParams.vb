' Copies the company's backing fields, by position, into the parameters of a prepared SQL command,
' which the caller then runs as an update or a delete. SetParamsUpdate fills parameters 0 to 73
' and SetParamsDelete fills only parameter 0, the company ID. Neither method adds parameters or
' executes anything. Each depends on the command already holding its parameters in the exact order
' shown. From index 13 onward, null strings and empty Nullable values are sent as DBNull.Value,
' which the database reads as SQL NULL.
Partial Friend Class Company
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Values are placed by index and not by name. A parameter added, removed or reordered in the
    ''' SQL statement must be matched here at the same index, or values go into the wrong columns
    ''' with no check in this method.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)
        ' The key sits at index 0 in both this method and SetParamsDelete, so both statements must
        ' declare the ID first.
        scCommand.Parameters(0).Value = m_intCompanyID
        scCommand.Parameters(1).Value = m_intSuburbID
        ' Indexes 0 through 12 take the fields as they are, without the DBNull mapping used from
        ' index 13 on.
        scCommand.Parameters(2).Value = m_strCompanyName
        scCommand.Parameters(3).Value = m_strCompanyAddress
        scCommand.Parameters(4).Value = m_intStateID
        scCommand.Parameters(5).Value = m_shtCompanyPricingLevel
        scCommand.Parameters(6).Value = m_blnCompanyInactive
        scCommand.Parameters(7).Value = m_strCompanyWebsite
        scCommand.Parameters(8).Value = m_intCompanyTruckRunNo
        scCommand.Parameters(9).Value = m_intCompanyDeliveryPriority
        scCommand.Parameters(10).Value = m_lngCompanyTerminalNo
        scCommand.Parameters(11).Value = m_shtCompanyTypeID
        scCommand.Parameters(12).Value = m_strCompanyCode
        ' The two-argument If returns the string when it is not Nothing and DBNull.Value
        ' otherwise. An empty string "" is not Nothing, so it is sent as an empty value, not NULL.
        scCommand.Parameters(13).Value = If(m_strCompanyPostalAddress, DBNull.Value)
        ' CObj boxes the Short so that both branches of the three-argument If share the type
        ' Object. For example, a status of 3 is sent as a boxed 3, and an empty Nullable is sent
        ' as DBNull.Value.
        scCommand.Parameters(14).Value = If(m_shtCompanyStatus.HasValue, CObj(m_shtCompanyStatus.Value), DBNull.Value)
        ' Date, decimal, integer and boolean Nullable fields below follow the same HasValue and
        ' CObj pattern. Only the presence of a value matters, so a stored 0 or False is still sent
        ' as a value, not NULL.
        scCommand.Parameters(15).Value = If(m_dCompanyEditDate.HasValue, CObj(m_dCompanyEditDate.Value), DBNull.Value)
        scCommand.Parameters(16).Value = If(m_decCompanyRebate.HasValue, CObj(m_decCompanyRebate.Value), DBNull.Value)
        scCommand.Parameters(17).Value = If(m_intGroupID.HasValue, CObj(m_intGroupID.Value), DBNull.Value)
        scCommand.Parameters(18).Value = If(m_strCompanyCreditDays, DBNull.Value)
        scCommand.Parameters(19).Value = If(m_blnCompanyRequiresOrderNo.HasValue, CObj(m_blnCompanyRequiresOrderNo.Value), DBNull.Value)
        scCommand.Parameters(20).Value = If(m_strCompanyEmailAddress, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_strCompanyFax, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_strCompanyTel, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_strCompanyCustomText3, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_strCompanyCustomText2, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_strCompanyCustomText1, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_strCompanyCustomText5, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_strCompanyCustomText4, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_dCompanyStandingOrderNoDate.HasValue, CObj(m_dCompanyStandingOrderNoDate.Value), DBNull.Value)
        scCommand.Parameters(29).Value = If(m_strCompanyStandingOrderNo, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_strCompanyNote, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_intHooksOnLoan.HasValue, CObj(m_intHooksOnLoan.Value), DBNull.Value)
        scCommand.Parameters(32).Value = If(m_strCompanyReferenceCode, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_decCompanyDiscount.HasValue, CObj(m_decCompanyDiscount.Value), DBNull.Value)
        scCommand.Parameters(34).Value = If(m_strCompanyOrderNote, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_strCompanySalesNote, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_strCompanyEntity, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_strCompanyPostcode, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_strCompanyContact, DBNull.Value)
        scCommand.Parameters(39).Value = If(m_blnCompanyIsSynch.HasValue, CObj(m_blnCompanyIsSynch.Value), DBNull.Value)
        scCommand.Parameters(40).Value = If(m_blnCompanyIsEnableCarton.HasValue, CObj(m_blnCompanyIsEnableCarton.Value), DBNull.Value)
        scCommand.Parameters(41).Value = If(m_intHQID.HasValue, CObj(m_intHQID.Value), DBNull.Value)
        scCommand.Parameters(42).Value = If(m_gCountryID.HasValue, CObj(m_gCountryID.Value), DBNull.Value)
        scCommand.Parameters(43).Value = If(m_blnExcludeExport.HasValue, CObj(m_blnExcludeExport.Value), DBNull.Value)
        scCommand.Parameters(44).Value = If(m_blnCompanyNotifyBackOrder.HasValue, CObj(m_blnCompanyNotifyBackOrder.Value), DBNull.Value)
        scCommand.Parameters(45).Value = If(m_blnCompanyReqCtnPacking.HasValue, CObj(m_blnCompanyReqCtnPacking.Value), DBNull.Value)
        scCommand.Parameters(46).Value = If(m_dCompanyModified.HasValue, CObj(m_dCompanyModified.Value), DBNull.Value)
        scCommand.Parameters(47).Value = If(m_blnCompanyEmailOnExport.HasValue, CObj(m_blnCompanyEmailOnExport.Value), DBNull.Value)
        scCommand.Parameters(48).Value = If(m_decCompanyMargin.HasValue, CObj(m_decCompanyMargin.Value), DBNull.Value)
        scCommand.Parameters(49).Value = If(m_strCompanyExoAccNo, DBNull.Value)
        scCommand.Parameters(50).Value = If(m_strCompanyConsumerKey, DBNull.Value)
        scCommand.Parameters(51).Value = If(m_strCompanyConsumerSecret, DBNull.Value)
        scCommand.Parameters(52).Value = If(m_strCompanyABN, DBNull.Value)
        scCommand.Parameters(53).Value = If(m_blnCompanyEnableBatchLot.HasValue, CObj(m_blnCompanyEnableBatchLot.Value), DBNull.Value)
        scCommand.Parameters(54).Value = If(m_intFreightCompanyID.HasValue, CObj(m_intFreightCompanyID.Value), DBNull.Value)
        scCommand.Parameters(55).Value = If(m_intSiteID.HasValue, CObj(m_intSiteID.Value), DBNull.Value)
        scCommand.Parameters(56).Value = If(m_strVendorNo, DBNull.Value)
        scCommand.Parameters(57).Value = If(m_strVendorName, DBNull.Value)
        scCommand.Parameters(58).Value = If(m_strSalesForceAccountSFID, DBNull.Value)
        scCommand.Parameters(59).Value = If(m_strSaleManager, DBNull.Value)
        scCommand.Parameters(60).Value = If(m_blnExcludeEmailInvoice.HasValue, CObj(m_blnExcludeEmailInvoice.Value), DBNull.Value)
        scCommand.Parameters(61).Value = If(m_strCompanyCurrencyCode, DBNull.Value)
        scCommand.Parameters(62).Value = If(m_blnIsDistributionCentre.HasValue, CObj(m_blnIsDistributionCentre.Value), DBNull.Value)
        scCommand.Parameters(63).Value = If(m_intPaymentTermID.HasValue, CObj(m_intPaymentTermID.Value), DBNull.Value)
        scCommand.Parameters(64).Value = If(m_intIncotermID.HasValue, CObj(m_intIncotermID.Value), DBNull.Value)
        ' The fuel levy mode is written directly, while the fuel levy cost that follows may be
        ' NULL.
        scCommand.Parameters(65).Value = If(m_intMinDeliveryDays.HasValue, CObj(m_intMinDeliveryDays.Value), DBNull.Value)
        scCommand.Parameters(66).Value = If(m_strIntegrationSystemCompanyID, DBNull.Value)
        ' The exclude-report flag is written directly, unlike the Nullable booleans around it, so
        ' it never becomes DBNull here.
        scCommand.Parameters(67).Value = m_blnCompanyExcludeReport
        scCommand.Parameters(68).Value = If(m_strCompanyDeliveryNote, DBNull.Value)
        scCommand.Parameters(69).Value = If(m_strCompanyShopKey, DBNull.Value)
        scCommand.Parameters(70).Value = If(m_strCompanyOpeningTime, DBNull.Value)
        scCommand.Parameters(71).Value = m_intFuelLevyMode
        scCommand.Parameters(72).Value = If(m_decFuelLevyCost.HasValue, CObj(m_decFuelLevyCost.Value), DBNull.Value)
        ' Index 73 is the last one set, so the command needs at least 74 parameters. Any extra
        ' parameters keep whatever values they held before.
        scCommand.Parameters(73).Value = If(m_strIntegrationSystemCompanySource, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the ID is read, so a delete needs no other field to be loaded. The command must hold at
    ''' least one parameter, or indexing Parameters(0) throws.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As Data.SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_intCompanyID
    End Sub

End Class
