''' <summary>
''' Asks for the table limit or the slot coin value before a game opens; Limit is the index
''' picked. It also hosts a practice panel, with Load and Save for its files.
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
    Private WithEvents m_btnLoad As Button
    Private WithEvents m_btnSave As Button
    Private m_panel As Practice.Practice

    Private Sub New(ByVal clientHeight As Integer)
        Me.Text = "Limits"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(240, clientHeight)

        With m_btnOK
            .Text = "OK"
            .Bounds = New Rectangle(120, clientHeight - 32, 56, 24)
            .Parent = Me
        End With
        With m_btnCancel
            .Text = "Cancel"
            .Bounds = New Rectangle(180, clientHeight - 32, 56, 24)
            .DialogResult = DialogResult.Cancel
            .Parent = Me
        End With
        Me.AcceptButton = m_btnOK
        Me.CancelButton = m_btnCancel
    End Sub

    Public Sub New(ByVal type As LimitsType)
        Me.New(140)

        With m_lstLimits
            .Bounds = New Rectangle(8, 8, 224, 92)
            .Items.AddRange(Limits(type))
            .SelectedIndex = 0
            .Parent = Me
        End With
        AddHandler m_lstLimits.DoubleClick, AddressOf m_btnOK_Click
    End Sub

    ''' <summary>
    ''' Shows a practice panel; Load and Save read and write its files.
    ''' </summary>
    Public Sub New(ByVal panel As Practice.Practice)
        Me.New(panel.Height + 40)

        Me.Text = "Practice"
        m_panel = panel
        panel.Location = Point.Empty
        panel.Parent = Me
        m_btnLoad = New Button
        With m_btnLoad
            .Text = "Load"
            .Bounds = New Rectangle(4, Me.ClientSize.Height - 32, 52, 24)
            .Parent = Me
        End With
        m_btnSave = New Button
        With m_btnSave
            .Text = "Save"
            .Bounds = New Rectangle(60, Me.ClientSize.Height - 32, 52, 24)
            .Parent = Me
        End With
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

    Private Sub m_btnLoad_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnLoad.Click
        m_panel.LoadFile(Nothing, False)
    End Sub

    Private Sub m_btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_btnSave.Click
        m_panel.SaveFile()
    End Sub
End Class
