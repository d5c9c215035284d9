''' <summary>
''' Value pair holding one event's name and its data as strings.
''' </summary>
Public Structure ExternalEvent

    Dim EventName As String
    Dim EventData As String

End Structure
