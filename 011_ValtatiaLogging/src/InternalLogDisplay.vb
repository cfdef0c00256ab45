''' <summary>
''' Windows Forms control that hands all storage and drawing to a LogDrawing instance. Appearance
''' properties, new entries and clearing are forwarded to it, handle creation and resizing rebuild
''' its back buffer at the client size, and painting renders it at the scroll offset. Each
''' Invalidated event from LogDrawing resizes the scroll area to one font height per line and
''' scrolls to the bottom.
''' </summary>
Friend Class InternalLogDisplay
    Inherits ScrollableControl

    ''' <summary>
    ''' WithEvents lets _drawing_Invalidated handle its Invalidated event.
    ''' </summary>
    Private WithEvents _drawing As New LogDrawing()

    <System.ComponentModel.Category("Appearance"),
     System.ComponentModel.DefaultValue(6)>
    Public Property ColumnSpacing() As Integer
        Get
            Return _drawing.ColumnSpacing
        End Get
        Set(ByVal value As Integer)
            _drawing.ColumnSpacing = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance"),
     System.ComponentModel.DefaultValue(True)>
    Public Property ColumnTimestampShow() As Boolean
        Get
            Return _drawing.ColumnTimestampShow
        End Get
        Set(ByVal value As Boolean)
            _drawing.ColumnTimestampShow = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance"),
     System.ComponentModel.DefaultValue(False)>
    Public Property ColumnTagShow() As Boolean
        Get
            Return _drawing.ColumnTagShow
        End Get
        Set(ByVal value As Boolean)
            _drawing.ColumnTagShow = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance"),
     System.ComponentModel.DefaultValue(True)>
    Public Property ColumnLevelShow() As Boolean
        Get
            Return _drawing.ColumnLevelShow
        End Get
        Set(ByVal value As Boolean)
            _drawing.ColumnLevelShow = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept only in _drawing; the getter never reads the base control's stored colour.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return _drawing.BackColor
        End Get
        Set(ByVal value As Color)
            _drawing.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' As with BackColor, the font lives in _drawing, and the scroll height below is computed from
    ''' it.
    ''' </summary>
    Public Overrides Property Font() As Font
        Get
            Return _drawing.Font
        End Get
        Set(ByVal value As Font)
            _drawing.Font = value
        End Set
    End Property

    Public Sub AddLog(ByVal leEntry As LogEntry)
        _drawing.WriteLog(leEntry)
    End Sub

    Public Sub ClearDisplay()
        _drawing.ClearLog()
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        _drawing.RecreateBackBuffer(Me.ClientSize)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        _drawing.RecreateBackBuffer(Me.ClientSize)
    End Sub

    ''' <summary>
    ''' Left empty so the base background fill is skipped and only Render draws.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' In Windows Forms AutoScrollPosition.Y reads as zero or negative once scrolled, and it is
        ' passed on unchanged.
        _drawing.Render(e.Graphics, AutoScrollPosition.Y)
    End Sub

    Private Sub _drawing_Invalidated(ByVal sender As Object, ByVal e As EventArgs) Handles _drawing.Invalidated
        ' With a 15-pixel font and 200 lines the scroll height is 3000; width 0 means no
        ' horizontal scrolling.
        Me.AutoScrollMinSize = New Size(0, Me.Font.Height * _drawing.LogSize)
        ' For a 400-pixel-high client this sets 3000 − 400 = 2600, bringing the last lines into
        ' view after each change.
        Me.AutoScrollPosition = New Point(0, (Me.Font.Height * _drawing.LogSize) - Me.ClientSize.Height)
        Me.Invalidate()
    End Sub

End Class
