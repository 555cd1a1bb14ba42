' Stand-in for the ERP framework (RBControl): the business objects the module reads and writes,
' with the members its files use. Each is stored by BaseClassData in a table of its own.

Public Class Customer
    Inherits BaseClassData

    Public Property customerID As Integer?
    Public Property name1 As String
    Public Property name2 As String
    Public Property street As String
    Public Property location As String
    Public Property postcode As String

    ''' <summary>
    ''' The customer's extra fields are the columns of the table CustomerExtraField.
    ''' </summary>
    Public ReadOnly Property extraFieldTableAvailable As Boolean
        Get
            Return DBs.DataBaseManager.getDataTable("SELECT name FROM sqlite_master WHERE type = 'table' AND name = 'CustomerExtraField'", RootNameSpace).Rows.Count > 0
        End Get
    End Property

    Public ReadOnly Property extraFieldRow As DataRow
        Get
            Dim rows = DBs.DataBaseManager.getDataTable("SELECT * FROM CustomerExtraField WHERE customerID = @p0", RootNameSpace, customerID).Rows
            Return If(rows.Count > 0, rows(0), Nothing)
        End Get
    End Property

    Public Function extraFieldAvailable(name As String) As Boolean
        Dim row = extraFieldRow
        Return Not IsNothing(row) AndAlso row.Table.Columns.Contains(name) AndAlso Not String.IsNullOrEmpty(row(name).ToString())
    End Function

    Public Overrides ReadOnly Property translatedFullDocumentName As String
        Get
            Return "Kunde " & customerID & " " & name1
        End Get
    End Property

End Class

Public Class Article
    Inherits BaseClassData

    Private _articleMed As ArticleMed

    Public Property articleID As Integer?
    Public Property vendorID As Integer?
    Public Property articleNo As String
    Public Property description As String
    Public Property description2 As String
    Public Property unit As String
    Public Property orderArticleNo As String
    Public Property isDeletedState As Boolean
    Public Property successorArticleID As Integer?
    Public Property isSerialNumberArticle As Boolean
    Public Property isLotNumberArticle As Boolean
    Public Property externalInventoryLocation As String
    Public Property isLocationConfirmed As Boolean
    Public Property stockRotation As StockRotation
    Public Property imagePath As String

    Public ReadOnly Property successorArticle As Article
        Get
            If Not successorArticleID.HasValue Then Return Nothing
            Return ObjectCreationManager.getObjectByID(successorArticleID.Value, GetType(Article), RootNameSpace)
        End Get
    End Property

    Public ReadOnly Property articleMed As ArticleMed
        Get
            If IsNothing(_articleMed) Then _articleMed = loadPart(Of ArticleMed)("articleID", articleID)
            Return _articleMed
        End Get
    End Property

    Public Overrides ReadOnly Property translatedFullDocumentName As String
        Get
            Return "Artikel " & articleNo & " " & description
        End Get
    End Property

    Public Overrides Function Save() As Integer
        MyBase.Save()
        savePart(articleMed, "articleID")
        Return articleID.Value
    End Function

End Class

Public Class ArticleMed
    Inherits BaseClassData

    Public Property articleMedID As Integer?
    Public Property articleID As Integer?
    Public Property shippingUnit As Decimal?
    Public Property medicalSupply As Boolean

End Class

Public Class Mandate
    Inherits BaseClassData

    Private _mandatePositions As List(Of MandatePosition)

    Public Property mandateID As Integer?
    Public Property internalDescription As String
    Public Property headerText As String
    Public Property customerID As Integer?
    Public Property deliveryCustomerID As Integer?

    Public ReadOnly Property mandatePositions As List(Of MandatePosition)
        Get
            If IsNothing(_mandatePositions) Then
                _mandatePositions = loadParts(Of MandatePosition)("mandateID", mandateID, "position")
                _mandatePositions.ForEach(Sub(p) p.mandate = Me)
            End If
            Return _mandatePositions
        End Get
    End Property

    Public ReadOnly Property positions As List(Of MandatePosition)
        Get
            Return mandatePositions
        End Get
    End Property

    Public Sub addPositionItem(position As MandatePosition)
        position.mandate = Me
        mandatePositions.Add(position)
    End Sub

    ''' <summary>
    ''' Numbers the positions 1, 2, ... in their order.
    ''' </summary>
    Public Sub recountPositions(Optional markModified As Boolean = True)
        For i As Integer = 0 To mandatePositions.Count - 1
            mandatePositions(i).position = i + 1
        Next
        If markModified Then isModified = True
    End Sub

    ''' <summary>
    ''' Saves the mandate with its new positions and those in edit; a position loaded and left as
    ''' it was is not written, so that it does not overwrite another instance of it that was edited.
    ''' </summary>
    Public Overrides Function Save() As Integer
        MyBase.Save()
        mandatePositions.Where(Function(p) p.editMode OrElse Not p.mandatePositionID.HasValue).ToList().ForEach(Sub(p) savePart(p, "mandateID"))
        Return mandateID.Value
    End Function

