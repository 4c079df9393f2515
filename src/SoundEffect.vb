Imports System.IO
Imports System.Media

''' <summary>
''' A sound of src/Resources, played from memory.
''' </summary>
Friend NotInheritable Class SoundEffect
    Private m_player As SoundPlayer

    Public Sub New(ByVal name As String)
        m_player = New SoundPlayer(CType(RM.GetObject(name), Stream))
    End Sub

    ''' <summary>
    ''' Returns at once; the sound plays on.
    ''' </summary>
    Public Sub Play()
        m_player.Play()
    End Sub

    Public Sub PlaySync()
        m_player.PlaySync()
    End Sub
End Class
