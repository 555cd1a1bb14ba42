' Stand-in for the ERP framework (RBControl): supplier orders and their positions, the stock
' rotations and tracking numbers that deliveries book, and the objects around them.

Public Class Orders
    Inherits BaseClassData

    Private _ordersPositions As List(Of OrdersPosition)
    Private _deliveryGUID As String

    Public Property ordersID As Integer?
    Public Property vendorID As Integer?
    Public Property deliveryCustomerID As Integer?
    Public Property headerText As String
    Public Property deliveryComplete As Boolean
    Public Property transmitted As Boolean
    Public Property transmissionBlock As Boolean
    Public Property dropShipment As Boolean
    Public Property documentPrinted As Date?
    Public Property inventoryLocation As String
    Public Property modifyTime As Date
    Public Property modifiedByName As String

    Public ReadOnly Property modifiedBy As User
        Get
            Return New User With {.abbreviatedName = modifiedByName}
        End Get
    End Property

    Public ReadOnly Property deliveryCustomer As Customer
        Get
            Return If(deliveryCustomerID.HasValue, ObjectCreationManager.getObjectByID(deliveryCustomerID.Value, GetType(Customer), RootNameSpace), Nothing)
        End Get
    End Property

    Public ReadOnly Property ordersPositions As List(Of OrdersPosition)
        Get
            If IsNothing(_ordersPositions) Then _ordersPositions = loadParts(Of OrdersPosition)("ordersID", ordersID, "position")
            Return _ordersPositions
        End Get
    End Property

    ''' <summary>
    ''' True when the database holds positions of the order that the loaded list lacks.
    ''' </summary>
    Public ReadOnly Property isMissingPositionsFromDatabase As Boolean
        Get
            Dim loaded = ordersPositions.Select(Function(p) p.ordersPositionID)
            Return loadParts(Of OrdersPosition)("ordersID", ordersID).Any(Function(p) Not loaded.Contains(p.ordersPositionID))
        End Get
    End Property

    Public ReadOnly Property fullyCancellated As Boolean
        Get
            Return ordersPositions.Count > 0 AndAlso ordersPositions.All(Function(p) p.cancellation)
        End Get
    End Property

    Public ReadOnly Property containsCancellatedPosition As Boolean
        Get
            Return ordersPositions.Any(Function(p) p.cancellation)
        End Get
    End Property

    ''' <summary>
    ''' The mandates whose positions are linked to the order's positions.
    ''' </summary>
    Public ReadOnly Property mandateList As List(Of Mandate)
        Get
            Return ordersPositions.SelectMany(Function(p) p.mandatePositionList).Select(Function(mp) mp.mandate).
                Where(Function(m) Not IsNothing(m)).GroupBy(Function(m) m.mandateID).Select(Function(g) g.First()).ToList()
        End Get
    End Property

    Public Function getDeliveryGUID() As String
        If IsNothing(_deliveryGUID) Then _deliveryGUID = Guid.NewGuid().ToString()
        Return _deliveryGUID
    End Function

    Public Overrides ReadOnly Property translatedDocumentName As String
        Get
            Return "Bestellung " & ordersID
        End Get
    End Property

    ''' <summary>
    ''' Saves the order with its positions; it is complete once every position is complete or
    ''' cancelled.
    ''' </summary>
    Public Overrides Function Save() As Integer
        modifyTime = Now
        MyBase.Save()
        ordersPositions.ForEach(Sub(p) savePart(p, "ordersID"))
        Dim complete = ordersPositions.Count > 0 AndAlso ordersPositions.All(Function(p) p.deliveryComplete OrElse p.cancellation)
        If complete <> deliveryComplete Then
            deliveryComplete = complete
            MyBase.Save()
        End If
        Return ordersID.Value
    End Function

End Class

Public Class User
    Public Property abbreviatedName As String
End Class

