Namespace SyvoNia.AlvoTra
''' <summary>
''' Store wrapper read for object version 101 (see SQLReader_Device): the same named-key store as
''' clsDBStore, whose HSPlugExtraData entry holds a clsPlugExtraDataV2.
''' </summary>
<Serializable()> Public Class clsDBStoreV2
    Inherits Scheduler.clsDBStore
End Class
End Namespace
