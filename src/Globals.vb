Imports System.IO
Imports System.Reflection
Imports System.Resources

''' <summary>
''' What every game shares: the resources, the voice switch, the random generator, the card enums
''' and the constants.
''' </summary>
Friend Module Globals

    ''' <summary>
    ''' The files of src/Resources, embedded under their plain file names.
    ''' </summary>
    Public RM As ResourceManager = New EmbeddedFiles()

    ''' <summary>
    ''' When on, the games speak their calls (VoicePlay).
    ''' </summary>
    Public Voices As Boolean = True

    Public RND As Random = New Random()

    Public Enum FaceValue As Integer
        Ace = 1
        Two = 2
        Three = 3
        Four = 4
        Five = 5
        Six = 6
        Seven = 7
        Eight = 8
        Nine = 9
        Ten = 10
        Jack = 11
        Queen = 12
        King = 13
        Joker = 14
    End Enum

    Public Enum Suit As Integer
        Spades = 0
        Hearts = 1
        Diamonds = 2
        Clubs = 3
    End Enum

    Public NotInheritable Class [Const]
        Private Shared ReadOnly s_magenta As New Threading.ThreadLocal(Of SolidBrush)(Function() New SolidBrush(Color.Magenta))

        ''' <summary>
        ''' Clears the upper layers to their transparent colour. Each thread has its own brush:
        ''' the workers draw while the window paints, and one brush used by both at once fails
        ''' under Mono.
        ''' </summary>
        Public Shared ReadOnly Property MAGENTA_BRUSH() As SolidBrush
            Get
                Return s_magenta.Value
            End Get
        End Property
        Public Const APP_NAME As String = "BRARETEC"
        Public Const MAX_WIN_LIMIT_MULTIPLE As Integer = 10
        Public Const TOTAL As String = "Total: $"

        ''' <summary>
        ''' Each wheel's numbers and the angle of their pockets on the first frame of the wheel
        ''' strip, the pockets lying evenly round it in wheel order from the zero.
        ''' </summary>
        Public NotInheritable Class Roulette
            Public Shared ReadOnly ROULETTE_AMERICAN As Hashtable = PocketAngles(Casino.Roulette.Roulette.Numbers(Casino.TableGame.Roulette.Type.American), 275)
            Public Shared ReadOnly ROULETTE_EUROPEAN As Hashtable = PocketAngles(Casino.Roulette.Roulette.Numbers(Casino.TableGame.Roulette.Type.European), 95)

            Private Shared Function PocketAngles(ByVal numbers() As Integer, ByVal zeroAngle As Integer) As Hashtable
                Dim angles As New Hashtable
                For pocket As Integer = 0 To numbers.Length - 1
                    angles(numbers(pocket)) = (zeroAngle + pocket * 360 \ numbers.Length) Mod 360
                Next
                Return angles
            End Function
        End Class
    End Class

    ''' <summary>
    ''' GetObject gives a Bitmap for a .png, the text for a .dat and the stream for a .wav.
    ''' </summary>
    Private NotInheritable Class EmbeddedFiles
        Inherits ResourceManager

        Public Overrides Function GetObject(ByVal name As String, ByVal culture As Globalization.CultureInfo) As Object
            Dim stream As Stream = GetType(EmbeddedFiles).Assembly.GetManifestResourceStream(name)

            If stream Is Nothing Then
                Throw New MissingManifestResourceException(name)
            End If

            Select Case Path.GetExtension(name).ToLowerInvariant()
                Case ".png"
                    Return New Bitmap(stream)
                Case ".dat"
                    Using reader As New StreamReader(stream)
                        Return reader.ReadToEnd()
                    End Using
                Case Else
                    Return stream
            End Select
        End Function

        Public Overrides Function GetObject(ByVal name As String) As Object
            Return GetObject(name, Nothing)
        End Function
    End Class

End Module
