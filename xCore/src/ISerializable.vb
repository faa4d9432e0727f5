' Contract for objects that write themselves to a string and restore their state from one.
Namespace xCore
    Public Interface ISerializable
        Function Serialize() As String
        Sub Deserialize(Data As String)
    End Interface
End Namespace
