''' <summary>
''' Declares the data shapes exchanged with an e-invoicing service: a token reply, a nested invoice
''' tree, a submission envelope that carries documents as strings, and reply shapes for accepted,
''' rejected, invalid and detailed documents. Every type here holds only auto-properties and no
''' logic, so outside code fills and reads them. In the invoice tree almost every field is a List of
''' small classes whose value sits in P__P. Several sibling classes reuse one name with different
''' members, so the type named at each property decides which members exist at that point of the
''' tree.
''' </summary>
Public Class eInvoice
    ''' <summary>
    ''' Token reply. expires_in is an Integer, so a reply that lacks it leaves the property at 0
    ''' rather than Nothing, and any expiry worked out from it would then be immediate.
    ''' </summary>
    Public Class TaxpayerSystem
        Public Property access_token As String
        Public Property expires_in As Integer
        Public Property token_type As String
        Public Property scope As String
    End Class

    ''' <summary>
    ''' Groups the classes of the invoice tree. Inside this class a bare name such as ID, Invoice or
    ''' TaxScheme resolves to the nested class here before any same-named class elsewhere in
    ''' eInvoice. That is why properties needing another shape qualify it, as in
    ''' Invoice_Initial_ID.ID.
    ''' </summary>
    Public Class DocumentInvoice
        ''' <summary>
        ''' The supplier side uses DocumentInvoice.Party, which has IndustryClassificationCode,
        ''' while the customer side uses AccountingCustomerParty_Class.Party, which has none; a
        ''' field added to one party shape is not seen by the other.
        ''' </summary>
        Public Class AccountingSupplierParty
            Public Property AdditionalAccountID As List(Of AdditionalAccountID)
            Public Property Party As List(Of Party)
        End Class
        ''' <summary>
        ''' Carries schemeAgencyName beside its value, where ID carries schemeID instead.
        ''' </summary>
        Public Class AdditionalAccountID
            Public Property P__P As String
            Public Property schemeAgencyName As String
        End Class
        ''' <summary>
        ''' Header-level reference with ID, DocumentType and DocumentDescription; the class of the
        ''' same name inside Invoice_BillingReference holds only ID, so the two are not
        ''' interchangeable.
        ''' </summary>
        Public Class AdditionalDocumentReference
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property DocumentType As List(Of DocumentType)
            Public Property DocumentDescription As List(Of DocumentDescription)
        End Class
        Public Class AddressLine
            Public Property Line As List(Of Line)
        End Class
        ''' <summary>
        ''' Line-level allowance or charge, reached from InvoiceLine. Unlike
        ''' Invoice_header_AllowanceCharge.AllowanceCharge, used at the header, it has
        ''' MultiplierFactorNumeric.
        ''' </summary>
        Public Class AllowanceCharge
            Public Property ChargeIndicator As List(Of ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of AllowanceChargeReason)
            Public Property MultiplierFactorNumeric As List(Of MultiplierFactorNumeric)
            Public Property Amount As List(Of Amount)
        End Class
        Public Class AllowanceChargeReason
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Each amount class pairs a Double with currencyID. A Double never assigned reads 0, so a
        ''' missing amount and a zero amount look the same to anyone reading P__P.
        ''' </summary>
        Public Class AllowanceTotalAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class Amount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        ''' <summary>
        ''' P__P is Boolean, so an element created without a value reads False.
        ''' </summary>
        Public Class ChargeIndicator
            Public Property P__P As Boolean
        End Class
        Public Class ChargeTotalAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class CityName
            Public Property P__P As String
        End Class
        Public Class CommodityClassification
            Public Property ItemClassificationCode As List(Of ItemClassificationCode)
        End Class
        Public Class Contact
            Public Property Telephone As List(Of Telephone)
            Public Property ElectronicMail As List(Of ElectronicMail)
        End Class
        Public Class Country
            Public Property IdentificationCode As List(Of IdentificationCode)
        End Class
        Public Class CountrySubentityCode
            Public Property P__P As String
        End Class
        Public Class Delivery
            Public Property DeliveryParty As List(Of DeliveryParty)
            Public Property Shipment As List(Of Shipment)
        End Class
        Public Class DeliveryParty
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyIdentification As List(Of PartyIdentification)
        End Class
        Public Class Description
            Public Property P__P As String
        End Class
        Public Class DocumentCurrencyCode
            Public Property P__P As String
        End Class
        Public Class TaxCurrencyCode
            Public Property P__P As String
        End Class
        Public Class DocumentDescription
            Public Property P__P As String
        End Class
        Public Class DocumentType
            Public Property P__P As String
        End Class
        Public Class ElectronicMail
            Public Property P__P As String
        End Class
        Public Class EndDate
            Public Property P__P As String
        End Class
        Public Class FreightAllowanceCharge
            Public Property ChargeIndicator As List(Of ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of AllowanceChargeReason)
            Public Property Amount As List(Of Amount)
        End Class
        ''' <summary>
        ''' Used by PartyIdentification and TaxScheme in this class; the IDs of the invoice, lines,
        ''' shipments, prepaid payments and tax categories use Invoice_Initial_ID.ID, which has no
        ''' schemeID.
        ''' </summary>
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
        End Class
        ''' <summary>
        ''' Country uses this shape with listID and listAgencyID; OriginCountry uses
        ''' InvoiceLine_ItemSub.IdentificationCode, which holds only P__P.
        ''' </summary>
        Public Class IdentificationCode
            Public Property P__P As String
            Public Property listID As String
            Public Property listAgencyID As String
        End Class
        Public Class IndustryClassificationCode
            Public Property P__P As String
            Public Property name As String
        End Class
        ''' <summary>
        ''' Body of one invoice. Each member is a List even where one value is expected, so a single
        ''' issue date is stored as a list of one IssueDate whose P__P holds the text. A list never
        ''' assigned stays Nothing, so reading IssueDate(0) needs the list to exist and hold an
        ''' element, or it throws.
        ''' </summary>
        Public Class Invoice
            ''' <summary>
            ''' The invoice number uses the ID shape without schemeID.
            ''' </summary>
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property IssueDate As List(Of IssueDate)
            Public Property IssueTime As List(Of IssueTime)
            Public Property InvoiceTypeCode As List(Of InvoiceTypeCode)
            Public Property DocumentCurrencyCode As List(Of DocumentCurrencyCode)
            Public Property TaxCurrencyCode As List(Of TaxCurrencyCode)
            Public Property InvoicePeriod As List(Of InvoicePeriod)
            Public Property BillingReference As List(Of Invoice_BillingReference.BillingReference)
            Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
            Public Property AccountingSupplierParty As List(Of AccountingSupplierParty)
            ''' <summary>
            ''' The customer branch is typed from AccountingCustomerParty_Class, not from a class
            ''' nested in DocumentInvoice.
            ''' </summary>
            Public Property AccountingCustomerParty As List(Of AccountingCustomerParty_Class.AccountingCustomerParty)
            Public Property Delivery As List(Of Delivery)
            Public Property PaymentMeans As List(Of PaymentMeans)
            Public Property PaymentTerms As List(Of PaymentTerm)
            Public Property PrepaidPayment As List(Of PrepaidPayment)
            ''' <summary>
            ''' The header allowance or charge uses the shape without MultiplierFactorNumeric;
            ''' line-level ones use DocumentInvoice.AllowanceCharge.
            ''' </summary>
            Public Property AllowanceCharge As List(Of Invoice_header_AllowanceCharge.AllowanceCharge)
            ''' <summary>
            ''' Header tax totals reach TaxSubtotal, whose TaxCategory is
            ''' Invoice_header_TaxCategory.TaxCategory with only ID and TaxScheme, so no Percent or
            ''' TaxExemptionReason can be set at this level.
            ''' </summary>
            Public Property TaxTotal As List(Of TaxTotal)
            Public Property LegalMonetaryTotal As List(Of LegalMonetaryTotal)
            Public Property InvoiceLine As List(Of InvoiceLine)
            Public Property TaxExchangeRate As List(Of TaxExchangeRate)
        End Class
        Public Class InvoicedQuantity
            Public Property P__P As Double
            Public Property unitCode As String
        End Class
        ''' <summary>
        ''' Lines differ from the header in two places: AllowanceCharge carries
        ''' MultiplierFactorNumeric, and TaxTotal uses a separate shape.
        ''' </summary>
        Public Class InvoiceLine
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property InvoicedQuantity As List(Of InvoicedQuantity)
            Public Property LineExtensionAmount As List(Of LineExtensionAmount)
            Public Property AllowanceCharge As List(Of AllowanceCharge)
            ''' <summary>
            ''' TaxTotal_Item.TaxTotal leads to TaxSubtotal entries whose TaxCategory is
            ''' DocumentInvoice.TaxCategory, so per-line tax can carry Percent and
            ''' TaxExemptionReason, which the header tax total cannot.
            ''' </summary>
            Public Property TaxTotal As List(Of TaxTotal_Item.TaxTotal)
            Public Property Item As List(Of Item)
            Public Property Price As List(Of Price)
            Public Property ItemPriceExtension As List(Of ItemPriceExtension)
        End Class
        Public Class InvoicePeriod
            Public Property StartDate As List(Of StartDate)
            Public Property EndDate As List(Of EndDate)
            Public Property Description As List(Of Description)
        End Class
        ''' <summary>
        ''' Carries listVersionID beside the type code.
        ''' </summary>
        Public Class InvoiceTypeCode
            Public Property P__P As String
            Public Property listVersionID As String
        End Class
        ''' <summary>
        ''' Dates and times in this tree are plain strings, so no parsing or format check happens in
        ''' these types; the text is held exactly as assigned.
        ''' </summary>
        Public Class IssueDate
            Public Property P__P As String
        End Class
        Public Class IssueTime
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Each part of an item is a list; classification codes carry a listID, and origin
        ''' countries use the reduced IdentificationCode shape.
        ''' </summary>
        Public Class Item
            Public Property CommodityClassification As List(Of CommodityClassification)
            Public Property Description As List(Of Description)
            Public Property OriginCountry As List(Of OriginCountry)
        End Class
        Public Class ItemClassificationCode
            Public Property P__P As String
            Public Property listID As String
        End Class
        ''' <summary>
        ''' Holds only a list of Amount, each with its own currencyID.
        ''' </summary>
        Public Class ItemPriceExtension
            Public Property Amount As List(Of Amount)
        End Class
        ''' <summary>
        ''' Every total is its own list of Double-with-currency; nothing here computes them from the
        ''' lines or checks them against each other, so each one holds whatever was assigned.
        ''' </summary>
        Public Class LegalMonetaryTotal
            Public Property LineExtensionAmount As List(Of LineExtensionAmount)
            Public Property TaxExclusiveAmount As List(Of TaxExclusiveAmount)
            Public Property TaxInclusiveAmount As List(Of TaxInclusiveAmount)
            Public Property AllowanceTotalAmount As List(Of AllowanceTotalAmount)
            Public Property ChargeTotalAmount As List(Of ChargeTotalAmount)
            Public Property PayableRoundingAmount As List(Of PayableRoundingAmount)
            Public Property PayableAmount As List(Of PayableAmount)
        End Class
        Public Class Line
            Public Property P__P As String
        End Class
        Public Class LineExtensionAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        ''' <summary>
        ''' A bare Double with no currencyID, unlike the amount classes; it defaults to 0 when
        ''' unset.
        ''' </summary>
        Public Class MultiplierFactorNumeric
            Public Property P__P As Double
        End Class
        Public Class Note
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Uses InvoiceLine_ItemSub.IdentificationCode, so an origin country has a code but no
        ''' listID or listAgencyID.
        ''' </summary>
        Public Class OriginCountry
            Public Property IdentificationCode As List(Of InvoiceLine_ItemSub.IdentificationCode)
        End Class
        Public Class PaidAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class PaidDate
            Public Property P__P As String
        End Class
        Public Class PaidTime
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Supplier party shape; it alone has IndustryClassificationCode, whose name property is
        ''' held next to the code.
        ''' </summary>
        Public Class Party
            Public Property IndustryClassificationCode As List(Of IndustryClassificationCode)
            Public Property PartyIdentification As List(Of PartyIdentification)
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property Contact As List(Of Contact)
        End Class
        Public Class PartyIdentification
            Public Property ID As List(Of ID)
        End Class
        Public Class PartyLegalEntity
            Public Property RegistrationName As List(Of RegistrationName)
        End Class
        Public Class PayableAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class PayableRoundingAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        ''' <summary>
        ''' The account is identified through the ID shape without schemeID.
        ''' </summary>
        Public Class PayeeFinancialAccount
            Public Property ID As List(Of Invoice_Initial_ID.ID)
        End Class
        Public Class PaymentMeans
            Public Property PaymentMeansCode As List(Of PaymentMeansCode)
            Public Property PayeeFinancialAccount As List(Of PayeeFinancialAccount)
        End Class
        Public Class PaymentMeansCode
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Terms are held only as notes, each a plain string.
        ''' </summary>
        Public Class PaymentTerm
            Public Property Note As List(Of Note)
        End Class
        ''' <summary>
        ''' Rate held as a Double with no currency; only DocumentInvoice.TaxCategory refers to it.
        ''' </summary>
        Public Class Percent
            Public Property P__P As Double
        End Class
        ''' <summary>
        ''' Supplier and delivery addresses use this shape; the customer uses the same-named class
        ''' in AccountingCustomerParty_Class, which has identical members but is a distinct type.
        ''' </summary>
        Public Class PostalAddress
            Public Property CityName As List(Of CityName)
            Public Property PostalZone As List(Of PostalZone)
            Public Property CountrySubentityCode As List(Of CountrySubentityCode)
            Public Property AddressLine As List(Of AddressLine)
            Public Property Country As List(Of Country)
        End Class
        Public Class PostalZone
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' PaidAmount is a Double with currency, while PaidDate and PaidTime stay strings.
        ''' </summary>
        Public Class PrepaidPayment
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property PaidAmount As List(Of PaidAmount)
            Public Property PaidDate As List(Of PaidDate)
            Public Property PaidTime As List(Of PaidTime)
        End Class
        Public Class Price
            Public Property PriceAmount As List(Of PriceAmount)
        End Class
        Public Class PriceAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class RegistrationName
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Top-level object of the invoice tree; the invoice sits in the Invoice list, so a tree
        ''' with one invoice has it as Invoice(0).
        ''' </summary>
        Public Class Root
            Public Property _D As String
            Public Property _A As String
            Public Property _B As String
            Public Property Invoice As List(Of Invoice)
        End Class
        ''' <summary>
        ''' Shipment IDs use the ID shape without schemeID; freight allowances have no
        ''' MultiplierFactorNumeric.
        ''' </summary>
        Public Class Shipment
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property FreightAllowanceCharge As List(Of FreightAllowanceCharge)
        End Class
        Public Class StartDate
            Public Property P__P As String
        End Class
        Public Class TaxableAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        ''' <summary>
        ''' Tax category reached from line-level TaxSubtotal through TaxTotal_Item. Its TaxScheme is
        ''' Invoice_header_TaxCategory.TaxScheme, so scheme IDs here carry schemeAgencyID as well as
        ''' schemeID.
        ''' </summary>
        Public Class TaxCategory
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property Percent As List(Of Percent)
            Public Property TaxScheme As List(Of Invoice_header_TaxCategory.TaxScheme)
            Public Property TaxExemptionReason As List(Of TaxExemptionReason)
        End Class
        Public Class TaxExclusiveAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxExemptionReason
            Public Property P__P As String
        End Class
        Public Class TaxInclusiveAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        ''' <summary>
        ''' Scheme whose ID has only schemeID; the tax categories in this tree point to
        ''' Invoice_header_TaxCategory.TaxScheme instead of this class.
        ''' </summary>
        Public Class TaxScheme
            Public Property ID As List(Of ID)
        End Class
        ''' <summary>
        ''' Subtotal used by the header TaxTotal; the line-level subtotal is
        ''' TaxTotal_Item.TaxSubtotal.
        ''' </summary>
        Public Class TaxSubtotal
            Public Property TaxableAmount As List(Of TaxableAmount)
            Public Property TaxAmount As List(Of TaxAmount)
            Public Property TaxCategory As List(Of Invoice_header_TaxCategory.TaxCategory)
        End Class
        Public Class TaxTotal
            Public Property TaxAmount As List(Of TaxAmount)
            Public Property TaxSubtotal As List(Of TaxSubtotal)
        End Class
        Public Class Telephone
            Public Property P__P As String
        End Class
        Public Class CalculationRate
            Public Property P__P As Double
        End Class
        Public Class SourceCurrencyCode
            Public Property P__P As String
        End Class
        Public Class TargetCurrencyCode
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' Holds source and target currency codes and a Double CalculationRate; nothing here
        ''' applies the rate to any amount.
        ''' </summary>
        Public Class TaxExchangeRate
            Public Property SourceCurrencyCode As List(Of SourceCurrencyCode)
            Public Property TargetCurrencyCode As List(Of TargetCurrencyCode)
            Public Property CalculationRate As List(Of CalculationRate)
        End Class
    End Class
    ''' <summary>
    ''' Submission envelope. Outside DocumentInvoice the name Invoice means this class, not
    ''' DocumentInvoice.Invoice. Each Document carries the invoice as a string in document, with
    ''' format, documentHash and codeNumber alongside; nothing here computes documentHash or ties it
    ''' to document, so the caller fills both.
    ''' </summary>
    Public Class Invoice
        Public Class Document
            Public Property format As String
            Public Property documentHash As String
            Public Property codeNumber As String
            Public Property document As String
        End Class
        ''' <summary>
        ''' documents is a list, so one envelope can carry several documents.
        ''' </summary>
        Public Class Root
            Public Property documents As List(Of Document)
        End Class
    End Class
    ''' <summary>
    ''' Billing references use their own AdditionalDocumentReference and ID classes, which hold only
    ''' a string value, plus an invoice reference with ID and UUID.
    ''' </summary>
    Public Class Invoice_BillingReference
        Public Class BillingReference
            Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
            Public Property InvoiceDocumentReference As List(Of InvoiceDocumentReference)
        End Class
        Public Class AdditionalDocumentReference
            Public Property ID As List(Of ID)
        End Class
        Public Class ID
            Public Property P__P As String
        End Class
        Public Class UUID
            Public Property P__P As String
        End Class
        Public Class InvoiceDocumentReference
            Public Property ID As List(Of ID)
            Public Property UUID As List(Of UUID)
        End Class
    End Class
    ''' <summary>
    ''' String-only ID shared by many nodes of the tree; it has no scheme attributes.
    ''' </summary>
    Public Class Invoice_Initial_ID
        Public Class ID
            Public Property P__P As String
        End Class
    End Class
    ''' <summary>
    ''' Customer party shapes. They mirror the supplier classes in DocumentInvoice but are separate
    ''' types, so values cannot be assigned between the two sides without copying member by member.
    ''' </summary>
    Public Class AccountingCustomerParty_Class
        Public Class AccountingCustomerParty
            Public Property Party As List(Of Party)
        End Class
        Public Class Party
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property PartyIdentification As List(Of PartyIdentification)
            Public Property Contact As List(Of Contact)
        End Class
        Public Class PartyIdentification
            Public Property ID As List(Of ID)
        End Class
        Public Class PartyLegalEntity
            Public Property RegistrationName As List(Of RegistrationName)
        End Class
        Public Class PostalAddress
            Public Property CityName As List(Of CityName)
            Public Property PostalZone As List(Of PostalZone)
            Public Property CountrySubentityCode As List(Of CountrySubentityCode)
            Public Property AddressLine As List(Of AddressLine)
            Public Property Country As List(Of Country)
        End Class
        Public Class Contact
            Public Property Telephone As List(Of Telephone)
            Public Property ElectronicMail As List(Of ElectronicMail)
        End Class
        ''' <summary>
        ''' Customer identification IDs carry schemeID, like DocumentInvoice.ID.
        ''' </summary>
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
        End Class
        Public Class RegistrationName
            Public Property P__P As String
        End Class
        Public Class CityName
            Public Property P__P As String
        End Class
        Public Class PostalZone
            Public Property P__P As String
        End Class
        Public Class CountrySubentityCode
            Public Property P__P As String
        End Class
        Public Class AddressLine
            Public Property Line As List(Of Line)
        End Class
        Public Class Line
            Public Property P__P As String
        End Class
        Public Class Country
            Public Property IdentificationCode As List(Of IdentificationCode)
        End Class
        ''' <summary>
        ''' The customer country code keeps listID and listAgencyID, unlike the origin-country code.
        ''' </summary>
        Public Class IdentificationCode
            Public Property P__P As String
            Public Property listID As String
            Public Property listAgencyID As String
        End Class
        Public Class Telephone
            Public Property P__P As String
        End Class
        Public Class ElectronicMail
            Public Property P__P As String
        End Class
    End Class
    ''' <summary>
    ''' Header allowance or charge whose parts reuse the DocumentInvoice classes, so its values have
    ''' the same types as line-level ones; only MultiplierFactorNumeric is absent.
    ''' </summary>
    Public Class Invoice_header_AllowanceCharge
        Public Class AllowanceCharge
            Public Property ChargeIndicator As List(Of DocumentInvoice.ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of DocumentInvoice.AllowanceChargeReason)
            Public Property Amount As List(Of DocumentInvoice.Amount)
        End Class
    End Class
    ''' <summary>
    ''' Header tax category with only ID and TaxScheme; its scheme ID is the shape carrying both
    ''' schemeID and schemeAgencyID.
    ''' </summary>
    Public Class Invoice_header_TaxCategory
        Public Class TaxCategory
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property TaxScheme As List(Of TaxScheme)
        End Class
        Public Class TaxScheme
            Public Property ID As List(Of Invoice_header_ID_SchemeAgencyID.ID)
        End Class
    End Class
    ''' <summary>
    ''' Only ID shape carrying schemeAgencyID; both TaxScheme paths in the tree end here.
    ''' </summary>
    Public Class Invoice_header_ID_SchemeAgencyID
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
            Public Property schemeAgencyID As String
        End Class
    End Class

    ''' <summary>
    ''' Line-level tax total; its TaxSubtotal points to DocumentInvoice.TaxCategory, the richer
    ''' category shape.
    ''' </summary>
    Public Class TaxTotal_Item
        Public Class TaxTotal
            Public Property TaxAmount As List(Of DocumentInvoice.TaxAmount)
            Public Property TaxSubtotal As List(Of TaxSubtotal)
        End Class
        Public Class TaxSubtotal
            Public Property TaxableAmount As List(Of DocumentInvoice.TaxableAmount)
            Public Property TaxAmount As List(Of DocumentInvoice.TaxAmount)
            Public Property TaxCategory As List(Of DocumentInvoice.TaxCategory)
        End Class
    End Class
    ''' <summary>
    ''' Origin-country code holding only a string.
    ''' </summary>
    Public Class InvoiceLine_ItemSub
        Public Class IdentificationCode
            Public Property P__P As String
        End Class
    End Class
    ''' <summary>
    ''' Reply to a submission. Accepted documents carry a uuid, rejected ones an error object, and
    ''' invoiceCodeNumber is the only field both lists share. Either list stays Nothing if the reply
    ''' did not fill it.
    ''' </summary>
    Public Class Invoice_Success
        Public Class AcceptedDocument
            Public Property uuid As String
            Public Property invoiceCodeNumber As String
        End Class
        Public Class Root
            Public Property submissionUid As String
            Public Property acceptedDocuments As List(Of AcceptedDocument)
            Public Property rejectedDocuments As List(Of RejectedDocument)
        End Class
        ''' <summary>
        ''' Inner error detail; propertyPath is a String here, while details is Object, so anything
        ''' nested below this level is held untyped.
        ''' </summary>
        Public Class Detail
            Public Property code As String
            Public Property message As String
            Public Property target As String
            Public Property propertyPath As String
            Public Property details As Object
        End Class
        ''' <summary>
        ''' Outer error; propertyPath is Object here but String in Detail, so code reading both
        ''' levels must treat the two differently.
        ''' </summary>
        Public Class ErrorObj
            Public Property code As String
            Public Property message As String
            Public Property target As String
            Public Property propertyPath As Object
            Public Property details As List(Of Detail)
        End Class
        Public Class RejectedDocument
            Public Property invoiceCodeNumber As String
            ''' <summary>
            ''' Brackets are needed because Error is a reserved word in Visual Basic; the property
            ''' is still named error.
            ''' </summary>
            Public Property [error] As ErrorObj
        End Class
    End Class
    ''' <summary>
    ''' Reply for an invalid request; statusCode is an Integer and reads 0 when unset.
    ''' </summary>
    Public Class Invoice_Invalid
        Public Class Root
            Public Property statusCode As Integer
            Public Property message As String
        End Class
    End Class
    ''' <summary>
    ''' Details of one document. DateTime and Double are value types, so an absent field reads
    ''' DateTime.MinValue or 0 rather than Nothing, and a zero total cannot be told from a missing
    ''' one.
    ''' </summary>
    Public Class GetDocumentDetails
        Public Class Root
            Public Property uuid As String
            Public Property submissionUid As String
            Public Property longId As String
            Public Property typeName As String
            Public Property typeVersionName As String
            Public Property issuerTin As String
            Public Property issuerName As String
            Public Property receiverId As String
            Public Property receiverName As String
            Public Property dateTimeReceived As DateTime
            Public Property dateTimeValidated As DateTime
            Public Property totalExcludingTax As Double
            Public Property totalDiscount As Double
            Public Property totalNetAmount As Double
            Public Property totalPayableAmount As Double
            Public Property status As String
            Public Property createdByUserId As String
            ''' <summary>
            ''' These three are Object, so whatever value arrives is held untyped and needs a
            ''' Nothing check and a cast before use.
            ''' </summary>
            Public Property documentStatusReason As Object
            Public Property cancelDateTime As Object
            Public Property rejectRequestDateTime As Object
            ''' <summary>
            ''' validationResults is a reference type and stays Nothing when not filled.
            ''' </summary>
            Public Property validationResults As ValidationResults
            Public Property internalId As String
            Public Property dateTimeIssued As DateTime
        End Class
        ''' <summary>
        ''' Overall status plus a list of steps, each with its own status and name, so a failed
        ''' overall status can be traced to the step that reported it.
        ''' </summary>
        Public Class ValidationResults
            Public Property status As String
            Public Property validationSteps As List(Of ValidationStep)
        End Class
        Public Class ValidationStep
            Public Property status As String
            Public Property name As String
        End Class
    End Class
End Class
