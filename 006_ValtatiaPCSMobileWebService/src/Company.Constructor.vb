' Builds a Company object from one row of an SqlDataReader, and lets the class raise its
' INotifyPropertyChanged event. The constructor reads the reader's columns strictly by position, 0
' through 73, so the query that supplies the reader must select the tblCompany columns in exactly
' the order given in the column list inside the constructor. Columns that may hold database NULL
' are tested with IsDBNull and stored as Nothing or as an empty nullable. The remaining columns
' are converted directly. After every field is filled, the object is marked as not new, and
' RaisePropertyChanged fires PropertyChanged for a named property.
Imports System.Data.SqlClient

Partial Friend Class Company
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Declarations "

#End Region

#Region " Properties "

#End Region

#Region " Constructor/Destructor "

    ''' <summary>
    ''' The reader must already sit on a row, meaning Read has returned True, because every Item
    ''' call reads from the current row. Columns are read by ordinal, not by name, so adding,
    ''' removing or reordering a column in the query shifts every later field onto the wrong value.
    ''' That either throws during conversion or silently assigns mismatched data.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        '  tblCompany.CompanyID,
        '  tblCompany.SuburbID,                
        '  tblCompany.CompanyName,
        '  tblCompany.CompanyAddress,
        '  tblCompany.StateID,
        '  tblCompany.CompanyPricingLevel,
        '  tblCompany.CompanyInactive,
        '  tblCompany.CompanyWebsite,
        '  tblCompany.CompanyTruckRunNo,
        '  tblCompany.CompanyDeliveryPriority,
        '  tblCompany.CompanyTerminalNo,
        '  tblCompany.CompanyTypeID,
        '  tblCompany.CompanyCode,
        '  tblCompany.CompanyPostalAddress,
        '  tblCompany.CompanyStatus,
        '  tblCompany.CompanyEditDate,
        '  tblCompany.CompanyRebate,
        '  tblCompany.GroupID,
        '  tblCompany.CompanyCreditDays,
        '  tblCompany.CompanyRequiresOrderNo,
        '  tblCompany.CompanyEmailAddress,
        '  tblCompany.CompanyFax,
        '  tblCompany.CompanyTel,
        '  tblCompany.CompanyCustomText3,
        '  tblCompany.CompanyCustomText2,
        '  tblCompany.CompanyCustomText1,
        '  tblCompany.CompanyCustomText5,
        '  tblCompany.CompanyCustomText4,
        '  tblCompany.CompanyStandingOrderNoDate,
        '  tblCompany.CompanyStandingOrderNo, 
        '  tblCompany.CompanyNote, 
        '  tblCompany.HooksOnLoan,
        '  tblCompany.CompanyReferenceCode,
        '  tblCompany.CompanyDiscount,
        '  tblCompany.CompanyOrderNote,
        '  tblCompany.CompanySalesNote,
        '  tblCompany.CompanyEntity,
        '  tblCompany.CompanyPostcode,
        '  tblCompany.CompanyContact,
        '  tblCompany.CompanyIsSynch,
        '  tblCompany.CompanyIsEnableCarton,
        '  tblCompany.HQID,
        '  tblCompany.CountryID,
        '  tblCompany.ExcludeExport,
        '  tblCompany.CompanyNotifyBackOrder,
        '  tblCompany.CompanyReqCtnPacking,
        '  tblCompany.CompanyModified,
        '  tblCompany.CompanyEmailOnExport,
        '  tblCompany.CompanyMargin,
        '  tblCompany.CompanyExoAccNo,
        '  tblCompany.CompanyConsumerKey,
        '  tblCompany.CompanyConsumerSecret,
        '  tblCompany.CompanyABN,
        '  tblCompany.CompanyEnableBatchLot,
        '  tblCompany.FreightCompanyID,
        '  tblCompany.SiteID,
        '  tblCompany.VendorNo,
        '  tblCompany.VendorName,
        '  tblCompany.SalesForceAccountSFID,
        '  tblCompany.SaleManager,
        '  tblCompany.ExcludeEmailInvoice,
        '  tblCompany.CompanyCurrencyCode,
        '  tblCompany.IsDistributionCentre,
        '  tblCompany.PaymentTermID,
        '  tblCompany.IncotermID,
        '  tblCompany.MinDeliveryDays,
        '  tblCompany.IntegrationSystemCompanyID,
        '  tblCompany.CompanyExcludeReport,
        '  tblCompany.CompanyDeliveryNote,
        '  tblCompany.CompanyShopKey,
        '  tblCompany.CompanyOpeningTime,
        '  tblCompany.FuelLevyMode,
        '  tblCompany.FuelLevyCost,
        '  tblCompany.IntegrationSystemCompanySource

        m_intCompanyID = CType(drReader.Item(0), Integer)                            'CompanyID
        ' Columns 0 to 12 are converted with no IsDBNull test, so the query must return non-NULL
        ' values for all of them. A DBNull in any of these columns makes CType throw, and the
        ' constructor fails before the object exists.
        m_intSuburbID = CType(drReader.Item(1), Integer)                             'SuburbID
        m_strCompanyName = CType(drReader.Item(2), String)                        'CompanyName
        m_strCompanyAddress = CType(drReader.Item(3), String)                     'CompanyAddress
        m_intStateID = CType(drReader.Item(4), Integer)                              'StateID
        m_shtCompanyPricingLevel = CType(drReader.Item(5), Short)                   'CompanyPricingLevel
        m_blnCompanyInactive = CType(drReader.Item(6), Boolean)                   'CompanyInactive
        m_strCompanyWebsite = CType(drReader.Item(7), String)                     'CompanyWebsite
        m_intCompanyTruckRunNo = CType(drReader.Item(8), Integer)                   'CompanyTruckRunNo
        m_intCompanyDeliveryPriority = CType(drReader.Item(9), Integer)          'CompanyDeliveryPriority
        m_lngCompanyTerminalNo = CType(drReader.Item(10), Long)                      'CompanyTerminalNo
        m_shtCompanyTypeID = CType(drReader.Item(11), Short)                        'CompanyTypeID
        m_strCompanyCode = CType(drReader.Item(12), String)                       'CompanyCode
        ' For reference-type columns, the inner If yields either Nothing or the boxed column
        ' value. The outer CType to String then turns that into a String, so a NULL
        ' CompanyPostalAddress is stored as Nothing.
        m_strCompanyPostalAddress = CType(If(drReader.IsDBNull(13), Nothing, drReader.Item(13)), String)  'CompanyPostalAddress
        ' Value-type columns use a different pattern. CType(Nothing, Short?) types the first
        ' branch as Short?, and the second branch widens to Short?, so a NULL CompanyStatus gives
        ' a Short? with HasValue False. Writing a bare Nothing in the first branch would make If
        ' infer Short and store 0, hiding the NULL.
        m_shtCompanyStatus = If(drReader.IsDBNull(14), CType(Nothing, Short?), CType(drReader.Item(14), Short))  'CompanyStatus
        ' The same nullable pattern applies to dates. A NULL CompanyEditDate leaves the Date?
        ' empty instead of storing Date.MinValue, so readers of this field must check HasValue
        ' before using Value.
        m_dCompanyEditDate = If(drReader.IsDBNull(15), CType(Nothing, Date?), CType(drReader.Item(15), Date))    'CompanyEditDate
        m_decCompanyRebate = If(drReader.IsDBNull(16), CType(Nothing, Decimal?), CType(drReader.Item(16), Decimal))  'CompanyRebate
        m_intGroupID = If(drReader.IsDBNull(17), CType(Nothing, Integer?), CType(drReader.Item(17), Integer)) 'GroupID
        m_strCompanyCreditDays = CType(If(drReader.IsDBNull(18), Nothing, drReader.Item(18)), String)     'CompanyCreditDays
        m_blnCompanyRequiresOrderNo = If(drReader.IsDBNull(19), CType(Nothing, Boolean?), CType(drReader.Item(19), Boolean)) 'CompanyRequiresOrderNo
        m_strCompanyEmailAddress = CType(If(drReader.IsDBNull(20), Nothing, drReader.Item(20)), String)       'CompanyEmailAddress
        m_strCompanyFax = CType(If(drReader.IsDBNull(21), Nothing, drReader.Item(21)), String)            'CompanyFax
        m_strCompanyTel = CType(If(drReader.IsDBNull(22), Nothing, drReader.Item(22)), String)            'CompanyTel
        m_strCompanyCustomText3 = CType(If(drReader.IsDBNull(23), Nothing, drReader.Item(23)), String)      'CompanyCustomText3
        m_strCompanyCustomText2 = CType(If(drReader.IsDBNull(24), Nothing, drReader.Item(24)), String)      'CompanyCustomText2
        m_strCompanyCustomText1 = CType(If(drReader.IsDBNull(25), Nothing, drReader.Item(25)), String)      'CompanyCustomText1
        m_strCompanyCustomText5 = CType(If(drReader.IsDBNull(26), Nothing, drReader.Item(26)), String)      'CompanyCustomText5
        m_strCompanyCustomText4 = CType(If(drReader.IsDBNull(27), Nothing, drReader.Item(27)), String)      'CompanyCustomText4
        m_dCompanyStandingOrderNoDate = If(drReader.IsDBNull(28), CType(Nothing, Date?), CType(drReader.Item(28), Date))   'CompanyStandingOrderNoDate
        m_strCompanyStandingOrderNo = CType(If(drReader.IsDBNull(29), Nothing, drReader.Item(29)), String)    'CompanyStandingOrderNo
        m_strCompanyNote = CType(If(drReader.IsDBNull(30), Nothing, drReader.Item(30)), String)           'CompanyNote
        m_intHooksOnLoan = If(drReader.IsDBNull(31), CType(Nothing, Integer?), CType(drReader.Item(31), Integer)) 'HooksOnLoan
        m_strCompanyReferenceCode = CType(If(drReader.IsDBNull(32), Nothing, drReader.Item(32)), String)    'CompanyReferenceCode
        m_decCompanyDiscount = If(drReader.IsDBNull(33), CType(Nothing, Decimal?), CType(drReader.Item(33), Decimal)) 'CompanyDiscount
        m_strCompanyOrderNote = CType(If(drReader.IsDBNull(34), Nothing, drReader.Item(34)), String)      'CompanyOrderNote
        m_strCompanySalesNote = CType(If(drReader.IsDBNull(35), Nothing, drReader.Item(35)), String)      'CompanySalesNote
        m_strCompanyEntity = CType(If(drReader.IsDBNull(36), Nothing, drReader.Item(36)), String)        'CompanyEntity
        m_strCompanyPostcode = CType(If(drReader.IsDBNull(37), Nothing, drReader.Item(37)), String)       'CompanyPostcode
        m_strCompanyContact = CType(If(drReader.IsDBNull(38), Nothing, drReader.Item(38)), String)         'CompanyContact
        ' For Boolean? fields such as CompanyIsSynch, a NULL column gives an empty nullable, which
        ' is distinct from False. Code that treats the field as a plain Boolean must decide what
        ' an empty value means, because reading Value on an empty nullable throws.
        m_blnCompanyIsSynch = If(drReader.IsDBNull(39), CType(Nothing, Boolean?), CType(drReader.Item(39), Boolean))    'CompanyIsSynch
        m_blnCompanyIsEnableCarton = If(drReader.IsDBNull(40), CType(Nothing, Boolean?), CType(drReader.Item(40), Boolean))  'CompanyIsEnableCarton
        m_intHQID = If(drReader.IsDBNull(41), CType(Nothing, Integer?), CType(drReader.Item(41), Integer))     'HQID
        ' CountryID is unboxed to Guid. Unlike the numeric conversions, CType from Object to a
        ' structure like Guid does not convert between types, so column 42 must hold a Guid value
        ' or the cast throws.
        m_gCountryID = If(drReader.IsDBNull(42), CType(Nothing, Guid?), CType(drReader.Item(42), Guid))    'CountryID
        m_blnExcludeExport = If(drReader.IsDBNull(43), CType(Nothing, Boolean?), CType(drReader.Item(43), Boolean))    'ExcludeExport
        m_blnCompanyNotifyBackOrder = If(drReader.IsDBNull(44), CType(Nothing, Boolean?), CType(drReader.Item(44), Boolean))  'CompanyNotifyBackOrder
        m_blnCompanyReqCtnPacking = If(drReader.IsDBNull(45), CType(Nothing, Boolean?), CType(drReader.Item(45), Boolean))  'CompanyReqCtnPacking
        m_dCompanyModified = If(drReader.IsDBNull(46), CType(Nothing, Date?), CType(drReader.Item(46), Date)) 'CompanyModified
        m_blnCompanyEmailOnExport = If(drReader.IsDBNull(47), CType(Nothing, Boolean?), CType(drReader.Item(47), Boolean)) 'CompanyEmailOnExport
        m_decCompanyMargin = If(drReader.IsDBNull(48), CType(Nothing, Decimal?), CType(drReader.Item(48), Decimal))   'CompanyMargin
        m_strCompanyExoAccNo = CType(If(drReader.IsDBNull(49), Nothing, drReader.Item(49)), String)       'CompanyExoAccNo
        m_strCompanyConsumerKey = CType(If(drReader.IsDBNull(50), Nothing, drReader.Item(50)), String)     'CompanyConsumerKey
        m_strCompanyConsumerSecret = CType(If(drReader.IsDBNull(51), Nothing, drReader.Item(51)), String)  'CompanyConsumerSecret
        m_strCompanyABN = CType(If(drReader.IsDBNull(52), Nothing, drReader.Item(52)), String)             'CompanyABN
        m_blnCompanyEnableBatchLot = If(drReader.IsDBNull(53), CType(Nothing, Boolean?), CType(drReader.Item(53), Boolean))  'CompanyEnableBatchLot
        m_intFreightCompanyID = If(drReader.IsDBNull(54), CType(Nothing, Integer?), CType(drReader.Item(54), Integer)) 'FreightCompanyID
        m_intSiteID = If(drReader.IsDBNull(55), CType(Nothing, Integer?), CType(drReader.Item(55), Integer))  'SiteID
        m_strVendorNo = CType(If(drReader.IsDBNull(56), Nothing, drReader.Item(56)), String)   'VendorNo
        m_strVendorName = CType(If(drReader.IsDBNull(57), Nothing, drReader.Item(57)), String)    'VendorName
        m_strSalesForceAccountSFID = CType(If(drReader.IsDBNull(58), Nothing, drReader.Item(58)), String)    'SalesForceAccountSFID
        m_strSaleManager = CType(If(drReader.IsDBNull(59), Nothing, drReader.Item(59)), String) 'SaleManager
        m_blnExcludeEmailInvoice = If(drReader.IsDBNull(60), CType(Nothing, Boolean?), CType(drReader.Item(60), Boolean))    'ExcludeEmailInvoice
        m_strCompanyCurrencyCode = CType(If(drReader.IsDBNull(61), Nothing, drReader.Item(61)), String)    'CompanyCurrencyCode
        m_blnIsDistributionCentre = If(drReader.IsDBNull(62), CType(Nothing, Boolean?), CType(drReader.Item(62), Boolean))    'IsDistributionCentre
        m_intPaymentTermID = If(drReader.IsDBNull(63), CType(Nothing, Integer?), CType(drReader.Item(63), Integer))  'PaymentTermID
        m_intIncotermID = If(drReader.IsDBNull(64), CType(Nothing, Integer?), CType(drReader.Item(64), Integer))  'IncotermID
        m_intMinDeliveryDays = If(drReader.IsDBNull(65), CType(Nothing, Integer?), CType(drReader.Item(65), Integer))  'MinDeliveryDays
        m_strIntegrationSystemCompanyID = CType(If(drReader.IsDBNull(66), Nothing, drReader.Item(66)), String) 'IntegrationSystemCompanyID
        ' CompanyExcludeReport has no IsDBNull test, unlike the nullable columns around it. Column
        ' 67 must therefore be non-NULL in the result set, and a NULL there throws during
        ' construction.
        m_blnCompanyExcludeReport = CType(drReader.Item(67), Boolean) 'CompanyExcludeReport
        m_strCompanyDeliveryNote = CType(If(drReader.IsDBNull(68), Nothing, drReader.Item(68)), String)  'CompanyDeliveryNote
        m_strCompanyShopKey = CType(If(drReader.IsDBNull(69), Nothing, drReader.Item(69)), String)  'CompanyShopKey
        m_strCompanyOpeningTime = CType(If(drReader.IsDBNull(70), Nothing, drReader.Item(70)), String)  'CompanyOpeningTime
        ' FuelLevyMode is likewise read without a NULL test into a plain Integer, while
        ' FuelLevyCost on the next line is nullable. A NULL in column 71 throws here, but a NULL
        ' in column 72 just leaves the Decimal? empty.
        m_intFuelLevyMode = CType(drReader.Item(71), Integer) 'FuelLevyMode
        m_decFuelLevyCost = If(drReader.IsDBNull(72), CType(Nothing, Decimal?), CType(drReader.Item(72), Decimal))  'FuelLevyCost
        ' Column 73 is the highest ordinal read, so the reader must expose at least 74 columns. If
        ' fewer are returned, Item(73) throws. Any extra columns after it are ignored.
        m_strIntegrationSystemCompanySource = CType(If(drReader.IsDBNull(73), Nothing, drReader.Item(73)), String) 'IntegrationSystemCompanySource
        ' A record read from the table is not new, so Save updates it.
        m_blnIsNew = False
    End Sub
#End Region

#Region " Methods "

    ''' <summary>
    ''' Wraps the event so callers only supply a property name. A new PropertyChangedEventArgs is
    ''' built on each call, with this object as sender. RaiseEvent does nothing when no handler is
    ''' attached, so the call has no effect before any listener subscribes. Under the
    ''' INotifyPropertyChanged convention, a Nothing name tells listeners that all properties
    ''' changed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

End Class
