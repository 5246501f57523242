''' <summary>
''' How a strategy's items reach the cluster. Undefined takes the cloud settings'
''' DefaultSerializationMode.
''' </summary>
Public Enum CacheDistributionType
    Undefined
    NotDistributed
    Serialized
    LOCALMASTER
End Enum

Public Enum ConcurrencyMode
    NoConcurrency
    Optimistic
    PessimisticPut
    PessimisticGet
End Enum

Public Enum BatchMode
    NoBatch
    Bundle
End Enum

Public Enum TimeOutMode
    Unchanged
    Constant
    AdditiveConstant
    MultiplicativeConstant
    NoTimeOut
End Enum

Public Enum CachingKeyProcessing
    None
    Format
    Filter
End Enum

Public Enum StrategyType
    [Default]
    Key
    Group
End Enum

''' <summary>
''' The names are the keys of the status texts in the module's shared resource file.
''' </summary>
Public Enum DistributedCachingStatus
    Stopped
    Started
    InternalError
End Enum

Namespace Client

    Public Enum NodeLocator
        DefaultLocator
        SingleNode
    End Enum

    Public Enum KeyTransformer
        DefaultKeyTransformer
        Base64
        Sha1
        TigerHash
    End Enum

End Namespace

Namespace Analysis

    Public Enum CacheTimings
        Init
        [Shared]
        EXTPROVIDERINIT
    End Enum

    Public Class CacheStepProperty
        Public Const NbEndPoints As String = "NbEndPoints"
    End Class

End Namespace
