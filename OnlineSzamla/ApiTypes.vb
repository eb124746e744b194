''' <summary>
''' Számla irány: OUT - kimenő (OUTBOUND), IN - bejövő (INBOUND)
''' </summary>
Public Enum InvoiceDirectionType
    <XmlEnum("OUTBOUND")> OUT
    <XmlEnum("INBOUND")> [IN]
End Enum

''' <summary>
''' Számlaművelet típusa
''' </summary>
Public Enum ManageInvoiceOperationType
    CREATE
    MODIFY
    STORNO
End Enum

''' <summary>
''' A feldolgozás eredménye
''' </summary>
Public Enum FunctionCodeType
    OK
    [ERROR]
End Enum

''' <summary>
''' A számla feldolgozási státusza
''' </summary>
Public Enum InvoiceStatusType
    RECEIVED
    PROCESSING
    SAVED
    DONE
    ABORTED
End Enum

''' <summary>
''' Alap válasz eredmény
''' </summary>
Public Class BasicResultType
    Public funcCode As FunctionCodeType
    Public errorCode As String
    Public message As String
End Class

''' <summary>
''' Számla és érvénytelenítés beküldés válasza
''' </summary>
Public Class ManageResponseType
    Public result As BasicResultType
    Public transactionId As String
End Class

''' <summary>
''' Validációs üzenet (technikai vagy üzleti)
''' </summary>
Public Class ValidationMessageType
    Public validationResultCode As String
    Public validationErrorCode As String
    Public message As String
End Class

''' <summary>
''' Egy számlaművelet feldolgozási eredménye
''' </summary>
Public Class ProcessingResultType
    Public index As Integer
    Public invoiceStatus As InvoiceStatusType
    Public technicalValidationMessages() As ValidationMessageType
    Public businessValidationMessages() As ValidationMessageType
    Public compressedContentIndicator As Boolean
    Public originalRequest As String
End Class

''' <summary>
''' Tranzakció státusz lekérdezés válasza
''' </summary>
Public Class TransactionStatusResponseType
    Public result As BasicResultType
    <XmlArrayItem("processingResult")> Public processingResults() As ProcessingResultType
End Class

''' <summary>
''' Dátum intervallum (yyyy-MM-dd)
''' </summary>
Public Class DateIntervalParamType
    Public dateFrom As String
    Public dateTo As String
End Class

''' <summary>
''' Időpont intervallum (UTC)
''' </summary>
Public Class DateTimeIntervalParamType
    Public dateTimeFrom As DateTime
    Public dateTimeTo As DateTime
End Class

''' <summary>
''' Beküldött tranzakció
''' </summary>
Public Class TransactionType
    Public transactionId As String
    Public requestStatus As String
    Public technicalAnnulment As String
    Public originalRequestVersion As String
    Public itemCount As String
    Public insDate As String
    Public insCusUser As String
    Public source As String
End Class

''' <summary>
''' Tranzakció lista eredmény
''' </summary>
Public Class TransactionListResultType
    Public currentPage As Integer
    Public availablePage As Integer
    Public transaction() As TransactionType
End Class

''' <summary>
''' Számlaszám alapú lekérdezés
''' </summary>
Public Class InvoiceNumberQueryType
    Public invoiceNumber As String
    Public invoiceDirection As InvoiceDirectionType
    Public supplierTaxNumber As String
End Class

''' <summary>
''' Audit adatok
''' </summary>
Public Class AuditDataType
    Public insdate As String
    Public insCusUser As String
    Public source As String
    Public transactionId As String
    Public index As String
    Public originalRequestVersion As String
End Class

''' <summary>
''' Számla adat lekérdezés eredménye
''' </summary>
Public Class InvoiceDataResultType
    Public invoiceData As String
    Public auditData As AuditDataType
    Public compressedContentIndicator As Boolean
    Public electronicInvoiceHash As String
End Class

''' <summary>
''' Számla adat lekérdezés válasza
''' </summary>
Public Class QueryInvoiceDataResponseType
    Public invoiceDataResult As InvoiceDataResultType
End Class

''' <summary>
''' Kötelező lekérdezési paraméterek (egyik kötelező)
''' </summary>
Public Class MandatoryQueryParamsType
    Public invoiceIssueDate As DateIntervalParamType
    Public insDate As DateTimeIntervalParamType
    Public originalInvoiceNumber As String
End Class

''' <summary>
''' Kiegészítő lekérdezési paraméterek
''' </summary>
Public Class AdditionalQueryParamsType
    Public taxNumber As String
    Public name As String
    Public invoiceCategory As String
    Public paymentMethod As String
    Public invoiceAppearance As String
    Public source As String
    Public currency As String
End Class

''' <summary>
''' Számla kivonat lekérdezési paraméterek
''' </summary>
Public Class InvoiceQueryParamsType
    Public mandatoryQueryParams As MandatoryQueryParamsType
    Public additionalQueryParams As AdditionalQueryParamsType
End Class

''' <summary>
''' Számla kivonat
''' </summary>
Public Class InvoiceDigestType
    Public invoiceNumber As String
    Public invoiceOperation As String
    Public invoiceCategory As String
    Public invoiceIssueDate As String
    Public supplierTaxNumber As String
    Public supplierName As String
    Public customerTaxNumber As String
    Public customerName As String
    Public paymentMethod As String
    Public paymentDate As String
    Public invoiceAppearance As String
    Public source As String
    Public invoiceDeliveryDate As String
    Public currency As String
    Public invoiceNetAmount As String
    Public invoiceNetAmountHUF As String
    Public invoiceVatAmount As String
    Public invoiceVatAmountHUF As String
    Public transactionId As String
    Public index As String
    Public originalInvoiceNumber As String
    Public modificationIndex As String
    Public insDate As String
    Public completenessIndicator As String
End Class

''' <summary>
''' Számla kivonat lekérdezés eredménye
''' </summary>
Public Class InvoiceDigestResultType
    Public currentPage As Integer
    Public availablePage As Integer
    Public invoiceDigest() As InvoiceDigestType
End Class

''' <summary>
''' Számlalánc lekérdezés
''' </summary>
Public Class InvoiceChainQueryType
    Public invoiceNumber As String
    Public invoiceDirection As InvoiceDirectionType
    Public taxNumber As String
End Class

''' <summary>
''' Számlalánc elem kivonata
''' </summary>
Public Class InvoiceChainDigestType
    Public invoiceNumber As String
    Public invoiceOperation As String
    Public supplierTaxNumber As String
    Public customerTaxNumber As String
    Public insDate As String
    Public originalRequestVersion As String
End Class

''' <summary>
''' Módosító okirat hivatkozás
''' </summary>
Public Class InvoiceReferenceDataType
    Public originalInvoiceNumber As String
    Public modificationIndex As String
End Class

''' <summary>
''' Számlalánc elem
''' </summary>
Public Class InvoiceChainElementType
    Public invoiceChainDigest As InvoiceChainDigestType
    Public invoiceReferenceData As InvoiceReferenceDataType
End Class

''' <summary>
''' Számlalánc lekérdezés eredménye
''' </summary>
Public Class InvoiceChainDigestResultType
    Public currentPage As Integer
    Public availablePage As Integer
    Public invoiceChainElement() As InvoiceChainElementType
End Class
