''' <summary>
''' The PC/SC handles and the last status words, shared by every ICCCard.
''' </summary>
Public Module PublicWork
    Public context_handle As IntPtr
    Public card_handle As IntPtr
    Public Sw1Status As String
    Public Sw2Status As String
    Public Sw12Status As String
End Module
