''' <summary>
''' Holds one Setting instance that all code in the program shares.
''' </summary>
Public Module module1
    Public Settings As New Setting()

End Module
