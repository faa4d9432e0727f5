' Calendar choices that Json.NET serializes as their names rather than as numbers.
Namespace xCore
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))> _
    Public Enum CalendarType
        Gregorian
        Hebrew
    End Enum
End Namespace
