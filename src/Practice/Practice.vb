Imports System.IO

Namespace Practice
    ''' <summary>
    ''' A settings panel for a practice game: the table limit and the bank, to which each game's
    ''' panel adds its own rules. Settings() gives the game's settings; the panel saves and loads
    ''' its controls to a file of its game's extension, the version byte first.
    ''' </summary>
    Public MustInherit Class Practice
        Inherits Panel

        ''' <summary>
        ''' Raised when the soft keyboard shows or hides, so a panel can make room for it.
        ''' </summary>
        Public Event InputPanelEnabledChanged()

#Region " Member Variables "
        Private m_version As Byte
        Private m_extension As String

        Protected lblLimits As New Label
        Protected cbxLimits As New ComboBox
        Protected lblBank As New Label
        Protected Friend nudBank As New NumericUpDown
        Protected WithEvents inpMain As New InputPanel
        Protected openDialog As OpenFileDialog
        Protected saveDialog As SaveFileDialog
#End Region

#Region " Constructor "
        Public Sub New(ByVal gameId As String, ByVal limitsType As frmLimits.LimitsType, ByVal limit As Byte, ByVal bank As Integer)
            m_extension = gameId
            Me.Size = New Size(232, 200)

            With lblLimits
                .Text = "Limits:"
                .Bounds = New Rectangle(0, 6, 60, 20)
                .Parent = Me
            End With
            With cbxLimits
                .Bounds = New Rectangle(60, 4, 150, 20)
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Items.AddRange(frmLimits.Limits(limitsType))
                .SelectedIndex = limit
                .Parent = Me
            End With

            With lblBank
                .Text = "Bank: $"
                .Bounds = New Rectangle(0, 30, 60, 20)
                .Parent = Me
            End With
            With nudBank
                .Bounds = New Rectangle(60, 28, 100, 20)
                .Minimum = 1
                .Maximum = 9000000
                .Value = Math.Max(1, Math.Min(bank, 9000000))
                .Parent = Me
            End With
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' Written as the first byte of each saved file.
        ''' </summary>
        Public Property Version() As Byte
            Get
                Return m_version
            End Get
            Set(ByVal Value As Byte)
                m_version = Value
            End Set
        End Property

        ''' <summary>
        ''' The game id, which is the extension of its files.
        ''' </summary>
        Public ReadOnly Property Extension() As String
            Get
                Return m_extension
            End Get
        End Property
#End Region

#Region " Methods "
        ''' <summary>
        ''' The settings of the game, as its class takes them.
        ''' </summary>
        Public MustOverride Function Settings() As Object

        ''' <summary>
        ''' Reads the panel's check boxes (1 byte), combo boxes (1 byte) and numeric boxes (4 bytes)
        ''' in the order of its controls. With no filename the player picks one; a damaged file
        ''' keeps what it changed before the damage and, unless silent, says so.
        ''' </summary>
        Public Overridable Sub LoadFile(ByVal filename As String, ByVal silent As Boolean)
            If filename Is Nothing Then
                If openDialog Is Nothing Then
                    openDialog = New OpenFileDialog
                    openDialog.InitialDirectory = [Const].APP_NAME
                    openDialog.Filter = "BRARETEC Practice Files (*." & Extension & ")|*." & Extension
                End If
                If openDialog.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
                filename = openDialog.FileName
            End If

            Dim dat() As Byte = File.ReadAllBytes(filename)
            Try
                Dim position As Integer = 1
                For Each control As Control In Me.Controls
                    If TypeOf control Is CheckBox Then
                        CType(control, CheckBox).Checked = BitConverter.ToBoolean(dat, position)
                        position += 1
                    ElseIf TypeOf control Is ComboBox Then
                        CType(control, ComboBox).SelectedIndex = dat(position)
                        position += 1
                    ElseIf TypeOf control Is NumericUpDown Then
                        CType(control, NumericUpDown).Value = BitConverter.ToInt32(dat, position)
                        position += 4
                    End If
                Next
            Catch ex As Exception
                If Not silent Then MsgBox("Cannot load file, file maybe corrupt.", MsgBoxStyle.Exclamation, "Error Loading File")
            End Try
        End Sub

        ''' <summary>
        ''' Writes the version, then the panel's controls as LoadFile reads them.
        ''' </summary>
        Public Overridable Sub SaveFile(Optional ByVal filename As String = Nothing)
            If filename Is Nothing Then
                If saveDialog Is Nothing Then
                    saveDialog = New SaveFileDialog
                    saveDialog.InitialDirectory = [Const].APP_NAME
                    saveDialog.Filter = "BRARETEC Practice Files (*." & Extension & ")|*." & Extension
                End If
                If saveDialog.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
                filename = saveDialog.FileName
            End If

            Using writer As New BinaryWriter(New FileStream(filename, FileMode.Create))
                writer.Write(Version)
                For Each control As Control In Me.Controls
                    If TypeOf control Is CheckBox Then
                        writer.Write(CType(control, CheckBox).Checked)
                    ElseIf TypeOf control Is ComboBox Then
                        writer.Write(Convert.ToByte(CType(control, ComboBox).SelectedIndex))
                    ElseIf TypeOf control Is NumericUpDown Then
                        writer.Write(Convert.ToInt32(CType(control, NumericUpDown).Value))
                    End If
                Next
            End Using
        End Sub

        Private Sub inpMain_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles inpMain.EnabledChanged
            RaiseEvent InputPanelEnabledChanged()
        End Sub
#End Region

    End Class
End Namespace
