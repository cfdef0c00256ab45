' Adds a strongly typed row class and a row-change event argument class to clsDbPurchaseOrders.
' Each column gets a typed property that reads and writes the row's cell through the matching
' column object exposed by m_dtPurchaseOrders, plus an IsXNull/SetXNull pair for database nulls.
' Getters convert the cell with CType and turn the InvalidCastException that a DBNull cell raises
' into a StrongTypingException. Callers should therefore test the IsXNull function before reading
' a nullable column. The event argument class pairs one such row with the DataRowAction applied to
' it.
Partial Friend NotInheritable Class clsDbPurchaseOrders
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Friend Class clsDrPurchaseOrders
        Inherits DataRow

#Region " Data Column Get/Set Functions "

        Public Property DailyLimit() As Decimal
            Get
                ' CType of DBNull.Value to Decimal throws InvalidCastException. The catch rewraps
                ' it so a null DailyLimit surfaces as StrongTypingException, with the cast error
                ' kept as the inner exception.
                Try
                    Return CType(Me(m_dtPurchaseOrders.DailyLimitColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DailyLimit' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Decimal)
                ' A Decimal cannot carry DBNull, so this setter can only store real values; use
                ' SetDailyLimitNull to clear the cell.
                Me(m_dtPurchaseOrders.DailyLimitColumn) = value
            End Set
        End Property

        Public Function IsDailyLimitNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.DailyLimitColumn)
        End Function

        Public Sub SetDailyLimitNull()
            ' Convert.DBNull is DBNull.Value, so after this call IsDailyLimitNull returns True and
            ' the getter throws.
            Me(m_dtPurchaseOrders.DailyLimitColumn) = Convert.DBNull
        End Sub

        Public Property Comment() As String
            Get
                Try
                    ' A DBNull Comment cannot be cast to String, so reading an unset comment
                    ' throws; check IsCommentNull first.
                    Return CType(Me(m_dtPurchaseOrders.CommentColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'Comment' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As String)
                Me(m_dtPurchaseOrders.CommentColumn) = value
            End Set
        End Property

        Public Function IsCommentNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.CommentColumn)
        End Function

        Public Sub SetCommentNull()
            Me(m_dtPurchaseOrders.CommentColumn) = Convert.DBNull
        End Sub

        Public Property IsOverSpendApproved() As Boolean
            Get
                Try
                    ' A DBNull flag is neither True nor False, so the getter throws rather than
                    ' defaulting. IsIsOverSpendApprovedNull is the only way to tell an unset flag
                    ' from False.
                    Return CType(Me(m_dtPurchaseOrders.IsOverSpendApprovedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'IsOverSpendApproved' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(m_dtPurchaseOrders.IsOverSpendApprovedColumn) = value
            End Set
        End Property

        Public Function IsIsOverSpendApprovedNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.IsOverSpendApprovedColumn)
        End Function

        Public Sub SetIsOverSpendApprovedNull()
            Me(m_dtPurchaseOrders.IsOverSpendApprovedColumn) = Convert.DBNull
        End Sub

        Public Property IsHidden() As Boolean
            Get
                Try
                    ' Same pattern as the other flags: a DBNull IsHidden throws instead of reading
                    ' as False.
                    Return CType(Me(m_dtPurchaseOrders.IsHiddenColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'IsHidden' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(m_dtPurchaseOrders.IsHiddenColumn) = value
            End Set
        End Property

        Public Function IsIsHiddenNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.IsHiddenColumn)
        End Function

        Public Sub SetIsHiddenNull()
            Me(m_dtPurchaseOrders.IsHiddenColumn) = Convert.DBNull
        End Sub


        Public Property IsActive() As Boolean
            Get
                Try
                    ' A DBNull IsActive throws here; test IsIsActiveNull when the column may be
                    ' unset.
                    Return CType(Me(m_dtPurchaseOrders.IsActiveColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'IsActive' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Me(m_dtPurchaseOrders.IsActiveColumn) = value
            End Set
        End Property

        Public Function IsIsActiveNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.IsActiveColumn)
        End Function

        Public Sub SetIsActiveNull()
            Me(m_dtPurchaseOrders.IsActiveColumn) = Convert.DBNull
        End Sub



        Public Property DateCreated() As Date
            Get
                Try
                    ' Date is a value type, so a DBNull DateCreated cannot be returned and raises
                    ' StrongTypingException.
                    Return CType(Me(m_dtPurchaseOrders.DateCreatedColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DateCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(m_dtPurchaseOrders.DateCreatedColumn) = value
            End Set
        End Property

        Public Function IsDateCreatedNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.DateCreatedColumn)
        End Function

        Public Sub SetDateCreatedNull()
            Me(m_dtPurchaseOrders.DateCreatedColumn) = Convert.DBNull
        End Sub

        Public Property DateApproved() As Date
            Get
                Try
                    ' A row whose DateApproved is DBNull throws here, so callers should check
                    ' IsDateApprovedNull before reading it.
                    Return CType(Me(m_dtPurchaseOrders.DateApprovedColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'DateApproved' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal value As Date)
                Me(m_dtPurchaseOrders.DateApprovedColumn) = value
            End Set
        End Property

        Public Function IsDateApprovedNull() As Boolean
            Return Me.IsNull(m_dtPurchaseOrders.DateApprovedColumn)
        End Function

        Public Sub SetDateApprovedNull()
            Me(m_dtPurchaseOrders.DateApprovedColumn) = Convert.DBNull
        End Sub

#End Region
    End Class

#Region " Typed Row Event Args "

    ''' <summary>
    ''' Carrier for one row-change notification; the row and action are fixed by the constructor and
    ''' exposed only through read-only properties.
    ''' </summary>
    Friend Class clsDtPurchaseOrdersRowChangeEventArgs
        Inherits EventArgs

        Private eventRow As clsDrPurchaseOrders
        Private eventAction As DataRowAction

        Public Sub New(ByVal row As clsDrPurchaseOrders, ByVal action As DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrPurchaseOrders
            Get
                Return Me.eventRow
            End Get
        End Property

        ''' <summary>
        ''' Tells handlers which DataRowAction (for example Add, Change or Delete) produced the
        ''' event for Row.
        ''' </summary>
        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

#End Region
End Class
