''' <summary>
''' Asks for the table limit or the slot coin value before a game opens; Limit is the index
''' picked.
''' </summary>
Public Class frmLimits
    Inherits Form

    Public Enum LimitsType
        Table
        Slots
    End Enum

    Private m_lstLimits As New ListBox
    Private WithEvents m_btnOK As New Button
    Private m_btnCancel As New Button

    Public Sub New(ByVal type As LimitsType)
        Me.Text = "Limits"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(240, 140)

        With m_lstLimits
            .Bounds = New Rectangle(8, 8, 224, 92)
            .Items.AddRange(Limits(type))
            .SelectedIndex = 0
            .Parent = Me
        End With

        With m_btnOK
            .Text = "OK"
            .Bounds = New Rectangle(112, 108, 56, 24)
            .Parent = Me
        End With
        With m_btnCancel
            .Text = "Cancel"
            .Bounds = New Rectangle(176, 108, 56, 24)
            .DialogResult = DialogResult.Cancel
            .Parent = Me
        End With
        Me.AcceptButton = m_btnOK
        Me.CancelButton = m_btnCancel
        AddHandler m_lstLimits.DoubleClick, AddressOf m_btnOK_Click
    End Sub

    ''' <summary>
    ''' Table: the three ranges of the table settings. Slots: the four coin values.
    ''' </summary>
    Public Shared Function Limits(ByVal type As LimitsType) As String()
        If type = LimitsType.Slots Then
            Return New String() {"$1 coin", "$5 coin", "$25 coin", "$100 coin"}
        End If
        Return New String() {"Low: $5 to $1,000", "Medium: $25 to $5,000", "High: $100 to $10,000"}
    End Function

    Public ReadOnly Property Limit() As Integer
        Get
            Return m_lstLimits.SelectedIndex
        End Get
    End Property

    Private Sub m_btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
