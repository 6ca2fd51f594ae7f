''' <summary>
''' A plug-in's AccessLevel as it reports it: 1 free, 2 licensed, 3 runs unlicensed in lite mode,
''' hs4plugin a plug-in that needs a licence of this product (its Sku names VALBEDEX).
''' </summary>
Public Enum eLicenseAccessLevel As Integer
    hs4plugin = 4
End Enum
