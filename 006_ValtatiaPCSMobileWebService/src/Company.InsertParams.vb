' Copies the fields of a Company instance into the parameters of an already prepared SqlCommand
' for an insert. SetParamsInsert addresses parameters purely by position, so it relies on the
' command having been built elsewhere with at least 73 parameters in this same order, and it adds
' none itself. Fields that may be absent become DBNull.Value so the database receives NULL, while
' the remaining fields are written as they stand. The method only fills values and leaves
' executing the command to the caller.
Imports System.Data.SqlClient

Partial Friend Class Company
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Call this after the command's parameter collection is populated and before execution. An
    ''' index past the end of the collection makes the indexer throw. A parameter list in a
    ''' different order would put values in the wrong columns without any error, because nothing
    ''' here checks parameter names or types.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        'Initialize Data File Column
        scCommand.Parameters(0).Value = m_intSuburbID
        scCommand.Parameters(1).Value = m_strCompanyName
        scCommand.Parameters(2).Value = m_strCompanyAddress
        scCommand.Parameters(3).Value = m_intStateID
        scCommand.Parameters(4).Value = m_shtCompanyPricingLevel
        scCommand.Parameters(5).Value = m_blnCompanyInactive
        scCommand.Parameters(6).Value = m_strCompanyWebsite
        scCommand.Parameters(7).Value = m_intCompanyTruckRunNo
        scCommand.Parameters(8).Value = m_intCompanyDeliveryPriority
        scCommand.Parameters(9).Value = m_lngCompanyTerminalNo
        scCommand.Parameters(10).Value = m_shtCompanyTypeID
        scCommand.Parameters(11).Value = m_strCompanyCode
        ' Reference-type fields use an Is Nothing test, and Nothing becomes DBNull.Value so the
        ' parameter sends NULL. The CType to Object gives both branches of the If operator a
        ' common type, because String and DBNull share no type other than Object.
        scCommand.Parameters(12).Value = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CType(m_strCompanyPostalAddress, Object))
        ' Nullable fields use HasValue instead. With a value, boxing the Nullable yields the
        ' underlying value, so a rebate of 2.5 goes out as Decimal 2.5. Without a value,
        ' DBNull.Value is sent. These two patterns repeat through index 72.
        scCommand.Parameters(13).Value = If(m_shtCompanyStatus.HasValue, CType(m_shtCompanyStatus, Object), DBNull.Value)
        scCommand.Parameters(14).Value = If(m_dCompanyEditDate.HasValue, CType(m_dCompanyEditDate, Object), DBNull.Value)
        scCommand.Parameters(15).Value = If(m_decCompanyRebate.HasValue, CType(m_decCompanyRebate, Object), DBNull.Value)
        scCommand.Parameters(16).Value = If(m_intGroupID.HasValue, CType(m_intGroupID, Object), DBNull.Value)
        scCommand.Parameters(17).Value = If(m_strCompanyCreditDays Is Nothing, DBNull.Value, CType(m_strCompanyCreditDays, Object))
        scCommand.Parameters(18).Value = If(m_blnCompanyRequiresOrderNo.HasValue, CType(m_blnCompanyRequiresOrderNo, Object), DBNull.Value)
        scCommand.Parameters(19).Value = If(m_strCompanyEmailAddress Is Nothing, DBNull.Value, CType(m_strCompanyEmailAddress, Object))
        scCommand.Parameters(20).Value = If(m_strCompanyFax Is Nothing, DBNull.Value, CType(m_strCompanyFax, Object))
        scCommand.Parameters(21).Value = If(m_strCompanyTel Is Nothing, DBNull.Value, CType(m_strCompanyTel, Object))
        scCommand.Parameters(22).Value = If(m_strCompanyCustomText3 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText3, Object))
        scCommand.Parameters(23).Value = If(m_strCompanyCustomText2 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText2, Object))
        scCommand.Parameters(24).Value = If(m_strCompanyCustomText1 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText1, Object))
        scCommand.Parameters(25).Value = If(m_strCompanyCustomText5 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText5, Object))
        scCommand.Parameters(26).Value = If(m_strCompanyCustomText4 Is Nothing, DBNull.Value, CType(m_strCompanyCustomText4, Object))
        ' Dates follow the Nullable pattern, so an unset standing order date reaches the database
        ' as NULL.
        scCommand.Parameters(27).Value = If(m_dCompanyStandingOrderNoDate.HasValue, CType(m_dCompanyStandingOrderNoDate, Object), DBNull.Value)
        scCommand.Parameters(28).Value = If(m_strCompanyStandingOrderNo Is Nothing, DBNull.Value, CType(m_strCompanyStandingOrderNo, Object))
        scCommand.Parameters(29).Value = If(m_strCompanyNote Is Nothing, DBNull.Value, CType(m_strCompanyNote, Object))
        scCommand.Parameters(30).Value = If(m_intHooksOnLoan.HasValue, CType(m_intHooksOnLoan, Object), DBNull.Value)
        scCommand.Parameters(31).Value = If(m_strCompanyReferenceCode Is Nothing, DBNull.Value, CType(m_strCompanyReferenceCode, Object))
        ' Discount, and margin at index 47, are handled the same way. A value of zero still
        ' HasValue, so it is sent as 0, not NULL.
        scCommand.Parameters(32).Value = If(m_decCompanyDiscount.HasValue, CType(m_decCompanyDiscount, Object), DBNull.Value)
        scCommand.Parameters(33).Value = If(m_strCompanyOrderNote Is Nothing, DBNull.Value, CType(m_strCompanyOrderNote, Object))
        scCommand.Parameters(34).Value = If(m_strCompanySalesNote Is Nothing, DBNull.Value, CType(m_strCompanySalesNote, Object))
        scCommand.Parameters(35).Value = If(m_strCompanyEntity Is Nothing, DBNull.Value, CType(m_strCompanyEntity, Object))
        scCommand.Parameters(36).Value = If(m_strCompanyPostcode Is Nothing, DBNull.Value, CType(m_strCompanyPostcode, Object))
        scCommand.Parameters(37).Value = If(m_strCompanyContact Is Nothing, DBNull.Value, CType(m_strCompanyContact, Object))
        scCommand.Parameters(38).Value = If(m_blnCompanyIsSynch.HasValue, CType(m_blnCompanyIsSynch, Object), DBNull.Value)
        scCommand.Parameters(39).Value = If(m_blnCompanyIsEnableCarton.HasValue, CType(m_blnCompanyIsEnableCarton, Object), DBNull.Value)
        scCommand.Parameters(40).Value = If(m_intHQID.HasValue, CType(m_intHQID, Object), DBNull.Value)
        ' Country follows the same Nullable pattern as the IDs around it. An unset value sends
        ' NULL, not the default value of the underlying type.
        scCommand.Parameters(41).Value = If(m_gCountryID.HasValue, CType(m_gCountryID, Object), DBNull.Value)
        scCommand.Parameters(42).Value = If(m_blnExcludeExport.HasValue, CType(m_blnExcludeExport, Object), DBNull.Value)
        scCommand.Parameters(43).Value = If(m_blnCompanyNotifyBackOrder.HasValue, CType(m_blnCompanyNotifyBackOrder, Object), DBNull.Value)
        scCommand.Parameters(44).Value = If(m_blnCompanyReqCtnPacking.HasValue, CType(m_blnCompanyReqCtnPacking, Object), DBNull.Value)
        scCommand.Parameters(45).Value = If(m_dCompanyModified.HasValue, CType(m_dCompanyModified, Object), DBNull.Value)
        scCommand.Parameters(46).Value = If(m_blnCompanyEmailOnExport.HasValue, CType(m_blnCompanyEmailOnExport, Object), DBNull.Value)
        scCommand.Parameters(47).Value = If(m_decCompanyMargin.HasValue, CType(m_decCompanyMargin, Object), DBNull.Value)
        scCommand.Parameters(48).Value = If(m_strCompanyExoAccNo Is Nothing, DBNull.Value, CType(m_strCompanyExoAccNo, Object))
        scCommand.Parameters(49).Value = If(m_strCompanyConsumerKey Is Nothing, DBNull.Value, CType(m_strCompanyConsumerKey, Object))
        scCommand.Parameters(50).Value = If(m_strCompanyConsumerSecret Is Nothing, DBNull.Value, CType(m_strCompanyConsumerSecret, Object))
        scCommand.Parameters(51).Value = If(m_strCompanyABN Is Nothing, DBNull.Value, CType(m_strCompanyABN, Object))
        scCommand.Parameters(52).Value = If(m_blnCompanyEnableBatchLot.HasValue, CType(m_blnCompanyEnableBatchLot, Object), DBNull.Value)
        scCommand.Parameters(53).Value = If(m_intFreightCompanyID.HasValue, CType(m_intFreightCompanyID, Object), DBNull.Value)
        scCommand.Parameters(54).Value = If(m_intSiteID.HasValue, CType(m_intSiteID, Object), DBNull.Value)
        scCommand.Parameters(55).Value = If(m_strVendorNo Is Nothing, DBNull.Value, CType(m_strVendorNo, Object))
        scCommand.Parameters(56).Value = If(m_strVendorName Is Nothing, DBNull.Value, CType(m_strVendorName, Object))
        scCommand.Parameters(57).Value = If(m_strSalesForceAccountSFID Is Nothing, DBNull.Value, CType(m_strSalesForceAccountSFID, Object))
        scCommand.Parameters(58).Value = If(m_strSaleManager Is Nothing, DBNull.Value, CType(m_strSaleManager, Object))
        scCommand.Parameters(59).Value = If(m_blnExcludeEmailInvoice.HasValue, CType(m_blnExcludeEmailInvoice, Object), DBNull.Value)
        scCommand.Parameters(60).Value = If(m_strCompanyCurrencyCode Is Nothing, DBNull.Value, CType(m_strCompanyCurrencyCode, Object))
        scCommand.Parameters(61).Value = If(m_blnIsDistributionCentre.HasValue, CType(m_blnIsDistributionCentre, Object), DBNull.Value)
        scCommand.Parameters(62).Value = If(m_intPaymentTermID.HasValue, CType(m_intPaymentTermID, Object), DBNull.Value)
        scCommand.Parameters(63).Value = If(m_intIncotermID.HasValue, CType(m_intIncotermID, Object), DBNull.Value)
        scCommand.Parameters(64).Value = If(m_intMinDeliveryDays.HasValue, CType(m_intMinDeliveryDays, Object), DBNull.Value)
        scCommand.Parameters(65).Value = If(m_strIntegrationSystemCompanyID Is Nothing, DBNull.Value, CType(m_strIntegrationSystemCompanyID, Object))
        ' Like the first twelve fields, this one skips the Nothing and HasValue checks, so its
        ' value reaches the parameter unchanged. It breaks the run of NULL-mapped assignments
        ' around it.
        scCommand.Parameters(66).Value = m_blnCompanyExcludeReport
        scCommand.Parameters(67).Value = If(m_strCompanyDeliveryNote Is Nothing, DBNull.Value, CType(m_strCompanyDeliveryNote, Object))
        scCommand.Parameters(68).Value = If(m_strCompanyShopKey Is Nothing, DBNull.Value, CType(m_strCompanyShopKey, Object))
        scCommand.Parameters(69).Value = If(m_strCompanyOpeningTime Is Nothing, DBNull.Value, CType(m_strCompanyOpeningTime, Object))
        ' Also assigned directly, while the neighbouring fuel levy cost at index 71 maps a missing
        ' value to NULL.
        scCommand.Parameters(70).Value = m_intFuelLevyMode
        scCommand.Parameters(71).Value = If(m_decFuelLevyCost.HasValue, CType(m_decFuelLevyCost, Object), DBNull.Value)
        ' Index 72 is the last parameter touched, which is why the command needs at least 73
        ' entries. Any parameters beyond it keep whatever values they already had.
        scCommand.Parameters(72).Value = If(m_strIntegrationSystemCompanySource Is Nothing, DBNull.Value, CType(m_strIntegrationSystemCompanySource, Object))
    End Sub
End Class
