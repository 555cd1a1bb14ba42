''' <summary>
''' Holds one shop article as a value type of public String fields, so prices, VAT, amounts and
''' special-price start and stop values stay text for callers to parse; assigning a copy duplicates
''' every field, and unset fields are Nothing.
''' </summary>
Public Structure ShopArticleColumns
    Public ArticleState As String
    Public Description1 As String
    Public Description2 As String
    Public ArticleText As String
    Public ArticleNo As String
    Public ArticleGroup As String
    Public VAT As String
    Public Cost As String
    Public RetailPrice1 As String
    Public RRP As String
    Public MedicalSupply As String
    Public MedicalAidNo As String
    Public PZNNo As String
    Public Medicine As String
    Public ShippingUnit As String
    Public PriceUnit As String
    Public Searchword As String
    Public ArticleSpecialPriceValue As String
    Public ArticleSpecialPriceStart As String
    Public ArticleSpecialPriceStop As String
    Public BulkAmount1 As String
    Public BulkPrice1 As String
    Public BulkAmount2 As String
    Public BulkPrice2 As String
End Structure
