Namespace FenbeLia
    ''' <summary>
    ''' Which serializer should we use?
    ''' </summary>
    Public Enum CacheSerializer
        ''' <summary>
        ''' The values are explicit, so renumbering changes the serializer any stored number
        ''' selects.
        ''' </summary>
        NetDataContractSerializer = 0
        NewtonSoft = 1
    End Enum
End Namespace
