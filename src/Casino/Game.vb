Imports System.Drawing.Imaging
Imports System.Threading

Namespace Casino
    ''' <summary>
    ''' The surface every game draws on. Layer 0 holds the background; the upper layers are
    ''' cleared with MAGENTA_BRUSH and drawn over it with magenta as the transparent colour. The
    ''' message lines sit under the table.
    ''' </summary>
    Public MustInherit Class Game
        Inherits Panel

#Region " Constants "
        Private Const GAME_WIDTH As Integer = 240
        Private Const GAME_HEIGHT As Integer = 268
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Shared ReadOnly INFO_AREA As New Rectangle(0, 244, 240, 24)
        Private Shared ReadOnly CHIP_VALUES() As Integer = {1, 5, 25, 100, 500, 1000}
        Private Const CHIP_SIZE As Integer = 16
#End Region

#Region " Member Variables "
        Private m_layers() As Bitmap
        Private m_graphics() As ThreadLocal(Of Graphics)
        Private m_background As Bitmap
        Private m_keyColour As New ImageAttributes
        Private m_info() As String = New String() {}
        Private m_infoFont As New Font("Tahoma", 7, FontStyle.Regular)
        Private m_bank As Double
        Private m_chipIndex As Integer = 1
        Private m_chips() As Bitmap
        Private WithEvents m_chipMenu As New ContextMenuStrip
        Private m_chipPlaceHolder As Sprite
        Private m_removeChip As Boolean
        Private m_removeAllChips As Boolean
        Private m_clicksDisabled As Boolean
        Private m_msgBox As MsgBox
        Private m_thread As Thread
        Private m_threadRunning As Boolean
        Private m_threadCloseRequested As Boolean
        Private m_inputPanel As New InputPanel
        Private m_sndChip As New SoundEffect("Chip.wav")
        Private m_sndDisabled As New SoundEffect("Disabled.wav")
#End Region

#Region " Constructor "
        ''' <summary>
        ''' A game that names no layers, as the poker machines of VideoPoker, gets two.
        ''' </summary>
        Protected Sub New()
            Me.New(2)
        End Sub

        ''' <summary>
        ''' Makes layer 0 and layers 1 to layers; the top layer is layers.
        ''' </summary>
        Public Sub New(ByVal layers As Integer)
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            ' OnClick offers the chips, so it runs only where a game calls it.
            Me.SetStyle(ControlStyles.StandardClick, False)
            Me.Size = New Size(GAME_WIDTH, GAME_HEIGHT)

            ReDim m_layers(layers)
            ReDim m_graphics(layers)
            For layer As Integer = 0 To layers
                m_layers(layer) = New Bitmap(GAME_WIDTH, GAME_HEIGHT)
                m_graphics(layer) = LayerGraphics(m_layers(layer))
                If layer = 0 Then
                    Me(layer).Clear(Color.Black)
                Else
                    Me(layer).FillRectangle([Const].MAGENTA_BRUSH, 0, 0, GAME_WIDTH, GAME_HEIGHT)
                End If
            Next
            m_keyColour.SetColorKey(Color.Magenta, Color.Magenta)

            ' The chip strip holds one row of four frames for each chip value.
            Dim strip As Bitmap = CType(RM.GetObject("Chips.png"), Bitmap)
            ReDim m_chips(CHIP_VALUES.Length - 1)
            For idx As Integer = 0 To CHIP_VALUES.Length - 1
                m_chips(idx) = strip.Clone(New Rectangle(0, idx * CHIP_SIZE, CHIP_SIZE * 4, CHIP_SIZE), strip.PixelFormat)
                m_chipMenu.Items.Add("$" & CHIP_VALUES(idx).ToString("N0") & " chip").Tag = idx
            Next
            strip.Dispose()
            NewChipPlaceHolder()
        End Sub
#End Region

#Region " Layers "
        ''' <summary>
        ''' The layer's Graphics for the calling thread: the workers draw while the window
        ''' paints, and one Graphics used by two threads at once fails.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal layer As Integer) As Graphics
            Get
                Return m_graphics(layer).Value
            End Get
        End Property

        Private Shared Function LayerGraphics(ByVal layer As Bitmap) As ThreadLocal(Of Graphics)
            Return New ThreadLocal(Of Graphics)(Function() Graphics.FromImage(layer), True)
        End Function

        Public ReadOnly Property TotalLayers() As Integer
            Get
                Return m_layers.Length - 1
            End Get
        End Property

        Public Function GetLayerBmp(ByVal layer As Integer) As Bitmap
            Return m_layers(layer)
        End Function

        ''' <summary>
        ''' Drawn onto layer 0, where upper layers show over it.
        ''' </summary>
        Public Property Background() As Bitmap
            Get
                Return m_background
            End Get
            Set(ByVal Value As Bitmap)
                m_background = Value
                Me(0).DrawImage(Value, 0, 0, Value.Width, Value.Height)
            End Set
        End Property

        Public Sub AddRefreshRect(ByVal r As Rectangle)
            Me.Draw(r)
        End Sub

        Public Overloads Sub Draw()
            Me.Draw(Me.ClientRectangle)
        End Sub

        ''' <summary>
        ''' Queues r for repainting; worker threads hand it to the control's own thread.
        ''' </summary>
        Public Overloads Sub Draw(ByVal r As Rectangle)
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
                Return
            End If

            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodCallInvoker(AddressOf InvalidateArea), New Object() {New Object() {r}})
            Else
                Me.Invalidate(r)
            End If
        End Sub

        Private Sub InvalidateArea(ByVal o() As Object)
            If Not Me.IsDisposed Then
                Me.Invalidate(CType(o(0), Rectangle))
            End If
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim r As Rectangle = Rectangle.Intersect(e.ClipRectangle, New Rectangle(0, 0, GAME_WIDTH, GAME_HEIGHT))

            e.Graphics.DrawImage(m_layers(0), r, r, GraphicsUnit.Pixel)
            For layer As Integer = 1 To Me.TotalLayers
                e.Graphics.DrawImage(m_layers(layer), r, r.X, r.Y, r.Width, r.Height, GraphicsUnit.Pixel, m_keyColour)
            Next

            If r.IntersectsWith(INFO_AREA) Then
                e.Graphics.FillRectangle(Brushes.Black, INFO_AREA)
                For line As Integer = 0 To Math.Min(m_info.Length, 2) - 1
                    e.Graphics.DrawString(m_info(line), m_infoFont, Brushes.White, INFO_AREA.X + 2, INFO_AREA.Y + line * (INFO_AREA.Height \ 2))
                Next
            End If
        End Sub
