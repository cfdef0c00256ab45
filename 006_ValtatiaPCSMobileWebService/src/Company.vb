' Holds one company record as a set of properties, each backed by a private field, so the record
' can be edited in memory and watched through data binding. Every setter first compares the
' incoming value with the stored one through Object.Equals and returns without any effect when
' they match. Otherwise it stores the value, sets m_blnIsDirty (for every property except
' CompanyID), and then calls RaisePropertyChanged with the property's name. The two private flags
' hold the record-wide state: m_blnIsDirty goes from False to True on the first real edit, and
' m_blnIsNew starts as True. Because the field is written before the notification, a
' PropertyChanged handler reading the property back gets the new value.
Imports System.ComponentModel

Partial Friend Class Company
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Listeners subscribe here through INotifyPropertyChanged. The notification carries only a
    ''' property name, so a listener must read the property back to learn the new value. No setter
    ''' raises it when the assigned value equals the stored one, so repeatedly assigning the same
    ''' value produces no event traffic at all.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A Const in Visual Basic is implicitly Shared, so this is read as Company.SQLTIMEOUT without
    ''' an instance. Its value is fixed at compile time and copied into every place that reads it,
    ''' so changing it takes effect only after those places are rebuilt.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#Region " Public Properties "

    ''' <summary>
    ''' Backing field for the record key. Like every Integer field here, it holds 0 until something
    ''' assigns it.
    ''' </summary>
    Private m_intCompanyID As Integer
    ''' <summary>
    ''' This is the only setter that leaves m_blnIsDirty untouched, so assigning a key raises a
    ''' notification but does not count as an edit. Example: on a fresh instance, setting CompanyID
    ''' to 42 moves the field from 0 to 42 and raises PropertyChanged, yet m_blnIsDirty stays False.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal Value As Integer)
            ' Object.Equals boxes both Integer values and compares them by value, so assigning the
            ' ID already held skips the whole block.
            If Not Object.Equals(m_intCompanyID, Value) Then
                m_intCompanyID = Value
                ' The name is passed as a string literal, so renaming the property without editing
                ' this string would make listeners receive a name that no longer matches any
                ' property.
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Private m_intSuburbID As Integer
    ''' <summary>
    ''' The field defaults to 0, so on a new object an assignment of 0 matches the default.
    ''' Object.Equals returns True, the field is left alone, m_blnIsDirty stays False and no event
    ''' fires.
    ''' </summary>
    Public Property SuburbID() As Integer
        Get
            Return m_intSuburbID
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(m_intSuburbID, Value) Then
                m_intSuburbID = Value
                ' The dirty flag is set before the notification, so a handler that inspects the
                ' record during PropertyChanged already sees it as changed.
                m_blnIsDirty = True
                RaisePropertyChanged("SuburbID")
            End If
        End Set
    End Property

    Private m_strCompanyName As String
    ''' <summary>
    ''' String fields start as Nothing. Object.Equals treats Nothing and an empty string as
    ''' different, so assigning "" to a name never set marks the record dirty and raises an event,
    ''' while assigning Nothing again does neither.
    ''' </summary>
    Public Property CompanyName() As String
        Get
            Return m_strCompanyName
        End Get
        Set(ByVal Value As String)
            ' Strings are compared by content, case and every character counting. Changing "abc"
            ' to "ABC", or adding a trailing space, is treated as an edit.
            If Not Object.Equals(m_strCompanyName, Value) Then
                m_strCompanyName = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyName")
            End If
        End Set
    End Property

    Private m_strCompanyAddress As String
    ''' <summary>
    ''' No trimming or format check is applied; the text is stored exactly as given, including
    ''' leading or trailing whitespace.
    ''' </summary>
    Public Property CompanyAddress() As String
        Get
            Return m_strCompanyAddress
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyAddress, Value) Then
                m_strCompanyAddress = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAddress")
            End If
        End Set
    End Property

    Private m_intStateID As Integer
    ''' <summary>
    ''' Like SuburbID, this is a plain Integer, so the setter cannot tell an unassigned state from
    ''' an explicit 0.
    ''' </summary>
    Public Property StateID() As Integer
        Get
            Return m_intStateID
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(m_intStateID, Value) Then
                m_intStateID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("StateID")
            End If
        End Set
    End Property

    Private m_shtCompanyPricingLevel As Short
    ''' <summary>
    ''' Short is 16-bit, so only -32768 to 32767 fit. With Option Strict on, passing an Integer
    ''' needs an explicit conversion; with it off, an out-of-range value throws OverflowException at
    ''' the implicit conversion before the setter runs.
    ''' </summary>
    Public Property CompanyPricingLevel() As Short
        Get
            Return m_shtCompanyPricingLevel
        End Get
        Set(ByVal Value As Short)
            If Not Object.Equals(m_shtCompanyPricingLevel, Value) Then
                m_shtCompanyPricingLevel = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPricingLevel")
            End If
        End Set
    End Property

    Private m_blnCompanyInactive As Boolean
    ''' <summary>
    ''' A non-nullable Boolean that reads False until set. Assigning False first therefore causes no
    ''' event and no dirty mark, and the property cannot represent an unknown state the way the
    ''' nullable flags below can.
    ''' </summary>
    Public Property CompanyInactive() As Boolean
        Get
            Return m_blnCompanyInactive
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(m_blnCompanyInactive, Value) Then
                m_blnCompanyInactive = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyInactive")
            End If
        End Set
    End Property

    Private m_strCompanyWebsite As String
    ''' <summary>
    ''' Any string is accepted, including one that is not a well-formed address; the setter only
    ''' compares and stores.
    ''' </summary>
    Public Property CompanyWebsite() As String
        Get
            Return m_strCompanyWebsite
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyWebsite, Value) Then
                m_strCompanyWebsite = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyWebsite")
            End If
        End Set
    End Property

    Private m_intCompanyTruckRunNo As Integer
    ''' <summary>
    ''' Stored as a plain Integer with no range or uniqueness rule, so two records may hold the same
    ''' number and negative values are kept.
    ''' </summary>
    Public Property CompanyTruckRunNo() As Integer
        Get
            Return m_intCompanyTruckRunNo
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(m_intCompanyTruckRunNo, Value) Then
                m_intCompanyTruckRunNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTruckRunNo")
            End If
        End Set
    End Property

    Private m_intCompanyDeliveryPriority As Integer
    ''' <summary>
    ''' There is no range or ordering rule on this value; any Integer, including negatives and 0, is
    ''' stored and compared like the other numeric fields.
    ''' </summary>
    Public Property CompanyDeliveryPriority() As Integer
        Get
            Return m_intCompanyDeliveryPriority
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(m_intCompanyDeliveryPriority, Value) Then
                m_intCompanyDeliveryPriority = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDeliveryPriority")
            End If
        End Set
    End Property

    Private m_lngCompanyTerminalNo As Long
    ''' <summary>
    ''' Held as a 64-bit Long, unlike the other numeric fields, which are 32-bit Integer or 16-bit
    ''' Short. Values beyond the Integer range therefore fit here without overflow.
    ''' </summary>
    Public Property CompanyTerminalNo() As Long
        Get
            Return m_lngCompanyTerminalNo
        End Get
        Set(ByVal Value As Long)
            If Not Object.Equals(m_lngCompanyTerminalNo, Value) Then
                m_lngCompanyTerminalNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTerminalNo")
            End If
        End Set
    End Property

    Private m_shtCompanyTypeID As Short
    ''' <summary>
    ''' This is a second Short field with the same 16-bit range as CompanyPricingLevel, and likewise
    ''' defaults to 0.
    ''' </summary>
    Public Property CompanyTypeID() As Short
        Get
            Return m_shtCompanyTypeID
        End Get
        Set(ByVal Value As Short)
            If Not Object.Equals(m_shtCompanyTypeID, Value) Then
                m_shtCompanyTypeID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTypeID")
            End If
        End Set
    End Property

    Private m_strCompanyCode As String
    ''' <summary>
    ''' Comparison is case-sensitive, so recasing a code counts as a change even if other code
    ''' compares codes without regard to case.
    ''' </summary>
    Public Property CompanyCode() As String
        Get
            Return m_strCompanyCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCode, Value) Then
                m_strCompanyCode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCode")
            End If
        End Set
    End Property

    Private m_strCompanyPostalAddress As String
    Public Property CompanyPostalAddress() As String
        Get
            Return m_strCompanyPostalAddress
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyPostalAddress, Value) Then
                m_strCompanyPostalAddress = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostalAddress")
            End If
        End Set
    End Property

    Private m_shtCompanyStatus As Nullable(Of Short)
    ''' <summary>
    ''' Nullable value. When it has no value, boxing yields Nothing, and Object.Equals(Nothing,
    ''' Nothing) is True, so clearing an already empty status does nothing. Moving between Nothing
    ''' and any number, 0 included, counts as a change.
    ''' </summary>
    Public Property CompanyStatus() As Nullable(Of Short)
        Get
            Return m_shtCompanyStatus
        End Get
        Set(ByVal Value As Nullable(Of Short))
            If Not Object.Equals(m_shtCompanyStatus, Value) Then
                m_shtCompanyStatus = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStatus")
            End If
        End Set
    End Property

    Private m_dCompanyEditDate As Nullable(Of Date)
    ''' <summary>
    ''' Date equality compares ticks only, so an assignment whose ticks match the stored value but
    ''' whose Kind differs (Local versus Utc) is treated as no change, and the stored Kind is kept.
    ''' A difference of even one tick counts as an edit.
    ''' </summary>
    Public Property CompanyEditDate() As Nullable(Of Date)
        Get
            Return m_dCompanyEditDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If Not Object.Equals(m_dCompanyEditDate, Value) Then
                m_dCompanyEditDate = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEditDate")
            End If
        End Set
    End Property

    Private m_decCompanyRebate As Nullable(Of Decimal)
    ''' <summary>
    ''' Decimal equality is numeric, so replacing 5.0 with 5.00 is seen as no change; the setter
    ''' exits and the stored value keeps its original scale of one decimal place.
    ''' </summary>
    Public Property CompanyRebate() As Nullable(Of Decimal)
        Get
            Return m_decCompanyRebate
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(m_decCompanyRebate, Value) Then
                m_decCompanyRebate = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRebate")
            End If
        End Set
    End Property

    Private m_intGroupID As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable key with no check that a matching group exists. Nothing and 0 are distinct, so
    ''' switching between them marks the record dirty.
    ''' </summary>
    Public Property GroupID() As Nullable(Of Integer)
        Get
            Return m_intGroupID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intGroupID, Value) Then
                m_intGroupID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("GroupID")
            End If
        End Set
    End Property

    Private m_strCompanyCreditDays As String
    ''' <summary>
    ''' Held as text, so no numeric range is enforced. A value such as "30" and one such as " 30"
    ''' are different strings and replacing one with the other counts as an edit.
    ''' </summary>
    Public Property CompanyCreditDays() As String
        Get
            Return m_strCompanyCreditDays
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCreditDays, Value) Then
                m_strCompanyCreditDays = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCreditDays")
            End If
        End Set
    End Property

    Private m_blnCompanyRequiresOrderNo As Nullable(Of Boolean)
    ''' <summary>
    ''' Three states: Nothing, True and False. A change from Nothing to False is an edit, because a
    ''' boxed False does not equal Nothing, so callers that read Nothing as False still see the
    ''' record become dirty.
    ''' </summary>
    Public Property CompanyRequiresOrderNo() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyRequiresOrderNo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyRequiresOrderNo, Value) Then
                m_blnCompanyRequiresOrderNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyRequiresOrderNo")
            End If
        End Set
    End Property

    Private m_strCompanyEmailAddress As String
    ''' <summary>
    ''' No address format is checked; the value is stored and compared as plain text.
    ''' </summary>
    Public Property CompanyEmailAddress() As String
        Get
            Return m_strCompanyEmailAddress
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyEmailAddress, Value) Then
                m_strCompanyEmailAddress = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailAddress")
            End If
        End Set
    End Property

    Private m_strCompanyFax As String
    Public Property CompanyFax() As String
        Get
            Return m_strCompanyFax
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyFax, Value) Then
                m_strCompanyFax = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyFax")
            End If
        End Set
    End Property

    Private m_strCompanyTel As String
    Public Property CompanyTel() As String
        Get
            Return m_strCompanyTel
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyTel, Value) Then
                m_strCompanyTel = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyTel")
            End If
        End Set
    End Property

    Private m_strCompanyCustomText3 As String
    ''' <summary>
    ''' The five custom text properties are independent, each with its own field and notification
    ''' name. Their declaration order (3, 2, 1, 5, 4) has no effect on behaviour.
    ''' </summary>
    Public Property CompanyCustomText3() As String
        Get
            Return m_strCompanyCustomText3
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCustomText3, Value) Then
                m_strCompanyCustomText3 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText3")
            End If
        End Set
    End Property

    Private m_strCompanyCustomText2 As String
    Public Property CompanyCustomText2() As String
        Get
            Return m_strCompanyCustomText2
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCustomText2, Value) Then
                m_strCompanyCustomText2 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText2")
            End If
        End Set
    End Property

    Private m_strCompanyCustomText1 As String
    Public Property CompanyCustomText1() As String
        Get
            Return m_strCompanyCustomText1
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCustomText1, Value) Then
                m_strCompanyCustomText1 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText1")
            End If
        End Set
    End Property

    Private m_strCompanyCustomText5 As String
    Public Property CompanyCustomText5() As String
        Get
            Return m_strCompanyCustomText5
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCustomText5, Value) Then
                m_strCompanyCustomText5 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText5")
            End If
        End Set
    End Property

    Private m_strCompanyCustomText4 As String
    Public Property CompanyCustomText4() As String
        Get
            Return m_strCompanyCustomText4
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCustomText4, Value) Then
                m_strCompanyCustomText4 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCustomText4")
            End If
        End Set
    End Property

    Private m_dCompanyStandingOrderNoDate As Nullable(Of Date)
    ''' <summary>
    ''' This date and CompanyStandingOrderNo are set independently; nothing here clears one when the
    ''' other changes, so they can disagree.
    ''' </summary>
    Public Property CompanyStandingOrderNoDate() As Nullable(Of Date)
        Get
            Return m_dCompanyStandingOrderNoDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If Not Object.Equals(m_dCompanyStandingOrderNoDate, Value) Then
                m_dCompanyStandingOrderNoDate = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNoDate")
            End If
        End Set
    End Property

    Private m_strCompanyStandingOrderNo As String
    Public Property CompanyStandingOrderNo() As String
        Get
            Return m_strCompanyStandingOrderNo
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyStandingOrderNo, Value) Then
                m_strCompanyStandingOrderNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyStandingOrderNo")
            End If
        End Set
    End Property

    Private m_strCompanyNote As String
    Public Property CompanyNote() As String
        Get
            Return m_strCompanyNote
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyNote, Value) Then
                m_strCompanyNote = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNote")
            End If
        End Set
    End Property

    Private m_intHooksOnLoan As Nullable(Of Integer)
    ''' <summary>
    ''' No range check is made, so a negative count is stored as given. Nothing and 0 are distinct
    ''' states, and moving between them is an edit.
    ''' </summary>
    Public Property HooksOnLoan() As Nullable(Of Integer)
        Get
            Return m_intHooksOnLoan
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intHooksOnLoan, Value) Then
                m_intHooksOnLoan = Value
                m_blnIsDirty = True
                RaisePropertyChanged("HooksOnLoan")
            End If
        End Set
    End Property

    Private m_strCompanyReferenceCode As String
    Public Property CompanyReferenceCode() As String
        Get
            Return m_strCompanyReferenceCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyReferenceCode, Value) Then
                m_strCompanyReferenceCode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReferenceCode")
            End If
        End Set
    End Property

    Private m_decCompanyDiscount As Nullable(Of Decimal)
    ''' <summary>
    ''' There is no bound here, so any Decimal, including negative or very large values, is stored.
    ''' Equality follows the same numeric rule as CompanyRebate, so 10 and 10.00 compare equal.
    ''' </summary>
    Public Property CompanyDiscount() As Nullable(Of Decimal)
        Get
            Return m_decCompanyDiscount
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(m_decCompanyDiscount, Value) Then
                m_decCompanyDiscount = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDiscount")
            End If
        End Set
    End Property

    Private m_strCompanyOrderNote As String
    Public Property CompanyOrderNote() As String
        Get
            Return m_strCompanyOrderNote
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyOrderNote, Value) Then
                m_strCompanyOrderNote = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOrderNote")
            End If
        End Set
    End Property

    Private m_strCompanySalesNote As String
    Public Property CompanySalesNote() As String
        Get
            Return m_strCompanySalesNote
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanySalesNote, Value) Then
                m_strCompanySalesNote = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanySalesNote")
            End If
        End Set
    End Property

    Private m_strCompanyEntity As String
    Public Property CompanyEntity() As String
        Get
            Return m_strCompanyEntity
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyEntity, Value) Then
                m_strCompanyEntity = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEntity")
            End If
        End Set
    End Property

    Private m_strCompanyPostcode As String
    Public Property CompanyPostcode() As String
        Get
            Return m_strCompanyPostcode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyPostcode, Value) Then
                m_strCompanyPostcode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyPostcode")
            End If
        End Set
    End Property

    Private m_strCompanyContact As String
    Public Property CompanyContact() As String
        Get
            Return m_strCompanyContact
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyContact, Value) Then
                m_strCompanyContact = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyContact")
            End If
        End Set
    End Property

    Private m_blnCompanyIsSynch As Nullable(Of Boolean)
    ''' <summary>
    ''' Changing this flag marks the record dirty like any other field, so setting it while
    ''' recording a sync also leaves the record flagged as edited.
    ''' </summary>
    Public Property CompanyIsSynch() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyIsSynch
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyIsSynch, Value) Then
                m_blnCompanyIsSynch = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsSynch")
            End If
        End Set
    End Property

    Private m_blnCompanyIsEnableCarton As Nullable(Of Boolean)
    ''' <summary>
    ''' Nullable flag with the same three-state comparison as CompanyRequiresOrderNo.
    ''' </summary>
    Public Property CompanyIsEnableCarton() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyIsEnableCarton
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyIsEnableCarton, Value) Then
                m_blnCompanyIsEnableCarton = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyIsEnableCarton")
            End If
        End Set
    End Property

    Private m_intHQID As Nullable(Of Integer)
    ''' <summary>
    ''' This ID, FreightCompanyID and SiteID are nullable keys that are stored as given, with no
    ''' lookup or consistency check between them.
    ''' </summary>
    Public Property HQID() As Nullable(Of Integer)
        Get
            Return m_intHQID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intHQID, Value) Then
                m_intHQID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("HQID")
            End If
        End Set
    End Property

    Private m_gCountryID As Nullable(Of Guid)
    ''' <summary>
    ''' Nullable(Of Guid) compares by the 128-bit value, so a different Guid instance holding the
    ''' same value is ignored. Clearing it to Nothing is an edit only when a value was present.
    ''' </summary>
    Public Property CountryID() As Nullable(Of Guid)
        Get
            Return m_gCountryID
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            If Not Object.Equals(m_gCountryID, Value) Then
                m_gCountryID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CountryID")
            End If
        End Set
    End Property

    Private m_blnExcludeExport As Nullable(Of Boolean)
    Public Property ExcludeExport() As Nullable(Of Boolean)
        Get
            Return m_blnExcludeExport
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnExcludeExport, Value) Then
                m_blnExcludeExport = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeExport")
            End If
        End Set
    End Property

    Private m_blnCompanyNotifyBackOrder As Nullable(Of Boolean)
    Public Property CompanyNotifyBackOrder() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyNotifyBackOrder
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyNotifyBackOrder, Value) Then
                m_blnCompanyNotifyBackOrder = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyNotifyBackOrder")
            End If
        End Set
    End Property

    Private m_blnCompanyReqCtnPacking As Nullable(Of Boolean)
    Public Property CompanyReqCtnPacking() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyReqCtnPacking
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyReqCtnPacking, Value) Then
                m_blnCompanyReqCtnPacking = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyReqCtnPacking")
            End If
        End Set
    End Property

    Private m_dCompanyModified As Nullable(Of Date)
    ''' <summary>
    ''' Nothing in this class updates this timestamp when other properties change. It moves only
    ''' when assigned directly, and that assignment itself also sets m_blnIsDirty.
    ''' </summary>
    Public Property CompanyModified() As Nullable(Of Date)
        Get
            Return m_dCompanyModified
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If Not Object.Equals(m_dCompanyModified, Value) Then
                m_dCompanyModified = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyModified")
            End If
        End Set
    End Property

    Private m_blnCompanyEmailOnExport As Nullable(Of Boolean)
    Public Property CompanyEmailOnExport() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyEmailOnExport
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyEmailOnExport, Value) Then
                m_blnCompanyEmailOnExport = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEmailOnExport")
            End If
        End Set
    End Property

    Private m_decCompanyMargin As Nullable(Of Decimal)
    Public Property CompanyMargin() As Nullable(Of Decimal)
        Get
            Return m_decCompanyMargin
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(m_decCompanyMargin, Value) Then
                m_decCompanyMargin = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyMargin")
            End If
        End Set
    End Property

    Private m_strCompanyExoAccNo As String
    ''' <summary>
    ''' Stored as text with no format rule, so an account number with leading zeros keeps them.
    ''' </summary>
    Public Property CompanyExoAccNo() As String
        Get
            Return m_strCompanyExoAccNo
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyExoAccNo, Value) Then
                m_strCompanyExoAccNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyExoAccNo")
            End If
        End Set
    End Property

    Private m_strCompanyConsumerKey As String
    ''' <summary>
    ''' This is stored and returned unchanged; the setter applies no transformation beyond the
    ''' equality check.
    ''' </summary>
    Public Property CompanyConsumerKey() As String
        Get
            Return m_strCompanyConsumerKey
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyConsumerKey, Value) Then
                m_strCompanyConsumerKey = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerKey")
            End If
        End Set
    End Property

    Private m_strCompanyConsumerSecret As String
    Public Property CompanyConsumerSecret() As String
        Get
            Return m_strCompanyConsumerSecret
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyConsumerSecret, Value) Then
                m_strCompanyConsumerSecret = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyConsumerSecret")
            End If
        End Set
    End Property

    Private m_strCompanyABN As String
    ''' <summary>
    ''' Stored as text, so spacing and grouping characters are kept and count in the equality check:
    ''' "12 345" and "12345" are different values.
    ''' </summary>
    Public Property CompanyABN() As String
        Get
            Return m_strCompanyABN
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyABN, Value) Then
                m_strCompanyABN = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyABN")
            End If
        End Set
    End Property

    Private m_blnCompanyEnableBatchLot As Nullable(Of Boolean)
    Public Property CompanyEnableBatchLot() As Nullable(Of Boolean)
        Get
            Return m_blnCompanyEnableBatchLot
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnCompanyEnableBatchLot, Value) Then
                m_blnCompanyEnableBatchLot = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyEnableBatchLot")
            End If
        End Set
    End Property

    Private m_intFreightCompanyID As Nullable(Of Integer)
    Public Property FreightCompanyID() As Nullable(Of Integer)
        Get
            Return m_intFreightCompanyID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intFreightCompanyID, Value) Then
                m_intFreightCompanyID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property

    Private m_intSiteID As Nullable(Of Integer)
    Public Property SiteID() As Nullable(Of Integer)
        Get
            Return m_intSiteID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intSiteID, Value) Then
                m_intSiteID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("SiteID")
            End If
        End Set
    End Property

    Private m_strVendorNo As String
    ''' <summary>
    ''' VendorNo and VendorName are set independently, and the setter keeps neither in step with the
    ''' other.
    ''' </summary>
    Public Property VendorNo() As String
        Get
            Return m_strVendorNo
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strVendorNo, Value) Then
                m_strVendorNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorNo")
            End If
        End Set
    End Property

    Private m_strVendorName As String
    Public Property VendorName() As String
        Get
            Return m_strVendorName
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strVendorName, Value) Then
                m_strVendorName = Value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorName")
            End If
        End Set
    End Property

    Private m_strSalesForceAccountSFID As String
    Public Property SalesForceAccountSFID() As String
        Get
            Return m_strSalesForceAccountSFID
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strSalesForceAccountSFID, Value) Then
                m_strSalesForceAccountSFID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("SalesForceAccountSFID")
            End If
        End Set
    End Property

    Private m_strSaleManager As String
    Public Property SaleManager() As String
        Get
            Return m_strSaleManager
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strSaleManager, Value) Then
                m_strSaleManager = Value
                m_blnIsDirty = True
                RaisePropertyChanged("SaleManager")
            End If
        End Set
    End Property

    Private m_blnExcludeEmailInvoice As Nullable(Of Boolean)
    Public Property ExcludeEmailInvoice() As Nullable(Of Boolean)
        Get
            Return m_blnExcludeEmailInvoice
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnExcludeEmailInvoice, Value) Then
                m_blnExcludeEmailInvoice = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ExcludeEmailInvoice")
            End If
        End Set
    End Property

    Private m_strCompanyCurrencyCode As String
    ''' <summary>
    ''' Any string is accepted; the code is not checked against a list, and case differences count
    ''' as edits.
    ''' </summary>
    Public Property CompanyCurrencyCode() As String
        Get
            Return m_strCompanyCurrencyCode
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyCurrencyCode, Value) Then
                m_strCompanyCurrencyCode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyCurrencyCode")
            End If
        End Set
    End Property

    Private m_blnIsDistributionCentre As Nullable(Of Boolean)
    Public Property IsDistributionCentre() As Nullable(Of Boolean)
        Get
            Return m_blnIsDistributionCentre
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            If Not Object.Equals(m_blnIsDistributionCentre, Value) Then
                m_blnIsDistributionCentre = Value
                m_blnIsDirty = True
                RaisePropertyChanged("IsDistributionCentre")
            End If
        End Set
    End Property

    Private m_intPaymentTermID As Nullable(Of Integer)
    ''' <summary>
    ''' This key and IncotermID are nullable and unchecked, and both follow the same
    ''' Nothing-versus-value rule as GroupID.
    ''' </summary>
    Public Property PaymentTermID() As Nullable(Of Integer)
        Get
            Return m_intPaymentTermID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intPaymentTermID, Value) Then
                m_intPaymentTermID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentTermID")
            End If
        End Set
    End Property

    Private m_intIncotermID As Nullable(Of Integer)
    Public Property IncotermID() As Nullable(Of Integer)
        Get
            Return m_intIncotermID
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intIncotermID, Value) Then
                m_intIncotermID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    Private m_intMinDeliveryDays As Nullable(Of Integer)
    ''' <summary>
    ''' No lower bound is enforced, so a negative day count is stored as given.
    ''' </summary>
    Public Property MinDeliveryDays() As Nullable(Of Integer)
        Get
            Return m_intMinDeliveryDays
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            If Not Object.Equals(m_intMinDeliveryDays, Value) Then
                m_intMinDeliveryDays = Value
                m_blnIsDirty = True
                RaisePropertyChanged("MinDeliveryDays")
            End If
        End Set
    End Property

    Private m_strIntegrationSystemCompanyID As String
    Public Property IntegrationSystemCompanyID() As String
        Get
            Return m_strIntegrationSystemCompanyID
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strIntegrationSystemCompanyID, Value) Then
                m_strIntegrationSystemCompanyID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("IntegrationSystemCompanyID")
            End If
        End Set
    End Property

    Private m_blnCompanyExcludeReport As Boolean
    ''' <summary>
    ''' A plain Boolean, unlike the nullable flags around it, so it always has a value and starts as
    ''' False.
    ''' </summary>
    Public Property CompanyExcludeReport() As Boolean
        Get
            Return m_blnCompanyExcludeReport
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(m_blnCompanyExcludeReport, Value) Then
                m_blnCompanyExcludeReport = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyExcludeReport")
            End If
        End Set
    End Property

    Private m_strCompanyDeliveryNote As String
    Public Property CompanyDeliveryNote() As String
        Get
            Return m_strCompanyDeliveryNote
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyDeliveryNote, Value) Then
                m_strCompanyDeliveryNote = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyDeliveryNote")
            End If
        End Set
    End Property

    Private m_strCompanyShopKey As String
    Public Property CompanyShopKey() As String
        Get
            Return m_strCompanyShopKey
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyShopKey, Value) Then
                m_strCompanyShopKey = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyShopKey")
            End If
        End Set
    End Property

    Private m_strCompanyOpeningTime As String
    Public Property CompanyOpeningTime() As String
        Get
            Return m_strCompanyOpeningTime
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strCompanyOpeningTime, Value) Then
                m_strCompanyOpeningTime = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyOpeningTime")
            End If
        End Set
    End Property

    Private m_intFuelLevyMode As Integer
    ''' <summary>
    ''' Plain Integer, so 0 is both its default and a storable mode; the setter cannot tell an unset
    ''' mode from mode 0.
    ''' </summary>
    Public Property FuelLevyMode() As Integer
        Get
            Return m_intFuelLevyMode
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(m_intFuelLevyMode, Value) Then
                m_intFuelLevyMode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("FuelLevyMode")
            End If
        End Set
    End Property

    Private m_decFuelLevyCost As Nullable(Of Decimal)
    ''' <summary>
    ''' Nothing ties this to FuelLevyMode: either can change without the other being checked or
    ''' reset, so a cost may be present under any mode.
    ''' </summary>
    Public Property FuelLevyCost() As Nullable(Of Decimal)
        Get
            Return m_decFuelLevyCost
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(m_decFuelLevyCost, Value) Then
                m_decFuelLevyCost = Value
                m_blnIsDirty = True
                RaisePropertyChanged("FuelLevyCost")
            End If
        End Set
    End Property

    Private m_strIntegrationSystemCompanySource As String
    ''' <summary>
    ''' Like IntegrationSystemCompanyID, a plain string stored as given, with no link enforced
    ''' between the two values.
    ''' </summary>
    Public Property IntegrationSystemCompanySource() As String
        Get
            Return m_strIntegrationSystemCompanySource
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(m_strIntegrationSystemCompanySource, Value) Then
                m_strIntegrationSystemCompanySource = Value
                m_blnIsDirty = True
                RaisePropertyChanged("IntegrationSystemCompanySource")
            End If
        End Set
    End Property

#End Region

#Region " Private properties "

    ''' <summary>
    ''' Initialised to True; the reader constructor clears it, since a record read from the table
    ''' is not new. None of the setters above changes it.
    ''' </summary>
    Private m_blnIsNew As Boolean = True

    ''' <summary>
    ''' Starts False and is set True by every setter except CompanyID, but only when the value
    ''' really differs. No member here sets it back to False, so once True it stays True for the
    ''' life of the object.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region


End Class
