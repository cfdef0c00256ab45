''' <summary>
''' Form that filters incoming entries by tag and minimum level before passing them to the display
''' control. Each tag is added to the checked list, checked, when it is first seen, and entries with
''' an empty tag go under "&lt;no tag&gt;". The minimum level is the combo box's selected index cast
''' to LogLevel.
''' </summary>
Friend Class frmFormLogDisplay

    Private _minLogLevel As LogLevel
    Private _formReady As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property FormReady() As Boolean
        Get
            Return _formReady
        End Get
    End Property

    Private Sub frmFormLogDisplay_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.clbTags.Items.Add("<no tag>", True)
        ' This fires SelectedIndexChanged, so the combo items must follow LogLevel's numeric
        ' order.
        Me.cmbMinLogLevel.SelectedIndex = 0
        ' Set only after Load has added the default tag and level.
        _formReady = True
    End Sub

    Public Sub OnLogEntry(ByVal entry As LogEntry)
        ' IsTagEnabled runs first, so a new tag is listed even when its entry is below the level.
        If IsTagEnabled(entry.Tag) AndAlso entry.Level >= _minLogLevel Then
            Me.ildDisplay.AddLog(entry)
        End If
    End Sub

    Private Function IsTagEnabled(ByVal tag As String) As Boolean

        Dim tagFound As Boolean

        If String.IsNullOrEmpty(tag) Then
            tag = "<no tag>"
        End If

        ' Matching ignores case, so "Net" and "net" share one item, shown in the form first seen.
        For Each strTagName As String In Me.clbTags.Items
            If strTagName.Equals(tag, StringComparison.OrdinalIgnoreCase) Then
                ' Found
                tagFound = True
                Exit For
            End If
        Next

        If Not tagFound Then
            ' New tags start checked, so the entry that introduces a tag is shown.
            Me.clbTags.Items.Add(tag, True)
        End If

        ' The result comes from the checked items, so unchecking a tag hides its later entries.
        For Each strTag As String In Me.clbTags.CheckedItems
            If strTag.Equals(tag, StringComparison.OrdinalIgnoreCase) Then
                ' Found
                Return True
            End If
        Next

        Return False

    End Function

    Private Sub cmbMinLogLevel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMinLogLevel.SelectedIndexChanged
        _minLogLevel = CType(Me.cmbMinLogLevel.SelectedIndex, LogLevel)
    End Sub

End Class