Public Class OrdersPosition
    Inherits BaseClassData

    Private _articleProp As Article
    Private _newArticleTrackingNumber As ArticleTrackingNumber

    Public Property ordersPositionID As Integer?
    Public Property ordersID As Integer?
    Public Property articleID As Integer?
    Public Property position As Integer?
    Public Property articleNo As String
    Public Property orderArticleNo As String
    Public Property amount As Decimal
    Public Property deliveredAmount As Decimal
    Public Property newDeliveredAmount As Decimal
    Public Property cancellation As Boolean
    Public Property deliveryComplete As Boolean
    Public Property deliveryDate As Date?

    Public ReadOnly Property articleProp As Article
        Get
            If IsNothing(_articleProp) AndAlso articleID.HasValue Then _articleProp = ObjectCreationManager.getObjectByID(articleID.Value, GetType(Article), RootNameSpace)
            Return _articleProp
        End Get
    End Property

    Public ReadOnly Property article As Article
        Get
            Return articleProp
        End Get
    End Property

    ''' <summary>
    ''' The ordered pieces: packages times the article's shipping unit.
    ''' </summary>
    Public ReadOnly Property quantity As Decimal
        Get
            Return amount * If(IsNothing(articleProp), 1D, articleProp.articleMed.shippingUnit.GetValueOrDefault(1D))
        End Get
    End Property

    ''' <summary>
    ''' The mandate positions (of the ExternalHub or main database) that this position supplies.
    ''' </summary>
    Public ReadOnly Property mandatePositionList As List(Of MandatePosition)
        Get
            Return loadParts(Of MandatePosition)("ordersPositionID", ordersPositionID)
        End Get
    End Property

    Private _mandatePosition As MandatePosition

    ''' <summary>
    ''' The linked mandate position when there is exactly one, else Nothing.
    ''' </summary>
    Public ReadOnly Property mandatePosition As MandatePosition
        Get
            If IsNothing(_mandatePosition) Then
                Dim list = mandatePositionList
                If list.Count = 1 Then _mandatePosition = list(0)
            End If
            Return _mandatePosition
        End Get
    End Property

    Public ReadOnly Property newArticleTrackingNumber As ArticleTrackingNumber
        Get
            If IsNothing(_newArticleTrackingNumber) Then _newArticleTrackingNumber = New ArticleTrackingNumber With {.articleID = articleID, .RootNameSpace = RootNameSpace}
            Return _newArticleTrackingNumber
        End Get
    End Property

    ''' <summary>
    ''' Saves the tracking number filled so far and starts a new one.
    ''' </summary>
    Public Function saveCurrentTrackingNumberWithoutBookedAmount() As Boolean
        Dim saved = newArticleTrackingNumber.Save() > 0
        _newArticleTrackingNumber = Nothing
        Return saved
    End Function

    ''' <summary>
    ''' Books the newly delivered amount; the position is complete once all is delivered.
    ''' </summary>
    Public Overrides Function Save() As Integer
        deliveredAmount += newDeliveredAmount
        newDeliveredAmount = 0
        deliveryComplete = deliveryComplete OrElse (amount > 0 AndAlso deliveredAmount >= amount)
        If Not IsNothing(_articleProp) Then _articleProp.Save()
        Return MyBase.Save()
    End Function

End Class

Public Class ArticleTrackingNumber
    Inherits BaseClassData

    Public Property articleTrackingNumberID As Integer?
    Public Property articleID As Integer?
    Public Property trackingNumber As String
    Public Property amount As Decimal
    Public Property mandatePositionID As Integer?
    Public Property mandatePosition As MandatePosition
    Public Property outgoingDate As Date?
    Public Property expirationDate As Date?
    Public Property outgoingStockRotation As StockRotation

    Public Overrides Function Save() As Integer
        If Not IsNothing(outgoingStockRotation) Then outgoingStockRotation.Save()
        Return MyBase.Save()
    End Function

End Class

Public Class StockRotation
    Inherits BaseClassData

    Private _article As Article

    Public Sub New()
    End Sub

    Public Sub New(isNew As Boolean)
        editMode = isNew
    End Sub

    Public Property stockRotationID As Integer?
    Public Property articleID As Integer?
    Public Property amount As Decimal
    Public Property referencedID As Integer?
    Public Property referencedTable As String
    Public Property DeliveryGUID As String
    Public Property packageNumber As String
    Public Property rotationTypeToken As String
    Public Property deliveryServiceName As String
    Public Property referencedObject As BaseClassData

    ''' <summary>
    ''' The article the rotation moves; it becomes the article's current stock rotation.
    ''' </summary>
    Public Property Article As Article
        Get
            Return _article
        End Get
        Set(value As Article)
            _article = value
            articleID = value.articleID
            value.stockRotation = Me
        End Set
    End Property

    Public Property deliveryService As Dictionary
        Get
            Return SystemOptionsManager.DeliveryServiceList.Find(Function(d) d.value = deliveryServiceName)
        End Get
        Set(value As Dictionary)
            deliveryServiceName = If(IsNothing(value), Nothing, value.value)
        End Set
    End Property

    Public Property rotationType As ObjectType.StockRotationType
        Get
            Return New ObjectType.StockRotationType With {.typeToken = rotationTypeToken}
        End Get
        Set(value As ObjectType.StockRotationType)
            rotationTypeToken = value.typeToken
        End Set
    End Property

End Class

Public Class ObjectType

    Public Enum StockRotationTypes
        Lieferschein
        KundenEigenentnahme
    End Enum

    Public Class StockRotationType
        Public Property typeToken As String
    End Class

    Public Shared ReadOnly stockRotationTypeTokens As New Generic.Dictionary(Of StockRotationTypes, String) From {
        {StockRotationTypes.Lieferschein, "LS"},
        {StockRotationTypes.KundenEigenentnahme, "KE"}
    }

    Public Shared Function getStockRotationType(type As StockRotationTypes) As StockRotationType
        Return New StockRotationType With {.typeToken = stockRotationTypeTokens(type)}
    End Function

End Class

''' <summary>
''' An entry of one of the ERP's value lists (dictionaryName), such as the delivery services.
''' </summary>
Public Class Dictionary
    Inherits BaseClassData

    Public Property dictionaryID As Integer?
    Public Property dictionaryName As String
    Public Property value As String
    Public Property description As String

End Class

Public Class Vendor
    Inherits BaseClassData

    Public Property vendorID As Integer?
    Public Property name1 As String

End Class
