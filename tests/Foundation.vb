Imports System.Reflection
Imports BRARETEC.Casino

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: taps on the program's controls, and the main window shown under Xvfb.
''' </summary>
Friend Module Foundation

    ''' <summary>
    ''' A tap on a button: its Click runs as the pointer would run it.
    ''' </summary>
    Public Sub Tap(ByVal button As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' A main window on screen, with no game open yet.
    ''' </summary>
    Public Function MainWindow() As frmMain
        Dim window As New frmMain()
        window.Show()
        Application.DoEvents()
        Return window
    End Function

End Module

Public Class FoundationTests

    ''' <summary>
    ''' The least game there can be, so the surface is tested without a game's rules.
    ''' </summary>
    Private NotInheritable Class Surface
        Inherits Game

        Public Sub New()
            MyBase.New(2)
            Me.Text = "Surface"
        End Sub
    End Class

    <Fact>
    Public Sub MessageBoxCoversTheGameAndOKGivesItBack()
        Using window As frmMain = MainWindow()
            Dim game As New Surface()
            window.HostGame(game)
            Dim deal As New CGButton(game, "Deal", New Rectangle(202, 222, 38, 20))

            game.MsgBox("Tie bet must include a main bet.")

            Dim box As Casino.MsgBox = game.Controls.OfType(Of Casino.MsgBox)().Single()
            Assert.True(box.Visible)
            Assert.Contains(box.Controls.OfType(Of Label)(), Function(l) l.Text = "Tie bet must include a main bet.")
            Assert.False(deal.Enabled)
            Assert.True(game.ClicksDisabled)

            Tap(box.Controls.OfType(Of CGButton)().Single())

            Assert.False(box.Visible)
            Assert.True(deal.Enabled)
            Assert.False(game.ClicksDisabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAGameHandsItsBankBack()
        Using window As frmMain = MainWindow()
            Dim game As New Surface()
            window.HostGame(game)
            Assert.Equal(10000.0, game.Bank)

            game.Bank -= 250
            window.CloseGame()

            Assert.True(game.IsDisposed)
            Assert.Equal(9750.0, window.Bank)
        End Using
    End Sub

End Class
