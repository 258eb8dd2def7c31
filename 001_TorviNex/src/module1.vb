''' <summary>
''' Holds one shared Setting, built on first access, which reads Config.
''' </summary>
Public Module module1

    Public Settings As New Setting

End Module
