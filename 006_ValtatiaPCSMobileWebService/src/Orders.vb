' Holds one order's values in private fields and exposes each through a property that tracks
' changes. Every setter compares the incoming value with the stored one using Object.Equals. Only
' on a real change does it store the value, set the shared dirty flag and call
' RaisePropertyChanged with the property's own name. Most fields use Nullable types, so an unset
' date, flag or ID stays distinct from a default value such as Date.MinValue, False or 0. The
' setters only ever set the dirty flag to True, so it records whether any property has changed on
' this instance.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Friend Class Orders
    Implements INotifyPropertyChanged

#Region " Local variable "

    ''' <summary>
    ''' Fields with a ? type can hold Nothing as well as any real value, so an unset date or flag
    ''' never equals Date.MinValue or False. The plain Boolean, Decimal and Integer fields start at
    ''' False or 0 instead, and each setter compares directly against these fields.
    ''' </summary>
    Private m_dOrderProcessedDate As Date?
    Private m_blnOrderEmailed As Boolean?
    Private m_strOrderASNNumber As String
    Private m_intIncotermID As Integer?
    Private m_blnOrderEmailNotified As Boolean?
    Private m_dOrderEmailNotifiedDate As Date?
    Private m_blnOrderApplyFreight As Boolean?
    Private m_strOrderBuyerCode As String
    Private m_strOrderSupplierCode As String
    Private m_strOrderShipToDCCode As String
    Private m_strOrderVersionNo As String
    Private m_dOrderDeliveryDate As Date?
    Private m_strOrderLockMachine As String
    Private m_strOrderLockBy As String
    Private m_intPaymentTermID As Integer?
    Private m_strOrderCreditDays As String
    Private m_blnOrderPickSlipPrinted As Boolean?
    Private m_dOrderPickSlipPrintedDate As Date?
    ''' <summary>
    ''' This flag cannot hold Nothing and starts as False. On a new instance, setting
    ''' OrderExcludeReport to False is therefore treated as no change: nothing is marked dirty and
    ''' no notification is raised.
    ''' </summary>
    Private m_blnOrderExcludeReport As Boolean
    Private m_blnOrderPriceReset As Boolean
    Private m_dOrderPriceResetDate As Date?
    Private m_strExternalOrderID As String
    Private m_blnOrderConfirmationSMS As Boolean
    Private m_dOrderConfirmationSMSDate As Date?
    Private m_blnOrderExportedBC As Boolean?
    Private m_dOrderExportedBCDate As Date?
    ''' <summary>
    ''' Starts at 0. The setter compares Decimals by value, so a first assignment of 0 is a no-op.
    ''' </summary>
    Private m_decOrderManualDiscount As Decimal
    Private m_intOrderTypeID As Integer
    Private m_lngLinkedOrderID As Long?
    Private m_strPickUpLocation As String
    Private m_blnFuelLevyApplied As Boolean
    Private m_blnExportedQuickb2b As Boolean?
    Private m_dExportedQuickb2bDate As Date?
    Private m_blnQuickb2bOrderLocked As Boolean?
    ''' <summary>
    ''' An instance starts as new and not dirty; the reader constructor clears the new flag, since
    ''' a record read from the table is not new. None of the setters in this class change it.
    ''' </summary>
    Private m_blnIsNew As Boolean = True
    ''' <summary>
    ''' Every setter below sets this to True on a real change, and none of them sets it back to
    ''' False. After the first change it stays True for the life of the instance, as far as these
    ''' properties go.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Properties "

    ''' <summary>
    ''' This property shows the pattern every property here repeats. Object.Equals boxes both
    ''' Nullable values, and a Nullable holding Nothing boxes to Nothing. Nothing-to-Nothing is
    ''' equal and skipped, while Nothing-to-a-date counts as a change.
    ''' </summary>
    Public Property OrderProcessedDate() As Date?
        Get
            Return m_dOrderProcessedDate
        End Get
        Set(ByVal value As Date?)
            ' DateTime equality compares ticks and ignores Kind. Assigning the same instant with a
            ' different Kind, Local versus Unspecified for example, is seen as equal, so the new
            ' Kind is not stored.
            If Not Object.Equals(m_dOrderProcessedDate, value) Then
                m_dOrderProcessedDate = value
                ' The field is assigned and the flag set before the notification. A listener that
                ' reads the property inside its handler therefore already gets the new value.
                m_blnIsDirty = True
                ' The name is a plain string literal that a rename does not update. If the
                ' property is renamed and this text is not changed, listeners keep watching the
                ' old name.
                RaisePropertyChanged("OrderProcessedDate")
            End If
        End Set
    End Property

    Public Property OrderEmailed() As Boolean?
        Get
            Return m_blnOrderEmailed
        End Get
        Set(ByVal value As Boolean?)
            ' A Boolean? has three states. Going from Nothing to False is a change here and marks
            ' the instance dirty, even though both read as "not emailed" to code that treats
            ' Nothing as False.
            If Not Object.Equals(m_blnOrderEmailed, value) Then
                m_blnOrderEmailed = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailed")
            End If
        End Set
    End Property

    Public Property OrderASNNumber() As String
        Get
            Return m_strOrderASNNumber
        End Get
        Set(ByVal value As String)
            ' Object.Equals on strings is ordinal and case-sensitive, so changing "a1" to "A1"
            ' counts as a change. Unlike VB's = operator, it treats Nothing and "" as different,
            ' so swapping one for the other also marks the instance dirty.
            If Not Object.Equals(m_strOrderASNNumber, value) Then
                m_strOrderASNNumber = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderASNNumber")
            End If
        End Set
    End Property

    Public Property IncotermID() As Integer?
        Get
            Return m_intIncotermID
        End Get
        Set(ByVal value As Integer?)
            ' Nothing and 0 are different here. Clearing an ID that was 0 to Nothing, or setting 0
            ' on an unset ID, marks the instance dirty and raises the notification.
            If Not Object.Equals(m_intIncotermID, value) Then
                m_intIncotermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("IncotermID")
            End If
        End Set
    End Property

    Public Property OrderEmailNotified() As Boolean?
        Get
            Return m_blnOrderEmailNotified
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnOrderEmailNotified, value) Then
                m_blnOrderEmailNotified = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailNotified")
            End If
        End Set
    End Property

    Public Property OrderEmailNotifiedDate() As Date?
        Get
            Return m_dOrderEmailNotifiedDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderEmailNotifiedDate, value) Then
                m_dOrderEmailNotifiedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderEmailNotifiedDate")
            End If
        End Set
    End Property

    Public Property OrderApplyFreight() As Boolean?
        Get
            Return m_blnOrderApplyFreight
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnOrderApplyFreight, value) Then
                m_blnOrderApplyFreight = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderApplyFreight")
            End If
        End Set
    End Property

    Public Property OrderBuyerCode() As String
        Get
            Return m_strOrderBuyerCode
        End Get
        Set(ByVal value As String)
            ' No trimming or case folding is applied before the comparison. A code with a trailing
            ' space, such as "B01 " against "B01", is stored as a new value.
            If Not Object.Equals(m_strOrderBuyerCode, value) Then
                m_strOrderBuyerCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderBuyerCode")
            End If
        End Set
    End Property

    Public Property OrderSupplierCode() As String
        Get
            Return m_strOrderSupplierCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strOrderSupplierCode, value) Then
                m_strOrderSupplierCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderSupplierCode")
            End If
        End Set
    End Property

    Public Property OrderShipToDCCode() As String
        Get
            Return m_strOrderShipToDCCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strOrderShipToDCCode, value) Then
                m_strOrderShipToDCCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderShipToDCCode")
            End If
        End Set
    End Property

    Public Property OrderVersionNo() As String
        Get
            Return m_strOrderVersionNo
        End Get
        Set(ByVal value As String)
            ' The version is held as text and compared as text. "1.0" and "1" are different
            ' values, and each assignment between them marks the instance dirty.
            If Not Object.Equals(m_strOrderVersionNo, value) Then
                m_strOrderVersionNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderVersionNo")
            End If
        End Set
    End Property

    Public Property OrderDeliveryDate() As Date?
        Get
            Return m_dOrderDeliveryDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderDeliveryDate, value) Then
                m_dOrderDeliveryDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDeliveryDate")
            End If
        End Set
    End Property

    Public Property OrderLockMachine() As String
        Get
            Return m_strOrderLockMachine
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strOrderLockMachine, value) Then
                m_strOrderLockMachine = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockMachine")
            End If
        End Set
    End Property

    Public Property OrderLockBy() As String
        Get
            Return m_strOrderLockBy
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strOrderLockBy, value) Then
                m_strOrderLockBy = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLockBy")
            End If
        End Set
    End Property

    Public Property PaymentTermID() As Integer?
        Get
            Return m_intPaymentTermID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intPaymentTermID, value) Then
                m_intPaymentTermID = value
                m_blnIsDirty = True
                RaisePropertyChanged("PaymentTermID")
            End If
        End Set
    End Property

    Public Property OrderCreditDays() As String
        Get
            Return m_strOrderCreditDays
        End Get
        Set(ByVal value As String)
            ' Credit days are stored as a String, not a number, so "30" and "030" count as
            ' different. Any numeric check is left to callers.
            If Not Object.Equals(m_strOrderCreditDays, value) Then
                m_strOrderCreditDays = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCreditDays")
            End If
        End Set
    End Property

    Public Property OrderPickSlipPrinted() As Boolean?
        Get
            Return m_blnOrderPickSlipPrinted
        End Get
        Set(ByVal value As Boolean?)
            ' The printed flag and OrderPickSlipPrintedDate are independent properties. Setting
            ' one does not set the other, so a caller that needs both must assign both, and each
            ' raises its own notification.
            If Not Object.Equals(m_blnOrderPickSlipPrinted, value) Then
                m_blnOrderPickSlipPrinted = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickSlipPrinted")
            End If
        End Set
    End Property

    Public Property OrderPickSlipPrintedDate() As Date?
        Get
            Return m_dOrderPickSlipPrintedDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderPickSlipPrintedDate, value) Then
                m_dOrderPickSlipPrintedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickSlipPrintedDate")
            End If
        End Set
    End Property

    Public Property OrderExcludeReport() As Boolean
        Get
            Return m_blnOrderExcludeReport
        End Get
        Set(ByVal value As Boolean)
            ' Object.Equals boxes both plain Booleans and compares their values. For this
            ' non-nullable flag only True and False are possible, and no Nothing state exists.
            If Not Object.Equals(m_blnOrderExcludeReport, value) Then
                m_blnOrderExcludeReport = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExcludeReport")
            End If
        End Set
    End Property

    Public Property OrderPriceReset() As Boolean
        Get
            Return m_blnOrderPriceReset
        End Get
        Set(ByVal value As Boolean)
            ' As with the pick slip, this flag and OrderPriceResetDate are set separately. Neither
            ' setter touches the other field.
            If Not Object.Equals(m_blnOrderPriceReset, value) Then
                m_blnOrderPriceReset = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPriceReset")
            End If
        End Set
    End Property

    Public Property OrderPriceResetDate() As Date?
        Get
            Return m_dOrderPriceResetDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderPriceResetDate, value) Then
                m_dOrderPriceResetDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPriceResetDate")
            End If
        End Set
    End Property

    Public Property ExternalOrderID() As String
        Get
            Return m_strExternalOrderID
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strExternalOrderID, value) Then
                m_strExternalOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExternalOrderID")
            End If
        End Set
    End Property

    Public Property OrderConfirmationSMS() As Boolean
        Get
            Return m_blnOrderConfirmationSMS
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the nullable flags above, this one cannot be unset. A new instance reads as
            ' False until it is set to True.
            If Not Object.Equals(m_blnOrderConfirmationSMS, value) Then
                m_blnOrderConfirmationSMS = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderConfirmationSMS")
            End If
        End Set
    End Property

    Public Property OrderConfirmationSMSDate() As Date?
        Get
            Return m_dOrderConfirmationSMSDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderConfirmationSMSDate, value) Then
                m_dOrderConfirmationSMSDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderConfirmationSMSDate")
            End If
        End Set
    End Property

    Public Property OrderExportedBC() As Boolean?
        Get
            Return m_blnOrderExportedBC
        End Get
        Set(ByVal value As Boolean?)
            ' The flag and OrderExportedBCDate change independently, and either may be Nothing
            ' while the other holds a value.
            If Not Object.Equals(m_blnOrderExportedBC, value) Then
                m_blnOrderExportedBC = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedBC")
            End If
        End Set
    End Property

    Public Property OrderExportedBCDate() As Date?
        Get
            Return m_dOrderExportedBCDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dOrderExportedBCDate, value) Then
                m_dOrderExportedBCDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderExportedBCDate")
            End If
        End Set
    End Property

    Public Property OrderManualDiscount() As Decimal
        Get
            Return m_decOrderManualDiscount
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale, so 5.0 and 5.00 compare equal. Assigning 5.00 over a
            ' stored 5.0 leaves the field holding 5.0, does not mark the instance dirty, and
            ' raises no notification.
            If Not Object.Equals(m_decOrderManualDiscount, value) Then
                m_decOrderManualDiscount = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderManualDiscount")
            End If
        End Set
    End Property

    Public Property OrderTypeID() As Integer
        Get
            Return m_intOrderTypeID
        End Get
        Set(ByVal value As Integer)
            ' The type ID is a plain Integer starting at 0. Assigning 0 to a new instance changes
            ' nothing, while any other number marks it dirty.
            If Not Object.Equals(m_intOrderTypeID, value) Then
                m_intOrderTypeID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderTypeID")
            End If
        End Set
    End Property

    Public Property LinkedOrderID() As Long?
        Get
            Return m_lngLinkedOrderID
        End Get
        Set(ByVal value As Long?)
            ' Both sides are boxed as Long, so a stored 5 against an incoming 5 is equal and
            ' skipped. Nothing against 0 is a change.
            If Not Object.Equals(m_lngLinkedOrderID, value) Then
                m_lngLinkedOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("LinkedOrderID")
            End If
        End Set
    End Property

    Public Property PickUpLocation() As String
        Get
            Return m_strPickUpLocation
        End Get
        Set(ByVal value As String)
            ' Like the other strings, Nothing and "" differ. Clearing the location with "" after
            ' it was Nothing marks the instance dirty.
            If Not Object.Equals(m_strPickUpLocation, value) Then
                m_strPickUpLocation = value
                m_blnIsDirty = True
                RaisePropertyChanged("PickUpLocation")
            End If
        End Set
    End Property

    Public Property FuelLevyApplied() As Boolean
        Get
            Return m_blnFuelLevyApplied
        End Get
        Set(ByVal value As Boolean)
            ' This flag is non-nullable and starts False. Only a move to True, or back to False
            ' after that, counts as a change.
            If Not Object.Equals(m_blnFuelLevyApplied, value) Then
                m_blnFuelLevyApplied = value
                m_blnIsDirty = True
                RaisePropertyChanged("FuelLevyApplied")
            End If
        End Set
    End Property

    Public Property ExportedQuickb2b() As Boolean?
        Get
            Return m_blnExportedQuickb2b
        End Get
        Set(ByVal value As Boolean?)
            ' This three-state flag and ExportedQuickb2bDate are separate properties with their
            ' own notifications, so one can be Nothing while the other holds a value.
            If Not Object.Equals(m_blnExportedQuickb2b, value) Then
                m_blnExportedQuickb2b = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExportedQuickb2b")
            End If
        End Set
    End Property

    Public Property ExportedQuickb2bDate() As Date?
        Get
            Return m_dExportedQuickb2bDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dExportedQuickb2bDate, value) Then
                m_dExportedQuickb2bDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExportedQuickb2bDate")
            End If
        End Set
    End Property

    Public Property Quickb2bOrderLocked() As Boolean?
        Get
            Return m_blnQuickb2bOrderLocked
        End Get
        Set(ByVal value As Boolean?)
            ' This is the last property in the set, and it follows the same compare, store, mark
            ' dirty and notify order as the rest. A property added after it should keep that order
            ' so listeners see the stored value.
            If Not Object.Equals(m_blnQuickb2bOrderLocked, value) Then
                m_blnQuickb2bOrderLocked = value
                m_blnIsDirty = True
                RaisePropertyChanged("Quickb2bOrderLocked")
            End If
        End Set
    End Property

#End Region

End Class