#End Region

#Region " Messages "
        ''' <summary>
        ''' Shows up to two lines under the table.
        ''' </summary>
        Public Overloads Sub Info(ByVal lines() As String)
            If lines Is Nothing Then
                lines = New String() {}
            End If
            m_info = lines
            Me.Draw(INFO_AREA)
        End Sub

        Public Overloads Sub Info(ByVal text As String)
            Me.Info(New String() {text})
        End Sub

        ''' <summary>
        ''' Info for ControlInvoker: parms(0) is the text.
        ''' </summary>
        Public Sub CallInfo(ByVal parms() As Object)
            Me.Info(CStr(parms(0)))
        End Sub

        ''' <summary>
        ''' Shows the message box over the game; its OK button closes it.
        ''' </summary>
        Public Sub MsgBox(ByVal message As String)
            If m_msgBox Is Nothing Then
                m_msgBox = New Casino.MsgBox(Me)
            End If
            m_msgBox.BringToFront()
            m_msgBox.ShowDialog(message)
        End Sub

        ''' <summary>
        ''' The handheld's soft keyboard, raised while a number is typed.
        ''' </summary>
        Public ReadOnly Property InputPanel() As InputPanel
            Get
                Return m_inputPanel
            End Get
        End Property
#End Region

#Region " Play State "
        Public Property Bank() As Double
            Get
                Return m_bank
            End Get
            Set(ByVal Value As Double)
                m_bank = Value
            End Set
        End Property

        ''' <summary>
        ''' The value of the chip the player picked.
        ''' </summary>
        Public ReadOnly Property Bet() As Integer
            Get
                Return CHIP_VALUES(m_chipIndex)
            End Get
        End Property

        ''' <summary>
        ''' The strip of the picked chip: four frames, placed, standing, won and lost.
        ''' </summary>
        Public Function Chip() As Bitmap
            Return m_chips(m_chipIndex)
        End Function

        ''' <summary>
        ''' The chip that follows the pointer over a bet, on the top layer.
        ''' </summary>
        Friend ReadOnly Property ChipPlaceHolder() As Sprite
            Get
                Return m_chipPlaceHolder
            End Get
        End Property

        Private Sub NewChipPlaceHolder()
            m_chipPlaceHolder = New Sprite(Chip(), 4, Me.TotalLayers, Me)
            m_chipPlaceHolder.Visible = False
        End Sub

        ''' <summary>
        ''' True while the press began with the right button; a chip is then taken off.
        ''' </summary>
        Public ReadOnly Property RemoveChip() As Boolean
            Get
                Return m_removeChip
            End Get
        End Property

        ''' <summary>
        ''' True when Shift was held with the right button; the whole bet is then taken off.
        ''' </summary>
        Public ReadOnly Property RemoveAllChips() As Boolean
            Get
                Return m_removeAllChips
            End Get
        End Property

        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WM_LBUTTONDOWN
                    m_removeChip = False
                    m_removeAllChips = False
                Case WM_RBUTTONDOWN
                    m_removeChip = True
                    m_removeAllChips = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
            End Select
            MyBase.WndProc(m)
        End Sub

        ''' <summary>
        ''' Offers the chip values at the pointer while clicks are enabled.
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            If m_clicksDisabled Then
                Return
            End If
            For Each item As ToolStripMenuItem In m_chipMenu.Items
                item.Checked = (CInt(item.Tag) = m_chipIndex)
            Next
            m_chipMenu.Show(Me, Me.PointToClient(Control.MousePosition))
            MyBase.OnClick(e)
        End Sub

        Private Sub m_chipMenu_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs) Handles m_chipMenu.ItemClicked
            m_chipIndex = CInt(e.ClickedItem.Tag)
            m_chipPlaceHolder.Delete()
            NewChipPlaceHolder()
        End Sub

        Public Property ClicksDisabled() As Boolean
            Get
                Return m_clicksDisabled
            End Get
            Set(ByVal Value As Boolean)
                m_clicksDisabled = Value
            End Set
        End Property
#End Region

#Region " Thread "
        ''' <summary>
        ''' The worker that deals or rolls; it checks ThreadCloseRequested after every pause.
        ''' </summary>
        Public Property Thread() As Thread
            Get
                Return m_thread
            End Get
            Set(ByVal Value As Thread)
                m_thread = Value
            End Set
        End Property

        Public Property ThreadRunning() As Boolean
            Get
                Return Volatile.Read(m_threadRunning)
            End Get
            Set(ByVal Value As Boolean)
                Volatile.Write(m_threadRunning, Value)
            End Set
        End Property

        Public Property ThreadCloseRequested() As Boolean
            Get
                Return Volatile.Read(m_threadCloseRequested)
            End Get
            Set(ByVal Value As Boolean)
                Volatile.Write(m_threadCloseRequested, Value)
            End Set
        End Property
