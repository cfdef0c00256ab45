' Holds one order record as typed backing fields, each exposed through a property whose setter
' writes only when the incoming value differs from the stored one. Every setter compares old and
' new with Object.Equals, stores the new value, sets the shared m_blnIsDirty flag (OrderID is the
' one exception), and then passes its own property name as a string to RaisePropertyChanged. The
' order of those steps matters: the field and the flag are already updated when the change is
' announced, so anything reacting to it reads the new value back. Through INotifyPropertyChanged,
' bound listeners hear only real changes, not repeated assignments of the same value. Most fields
' are Nullable, so Nothing is a state of its own, separate from zero, False or an empty string.
Imports System.ComponentModel

Partial Class Orders
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The non-nullable fields here and in the next few lines start at their type defaults: 0 for
    ''' Integer, False for Boolean, Nothing for String and Date.MinValue for Date. A freshly created
    ''' Orders reports those values until a setter stores something else.
    ''' </summary>
    Private m_intOrderID As Integer
    Private m_intEmployeeID As Integer
    Private m_dOrderedDate As Date
    Private m_strOrderInstructions As String
    Private m_blnOrderPackaged As Boolean
    Private m_blnOrderPickup As Boolean
    Private m_dOrderCheckoutDate As Date
    Private m_blnOrderInactive As Boolean
    Private m_strOrderNo As String
    Private m_blnOrderHalfPackaged As Boolean
    ''' <summary>
    ''' From here most fields are Nullable, so a new instance reports Nothing for them rather than
    ''' 0, False or Date.MinValue. Callers can tell "never set or cleared" apart from a real zero or
    ''' False value.
    ''' </summary>
    Private m_intCompanyID As Integer?
    Private m_strOrderNote As String
    Private m_blnOrderDelivery As Boolean
    ''' <summary>
    ''' A Boolean? has three states: True, False and Nothing. Code reading this value must handle
    ''' Nothing on its own; checking only for True or False misses it.
    ''' </summary>
    Private m_blnOrderExported As Boolean?
    Private m_blnOrderReady As Boolean?
    Private m_intOrderHookCount As Integer?
    Private m_intOrderCartonCount As Integer?
    Private m_strOrderAccountID As String
    Private m_blnOrderSlip As Boolean?
    Private m_dOrderLockDateTime As Date?
    Private m_blnOrderLocked As Boolean?
    Private m_intOrdersLocationID As Integer?
    Private m_blnOrderPrinted As Boolean?
    Private m_strCreditInvoiceNum As String
    Private m_strCreditNote As String
    Private m_intCreditReasonID As Integer?
    Private m_intSalesRepID As Integer?
    Private m_intFreightCompanyID As Integer?
    Private m_decOrderDiscount As Decimal?
    Private m_blnOrderUploaded As Boolean?
    Private m_dOrderUpdatePackedDate As Date?
    Private m_decOrderItemsOrdered As Decimal?
    Private m_decOrderItemsPicked As Decimal?
    Private m_decOrderTotal As Decimal?
    Private m_dOrderExportedDate As Date?
    Private m_strOrderSource As String
    Private m_decOrderTotalInc As Decimal?
    ''' <summary>
    ''' This field is held as Decimal? even though its name ends in ID. Its setter therefore
    ''' compares by decimal value, not by an integer key.
    ''' </summary>
    Private m_decOrderCreditID As Decimal?
    Private m_intOrderFreshCarton As Integer?
    Private m_intOrderFrozenCarton As Integer?
    Private m_intOrderPalletCount As Integer?
    Private m_blnOrderIsFromStore As Boolean?
    Private m_blnOrderIsSync As Boolean?
    Private m_strOrderMYOBInv As String
    Private m_strOrderCreatedSource As String
    ''' <summary>
    ''' Guid? keeps Nothing distinct from Guid.Empty. Moving from one to the other counts as a
    ''' change and marks the record dirty.
    ''' </summary>
    Private m_gOrderRemoteID As Guid?
    Private m_decOrderCompanyDiscount As Decimal?
    Private m_dOrderPrintedDate As Date?
    Private m_decOrderWeightPicked As Decimal?
    Private m_blnOrderExportedProDoc As Boolean?
    Private m_dOrderExportedDateProDoc As Date?
    Private m_blnOrderExportedSalesForce As Boolean?
    Private m_dOrderExportedDateSalesForce As Date?
    Private m_dOrderFirstPrintedDateTime As Date?
    Private m_strSalesForceOrderSFID As String
    Private m_strOrderPurchaseOrderNo As String
    Private m_strOrderConNoteNo As String
    Private m_blnIsGroupInvoicing As Boolean?
    Private m_blnOrderPOAUploaded As Boolean?
    Private m_blnOrderASNUploaded As Boolean?
    Private m_dOrderEmailedDate As Date?
    Private m_dOrderUpdatedDate As Date?
    Private m_strOrderCurrencyCode As String
    Private m_decOrderExchangeRate As Decimal?
    Private m_dOrderExchangeRateDate As Date?
    Private m_strOrderExchangeRateDealNumber As String
    Private m_blnOrderExchangeRateLocked As Boolean?
    Private m_blnOrderPOReceiveConfirmed As Boolean?
    Private m_blnOrderProcessed As Boolean?

    ''' <summary>
    ''' Data-binding code finds this event through the INotifyPropertyChanged interface. In Visual
    ''' Basic, a RaiseEvent on it with no handlers attached does nothing rather than throwing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is the record key. Its setter does not set m_blnIsDirty, unlike every other setter in
    ''' the class, so assigning a new ID still announces the change but leaves the dirty flag as it
    ''' was.
    ''' </summary>
    Public Property OrderID() As Integer
        Get
            Return m_intOrderID
        End Get
        Set(ByVal intValue As Integer)
            ' Object.Equals boxes both Integers and compares them by value. Assigning 42 when the
            ' field already holds 42 skips the write and the notification.
            If Not Object.Equals(m_intOrderID, intValue) Then
                m_intOrderID = intValue
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the first setter that also sets m_blnIsDirty. From here down the pattern is compare,
    ''' store, flag, notify.
    ''' </summary>
    Public Property EmployeeID() As Integer
        Get
            Return m_intEmployeeID
        End Get
        Set(ByVal intValue As Integer)
            If Not Object.Equals(m_intEmployeeID, intValue) Then
                m_intEmployeeID = intValue
                ' The flag is set before the notification. A handler reacting to EmployeeID
                ' therefore already sees the object as dirty. The flag is only ever set to True
                ' here, never cleared.
                m_blnIsDirty = True
                RaisePropertyChanged("EmployeeID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Date is stored as given, with no rounding to midnight and no time-zone conversion.
    ''' </summary>
    Public Property OrderedDate() As Date
        Get
            Return m_dOrderedDate
        End Get
        Set(ByVal dValue As Date)
            ' DateTime equality compares ticks and ignores Kind. A value with the same ticks but a
            ' different Kind counts as equal, so it is neither stored nor announced. On a new
            ' instance, assigning Date.MinValue also changes nothing, because that is already the
            ' field's default.
            If Not Object.Equals(m_dOrderedDate, dValue) Then
                m_dOrderedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Strings are compared with String.Equals through Object.Equals, which is ordinal and
    ''' case-sensitive. Changing "abc" to "ABC" counts as a change. Nothing and an empty string also
    ''' differ, so setting "" on a new instance marks it dirty.
    ''' </summary>
    Public Property OrderInstructions() As String
        Get
            Return m_strOrderInstructions
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderInstructions, strValue) Then
                m_strOrderInstructions = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInstructions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a plain Boolean, so it holds only True or False. Because a new instance starts at
    ''' False, assigning False to it raises nothing.
    ''' </summary>
    Public Property OrderPackaged() As Boolean
        Get
            Return m_blnOrderPackaged
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnOrderPackaged, blnValue) Then
                m_blnOrderPackaged = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPackaged")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag is independent of OrderDelivery below. The setter does not clear one when the
    ''' other is set, so both can be True at the same time.
    ''' </summary>
    Public Property OrderPickup() As Boolean
        Get
            Return m_blnOrderPickup
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnOrderPickup, blnValue) Then
                m_blnOrderPickup = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickup")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same Date rule as OrderedDate applies. Nothing ties this value to OrderedDate, so a
    ''' checkout date earlier than the order date is accepted.
    ''' </summary>
    Public Property OrderCheckoutDate() As Date
        Get
            Return m_dOrderCheckoutDate
        End Get
        Set(ByVal dValue As Date)
            If Not Object.Equals(m_dOrderCheckoutDate, dValue) Then
                m_dOrderCheckoutDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCheckoutDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this flag only changes the stored value and the dirty state; nothing in this class
    ''' filters or blocks edits to an inactive order.
    ''' </summary>
    Public Property OrderInactive() As Boolean
        Get
            Return m_blnOrderInactive
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnOrderInactive, blnValue) Then
                m_blnOrderInactive = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderInactive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The order number is a free string with no format check. Leading or trailing spaces make it
    ''' unequal to the trimmed form and count as a change.
    ''' </summary>
    Public Property OrderNo() As String
        Get
            Return m_strOrderNo
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderNo, strValue) Then
                m_strOrderNo = strValue
                m_blnIsDirty = True
                ' The literal must match the property name exactly, because INotifyPropertyChanged
                ' listeners match on that text. If a property is renamed and this string is not,
                ' the change is announced under the old name.
                RaisePropertyChanged("OrderNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag is stored independently of OrderPackaged. The two can hold any combination, since
    ''' neither setter touches the other field.
    ''' </summary>
    Public Property OrderHalfPackaged() As Boolean
        Get
            Return m_blnOrderHalfPackaged
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnOrderHalfPackaged, blnValue) Then
                m_blnOrderHalfPackaged = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHalfPackaged")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For Integer?, Object.Equals treats two Nothing values as equal but Nothing and 0 as
    ''' different. Example: a new instance holds Nothing; assigning 0 stores it, sets dirty and
    ''' notifies; assigning 0 again does nothing.
    ''' </summary>
    Public Property CompanyID() As Integer?
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal intValue As Integer?)
            ' Boxing a Nullable without a value gives Nothing. Object.Equals(Nothing, Nothing)
            ' returns True, so clearing an already empty field is a no-op.
            If Not Object.Equals(m_intCompanyID, intValue) Then
                m_intCompanyID = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is stored separately from OrderInstructions and CreditNote. Each string property has
    ''' its own field and its own notification.
    ''' </summary>
    Public Property OrderNote() As String
        Get
            Return m_strOrderNote
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderNote, strValue) Then
                m_strOrderNote = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderNote")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like OrderPickup, this is a non-nullable Boolean that starts at False. This class does not
    ''' stop both delivery and pickup from being True.
    ''' </summary>
    Public Property OrderDelivery() As Boolean
        Get
            Return m_blnOrderDelivery
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnOrderDelivery, blnValue) Then
                m_blnOrderDelivery = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDelivery")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This tri-state flag can move between True, False and Nothing. Each of those moves is a
    ''' change that sets dirty and notifies. OrderExportedDate is not updated with it.
    ''' </summary>
    Public Property OrderExported() As Boolean?
        Get
            Return m_blnOrderExported
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderExported, blnValue) Then
                m_blnOrderExported = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExported")
            End If
        End Set
    End Property

    Public Property OrderReady() As Boolean?
        Get
            Return m_blnOrderReady
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderReady, blnValue) Then
                m_blnOrderReady = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderReady")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The count is Integer? with no range check. Negative values and Nothing are both stored as
    ''' given.
    ''' </summary>
    Public Property OrderHookCount() As Integer?
        Get
            Return m_intOrderHookCount
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrderHookCount, intValue) Then
                m_intOrderHookCount = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderHookCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is stored apart from OrderFreshCarton and OrderFrozenCarton. No setter recomputes a
    ''' total, so the counts can disagree with one another.
    ''' </summary>
    Public Property OrderCartonCount() As Integer?
        Get
            Return m_intOrderCartonCount
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrderCartonCount, intValue) Then
                m_intOrderCartonCount = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCartonCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The account identifier is a string. Comparison is exact, so "A1" and "a1" are different
    ''' values.
    ''' </summary>
    Public Property OrderAccountID() As String
        Get
            Return m_strOrderAccountID
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderAccountID, strValue) Then
                m_strOrderAccountID = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderAccountID")
            End If
        End Set
    End Property

    Public Property OrderSlip() As Boolean?
        Get
            Return m_blnOrderSlip
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderSlip, blnValue) Then
                m_blnOrderSlip = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSlip")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The lock timestamp and OrderLocked are separate fields. Setting one leaves the other
    ''' unchanged, so a caller that locks an order must set both.
    ''' </summary>
    Public Property OrderLockDateTime() As Date?
        Get
            Return m_dOrderLockDateTime
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderLockDateTime, dValue) Then
                m_dOrderLockDateTime = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockDateTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A True value here does not stop any setter in this class from changing other fields. Locking
    ''' is only recorded, not enforced, in this code.
    ''' </summary>
    Public Property OrderLocked() As Boolean?
        Get
            Return m_blnOrderLocked
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderLocked, blnValue) Then
                m_blnOrderLocked = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLocked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This optional location key follows the Integer? rule: Nothing, 0 and any other number are
    ''' three distinct states.
    ''' </summary>
    Public Property OrdersLocationID() As Integer?
        Get
            Return m_intOrdersLocationID
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrdersLocationID, intValue) Then
                m_intOrdersLocationID = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrdersLocationID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like the other flag and date pairs, this is stored apart from OrderPrintedDate and
    ''' OrderFirstPrintedDateTime.
    ''' </summary>
    Public Property OrderPrinted() As Boolean?
        Get
            Return m_blnOrderPrinted
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderPrinted, blnValue) Then
                m_blnOrderPrinted = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPrinted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This field, CreditNote and CreditReasonID are each set on their own. None of them requires
    ''' the others to be filled in.
    ''' </summary>
    Public Property CreditInvoiceNum() As String
        Get
            Return m_strCreditInvoiceNum
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strCreditInvoiceNum, strValue) Then
                m_strCreditInvoiceNum = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("CreditInvoiceNum")
            End If
        End Set
    End Property

    Public Property CreditNote() As String
        Get
            Return m_strCreditNote
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strCreditNote, strValue) Then
                m_strCreditNote = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("CreditNote")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is an optional reason key. Clearing it to Nothing counts as a change when it held a
    ''' number.
    ''' </summary>
    Public Property CreditReasonID() As Integer?
        Get
            Return m_intCreditReasonID
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intCreditReasonID, intValue) Then
                m_intCreditReasonID = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("CreditReasonID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This optional key follows the same Integer? comparison as CompanyID. Reassigning the same
    ''' rep is a no-op.
    ''' </summary>
    Public Property SalesRepID() As Integer?
        Get
            Return m_intSalesRepID
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intSalesRepID, intValue) Then
                m_intSalesRepID = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("SalesRepID")
            End If
        End Set
    End Property

    Public Property FreightCompanyID() As Integer?
        Get
            Return m_intFreightCompanyID
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intFreightCompanyID, intValue) Then
                m_intFreightCompanyID = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCompanyID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal equality ignores scale, so 1.0 and 1.00 compare equal. Assigning 1.00 over a stored
    ''' 1.0 keeps the old value with its scale and raises nothing. The value is not range-checked,
    ''' so it is stored as given.
    ''' </summary>
    Public Property OrderDiscount() As Decimal?
        Get
            Return m_decOrderDiscount
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderDiscount, decValue) Then
                m_decOrderDiscount = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDiscount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This tri-state upload flag is independent of OrderPOAUploaded and OrderASNUploaded further
    ''' down.
    ''' </summary>
    Public Property OrderUploaded() As Boolean?
        Get
            Return m_blnOrderUploaded
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderUploaded, blnValue) Then
                m_blnOrderUploaded = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUploaded")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date? adds Nothing to the usual Date rule. Nothing and Date.MinValue are treated as
    ''' different values.
    ''' </summary>
    Public Property OrderUpdatePackedDate() As Date?
        Get
            Return m_dOrderUpdatePackedDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderUpdatePackedDate, dValue) Then
                m_dOrderUpdatePackedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUpdatePackedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These quantities are Decimal?, so they can hold fractions such as 2.5. No setter checks
    ''' picked against ordered; a picked value larger than the ordered value is accepted.
    ''' </summary>
    Public Property OrderItemsOrdered() As Decimal?
        Get
            Return m_decOrderItemsOrdered
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderItemsOrdered, decValue) Then
                m_decOrderItemsOrdered = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsOrdered")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Comparison is by value, so changing 3 to 3.0 is not a change. Nothing to 0 is a change.
    ''' </summary>
    Public Property OrderItemsPicked() As Decimal?
        Get
            Return m_decOrderItemsPicked
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderItemsPicked, decValue) Then
                m_decOrderItemsPicked = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderItemsPicked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This total is stored exactly as assigned and is not recalculated from items, discounts or
    ''' OrderTotalInc. The caller keeps the two totals consistent.
    ''' </summary>
    Public Property OrderTotal() As Decimal?
        Get
            Return m_decOrderTotal
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderTotal, decValue) Then
                m_decOrderTotal = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is separate from the OrderExported flag. Setting the date does not set the flag to
    ''' True.
    ''' </summary>
    Public Property OrderExportedDate() As Date?
        Get
            Return m_dOrderExportedDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderExportedDate, dValue) Then
                m_dOrderExportedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This field is distinct from OrderCreatedSource. Each holds whatever string it is given, and
    ''' Nothing stays Nothing.
    ''' </summary>
    Public Property OrderSource() As String
        Get
            Return m_strOrderSource
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderSource, strValue) Then
                m_strOrderSource = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is kept independently of OrderTotal, and no tax or exchange rate is applied here.
    ''' Example: OrderTotal 100 with OrderTotalInc still Nothing is a valid state for this class.
    ''' </summary>
    Public Property OrderTotalInc() As Decimal?
        Get
            Return m_decOrderTotalInc
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderTotalInc, decValue) Then
                m_decOrderTotalInc = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTotalInc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because the type is Decimal?, an assignment of 7.00 over a stored 7 is equal under Decimal
    ''' comparison and raises nothing.
    ''' </summary>
    Public Property OrderCreditID() As Decimal?
        Get
            Return m_decOrderCreditID
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderCreditID, decValue) Then
                m_decOrderCreditID = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is one of three separate carton or pallet counts. Each setter marks the record dirty on
    ''' its own, so updating all three raises three notifications.
    ''' </summary>
    Public Property OrderFreshCarton() As Integer?
        Get
            Return m_intOrderFreshCarton
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrderFreshCarton, intValue) Then
                m_intOrderFreshCarton = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFreshCarton")
            End If
        End Set
    End Property

    Public Property OrderFrozenCarton() As Integer?
        Get
            Return m_intOrderFrozenCarton
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrderFrozenCarton, intValue) Then
                m_intOrderFrozenCarton = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFrozenCarton")
            End If
        End Set
    End Property

    Public Property OrderPalletCount() As Integer?
        Get
            Return m_intOrderPalletCount
        End Get
        Set(ByVal intValue As Integer?)
            If Not Object.Equals(m_intOrderPalletCount, intValue) Then
                m_intOrderPalletCount = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPalletCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag and OrderIsSync are plain stored flags. Neither changes how the setters behave.
    ''' </summary>
    Public Property OrderIsFromStore() As Boolean?
        Get
            Return m_blnOrderIsFromStore
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderIsFromStore, blnValue) Then
                m_blnOrderIsFromStore = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsFromStore")
            End If
        End Set
    End Property

    Public Property OrderIsSync() As Boolean?
        Get
            Return m_blnOrderIsSync
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderIsSync, blnValue) Then
                m_blnOrderIsSync = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsSync")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The invoice reference string is stored as given, with no trimming or format check.
    ''' </summary>
    Public Property OrderMYOBInv() As String
        Get
            Return m_strOrderMYOBInv
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderMYOBInv, strValue) Then
                m_strOrderMYOBInv = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderMYOBInv")
            End If
        End Set
    End Property

    Public Property OrderCreatedSource() As String
        Get
            Return m_strOrderCreatedSource
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderCreatedSource, strValue) Then
                m_strOrderCreatedSource = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreatedSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning Guid.NewGuid() always counts as a change unless the same Guid is already stored.
    ''' Assigning Nothing clears it.
    ''' </summary>
    Public Property OrderRemoteID() As Guid?
        Get
            Return m_gOrderRemoteID
        End Get
        Set(ByVal gValue As Guid?)
            If Not Object.Equals(m_gOrderRemoteID, gValue) Then
                m_gOrderRemoteID = gValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderRemoteID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is separate from OrderDiscount, and the two are not combined anywhere in this class.
    ''' The same scale-insensitive Decimal comparison applies.
    ''' </summary>
    Public Property OrderCompanyDiscount() As Decimal?
        Get
            Return m_decOrderCompanyDiscount
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderCompanyDiscount, decValue) Then
                m_decOrderCompanyDiscount = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCompanyDiscount")
            End If
        End Set
    End Property

    Public Property OrderPrintedDate() As Date?
        Get
            Return m_dOrderPrintedDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderPrintedDate, dValue) Then
                m_dOrderPrintedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPrintedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal? allows fractional weights. The value is not checked against any unit or limit.
    ''' </summary>
    Public Property OrderWeightPicked() As Decimal?
        Get
            Return m_decOrderWeightPicked
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderWeightPicked, decValue) Then
                m_decOrderWeightPicked = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderWeightPicked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag and the date in the next property follow the same pattern as the other export
    ''' pairs. Each must be set on its own.
    ''' </summary>
    Public Property OrderExportedProDoc() As Boolean?
        Get
            Return m_blnOrderExportedProDoc
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderExportedProDoc, blnValue) Then
                m_blnOrderExportedProDoc = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedProDoc")
            End If
        End Set
    End Property

    Public Property OrderExportedDateProDoc() As Date?
        Get
            Return m_dOrderExportedDateProDoc
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderExportedDateProDoc, dValue) Then
                m_dOrderExportedDateProDoc = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDateProDoc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This export flag is separate from OrderExported and OrderExportedProDoc. Setting one does
    ''' not touch the others.
    ''' </summary>
    Public Property OrderExportedSalesForce() As Boolean?
        Get
            Return m_blnOrderExportedSalesForce
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderExportedSalesForce, blnValue) Then
                m_blnOrderExportedSalesForce = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedSalesForce")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This date does not follow the flag above automatically. Setting the flag to True leaves this
    ''' value at Nothing until assigned.
    ''' </summary>
    Public Property OrderExportedDateSalesForce() As Date?
        Get
            Return m_dOrderExportedDateSalesForce
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderExportedDateSalesForce, dValue) Then
                m_dOrderExportedDateSalesForce = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedDateSalesForce")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter overwrites this value whenever a different one is assigned. Nothing here keeps
    ''' the earliest print time, so callers preserve it themselves.
    ''' </summary>
    Public Property OrderFirstPrintedDateTime() As Date?
        Get
            Return m_dOrderFirstPrintedDateTime
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderFirstPrintedDateTime, dValue) Then
                m_dOrderFirstPrintedDateTime = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderFirstPrintedDateTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This holds a string identifier. Comparison is ordinal and case-sensitive, so identifiers
    ''' differing only in letter case are treated as different values.
    ''' </summary>
    Public Property SalesForceOrderSFID() As String
        Get
            Return m_strSalesForceOrderSFID
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strSalesForceOrderSFID, strValue) Then
                m_strSalesForceOrderSFID = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("SalesForceOrderSFID")
            End If
        End Set
    End Property

    Public Property OrderPurchaseOrderNo() As String
        Get
            Return m_strOrderPurchaseOrderNo
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderPurchaseOrderNo, strValue) Then
                m_strOrderPurchaseOrderNo = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPurchaseOrderNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The consignment note number is stored as given. An empty string and Nothing are different
    ''' states, and moving between them marks the record dirty.
    ''' </summary>
    Public Property OrderConNoteNo() As String
        Get
            Return m_strOrderConNoteNo
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderConNoteNo, strValue) Then
                m_strOrderConNoteNo = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderConNoteNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This tri-state flag has no effect on any other property in this class.
    ''' </summary>
    Public Property IsGroupInvoicing() As Boolean?
        Get
            Return m_blnIsGroupInvoicing
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnIsGroupInvoicing, blnValue) Then
                m_blnIsGroupInvoicing = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("IsGroupInvoicing")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is stored independently of OrderASNUploaded and OrderUploaded, so each upload state is
    ''' tracked separately.
    ''' </summary>
    Public Property OrderPOAUploaded() As Boolean?
        Get
            Return m_blnOrderPOAUploaded
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderPOAUploaded, blnValue) Then
                m_blnOrderPOAUploaded = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPOAUploaded")
            End If
        End Set
    End Property

    Public Property OrderASNUploaded() As Boolean?
        Get
            Return m_blnOrderASNUploaded
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderASNUploaded, blnValue) Then
                m_blnOrderASNUploaded = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderASNUploaded")
            End If
        End Set
    End Property

    Public Property OrderEmailedDate() As Date?
        Get
            Return m_dOrderEmailedDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderEmailedDate, dValue) Then
                m_dOrderEmailedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This field is not updated automatically when other properties change. Only an explicit
    ''' assignment moves it.
    ''' </summary>
    Public Property OrderUpdatedDate() As Date?
        Get
            Return m_dOrderUpdatedDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderUpdatedDate, dValue) Then
                m_dOrderUpdatedDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUpdatedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The code is stored exactly as given, with no upper-casing. Changing "aud" to "AUD" counts as
    ''' a change and notifies.
    ''' </summary>
    Public Property OrderCurrencyCode() As String
        Get
            Return m_strOrderCurrencyCode
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderCurrencyCode, strValue) Then
                m_strOrderCurrencyCode = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCurrencyCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The rate has no range check, so zero, negative values and Nothing are all accepted. Trailing
    ''' zeros do not count as a change, so 0.65 to 0.6500 raises nothing.
    ''' </summary>
    Public Property OrderExchangeRate() As Decimal?
        Get
            Return m_decOrderExchangeRate
        End Get
        Set(ByVal decValue As Decimal?)
            If Not Object.Equals(m_decOrderExchangeRate, decValue) Then
                m_decOrderExchangeRate = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRate")
            End If
        End Set
    End Property

    Public Property OrderExchangeRateDate() As Date?
        Get
            Return m_dOrderExchangeRateDate
        End Get
        Set(ByVal dValue As Date?)
            If Not Object.Equals(m_dOrderExchangeRateDate, dValue) Then
                m_dOrderExchangeRateDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateDate")
            End If
        End Set
    End Property

    Public Property OrderExchangeRateDealNumber() As String
        Get
            Return m_strOrderExchangeRateDealNumber
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strOrderExchangeRateDealNumber, strValue) Then
                m_strOrderExchangeRateDealNumber = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateDealNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A True value here does not block the OrderExchangeRate setter. The rate can still be
    ''' changed, and it will still mark the record dirty.
    ''' </summary>
    Public Property OrderExchangeRateLocked() As Boolean?
        Get
            Return m_blnOrderExchangeRateLocked
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderExchangeRateLocked, blnValue) Then
                m_blnOrderExchangeRateLocked = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExchangeRateLocked")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This tri-state flag is independent of OrderProcessed and the other status flags.
    ''' </summary>
    Public Property OrderPOReceiveConfirmed() As Boolean?
        Get
            Return m_blnOrderPOReceiveConfirmed
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderPOReceiveConfirmed, blnValue) Then
                m_blnOrderPOReceiveConfirmed = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPOReceiveConfirmed")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the last property in the class. Its setter follows the same compare, store, mark
    ''' dirty, then notify sequence as every setter except OrderID.
    ''' </summary>
    Public Property OrderProcessed() As Boolean?
        Get
            Return m_blnOrderProcessed
        End Get
        Set(ByVal blnValue As Boolean?)
            If Not Object.Equals(m_blnOrderProcessed, blnValue) Then
                m_blnOrderProcessed = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderProcessed")
            End If
        End Set
    End Property

End Class
