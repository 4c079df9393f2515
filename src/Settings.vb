''' <summary>
''' The program's settings. FeatureBits is the licence gate that the shuffles and rolls read.
''' </summary>
Friend Module Settings

    Public FeatureBits As Integer

End Module
