''' <summary>
''' Holds the one plug-in object that HSPI and the rest of the plug-in hand their calls to.
''' </summary>
Public Module Main
    Public plugin As New CurrentPlugin
End Module
