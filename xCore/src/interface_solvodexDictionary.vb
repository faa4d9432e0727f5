' IymwDictionary_Core exposes an AdditionalParameters dictionary. IymwDictionary adds a ListType
' taken from solvodexDictionary.EnumListTypes.
Namespace xCore
    Public Interface IymwDictionary_Core
        Property AdditionalParameters As solvodexDictionary
    End Interface

    Public Interface IymwDictionary
        Inherits IymwDictionary_Core

        Property ListType As solvodexDictionary.EnumListTypes
    End Interface
End Namespace
