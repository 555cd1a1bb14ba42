''' <summary>
''' Groups fourteen public String fields into one value type with no logic. Because it is a
''' Structure, assigning it copies every field, and any field left unset stays Nothing.
''' </summary>
Public Structure ShopColumnNames
    Public ShopArticleState As String
    Public ShopArticleDescription1 As String
    Public ShopArticleDescription2 As String
    Public ShopArticleText As String
    Public ShopArticleNo As String
    Public ShopArticleGroup As String
    Public ShopMedicalSupply As String
    Public ShopMedicine As String
    Public ShopVAT As String
    Public ShopCost As String
    Public ShopRetailPrice1 As String
    Public ShopRRP As String
    Public ShopShippingUnit As String
    Public ShopSearchword As String
End Structure