#End Region

#Region " Sound "
        Public Sub SoundPlayChip()
            m_sndChip.Play()
        End Sub

        Public Sub SoundPlayDisabled()
            m_sndDisabled.Play()
        End Sub

        ''' <summary>
        ''' Plays the voice name.wav when Voices is on; wait holds the caller until it ends.
        ''' </summary>
        Public Sub VoicePlay(ByVal name As String, ByVal wait As Boolean)
            If Not Voices Then
                Return
            End If

            Dim voice As New SoundEffect(name & ".wav")
            If wait Then
                voice.PlaySync()
            Else
                voice.Play()
            End If
        End Sub
#End Region

#Region " Keys "
        ''' <summary>
        ''' The main window hands every key here; each game maps its own.
        ''' </summary>
        Public Overridable Sub ShortCutKey(ByVal key As Keys)

        End Sub
#End Region

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                For layer As Integer = 0 To m_layers.Length - 1
                    For Each g As Graphics In m_graphics(layer).Values
                        g.Dispose()
                    Next
                    m_graphics(layer).Dispose()
                    m_layers(layer).Dispose()
                Next
                For Each strip As Bitmap In m_chips
                    strip.Dispose()
                Next
                m_chipMenu.Dispose()
                m_infoFont.Dispose()
                m_keyColour.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
