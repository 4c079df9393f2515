Imports System.IO
Imports System.Media
Imports System.Threading

''' <summary>
''' A sound of src/Resources, played from memory. Sounds play one at a time: the sound
''' library under Mono fails when two threads open the sound card at once.
''' </summary>
Friend NotInheritable Class SoundEffect
    Private Shared ReadOnly s_card As New Object
    Private m_player As SoundPlayer

    Public Sub New(ByVal name As String)
        m_player = New SoundPlayer(CType(RM.GetObject(name), Stream))
    End Sub

    ''' <summary>
    ''' Returns at once; the sound plays after those before it.
    ''' </summary>
    Public Sub Play()
        ThreadPool.QueueUserWorkItem(AddressOf PlayQueued)
    End Sub

    Private Sub PlayQueued(ByVal state As Object)
        PlaySync()
    End Sub

    Public Sub PlaySync()
        SyncLock s_card
            m_player.PlaySync()
        End SyncLock
    End Sub
End Class