End Class

Public Class MandatePosition
    Inherits BaseClassData

    Private _articleProp As Article
    Private _mandatePositionMed As MandatePositionMed

    Public Property mandatePositionID As Integer?
    Public Property mandateID As Integer?
    Public Property articleID As Integer?
    Public Property amount As Decimal
    Public Property dropShipment As Boolean
    Public Property position As Integer?
    Public Property ordersPositionID As Integer?
    Public Property bookedAmount As Decimal
    Public Property deliverableAmount As Decimal
    Public Property preDeliverableAmount As Decimal
    Public Property deliveryDate As Date?
    Public Property dropShipmentOutgoingStockRotationID As Integer?
    Public Property dropShipmentOutgoingStockRotation As StockRotation

    Private _mandate As Mandate

    ''' <summary>
    ''' The mandate of the position; loaded with this position in its list of positions.
    ''' </summary>
    Public Property mandate As Mandate
        Get
            If IsNothing(_mandate) AndAlso mandateID.HasValue Then
                _mandate = ObjectCreationManager.getObjectByID(mandateID.Value, GetType(Mandate), RootNameSpace)
                Dim index = _mandate.mandatePositions.FindIndex(Function(p) p.mandatePositionID = mandatePositionID)
                If index >= 0 Then _mandate.mandatePositions(index) = Me
            End If
            Return _mandate
        End Get
        Set(value As Mandate)
            _mandate = value
        End Set
    End Property

    Public ReadOnly Property articleProp As Article
        Get
            If IsNothing(_articleProp) AndAlso articleID.HasValue Then _articleProp = ObjectCreationManager.getObjectByID(articleID.Value, GetType(Article), Configs.DranolorNGConfig.RootNameSpace)
            Return _articleProp
        End Get
    End Property

    ''' <summary>
    ''' Sets the article of the position. A deleted article is replaced by its successor; one
    ''' without a successor is not set.
    ''' </summary>
    Public Property article(Optional askUser As Boolean = True) As Article
        Get
            Return articleProp
        End Get
        Set(value As Article)
            If Not IsNothing(value) AndAlso value.isDeletedState Then value = value.successorArticle
            _articleProp = value
            articleID = If(IsNothing(value), Nothing, value.articleID)
        End Set
    End Property

    Public ReadOnly Property mandatePositionMed As MandatePositionMed
        Get
            If IsNothing(_mandatePositionMed) Then _mandatePositionMed = loadPart(Of MandatePositionMed)("mandatePositionID", mandatePositionID)
            Return _mandatePositionMed
        End Get
    End Property

    Public Overrides Function Save() As Integer
        If Not IsNothing(dropShipmentOutgoingStockRotation) Then dropShipmentOutgoingStockRotationID = dropShipmentOutgoingStockRotation.Save()
        MyBase.Save()
        savePart(mandatePositionMed, "mandatePositionID")
        Return mandatePositionID.Value
    End Function

End Class

Public Class MandatePositionMed
    Inherits BaseClassData

    Public Property mandatePositionMedID As Integer?
    Public Property mandatePositionID As Integer?
    Public Property medicalSupply As Boolean
    Public Property CMDeliveryNo As String

End Class
