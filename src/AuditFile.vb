' SAF-T (PT) 1.04_01 document model for XmlSerializer: element names, nesting and order of the
' standard, all in namespace AuditFile.NS. A member left Nothing is not written, nor is a member
' whose *Specified flag is False.
Imports System.Xml.Serialization

''' <summary>
''' Serializing an AuditFile writes the root element AuditFile in NS. Below it, each class writes
''' its child elements in the order its fields are declared, so reordering fields reorders the XML.
''' </summary>
<XmlRoot("AuditFile", Namespace:=AuditFile.NS, IsNullable:=False), XmlType(Namespace:=AuditFile.NS)>
Public Class AuditFile
    ''' <summary>
    ''' The root and every XmlType below take this URI, so all elements share one namespace and
    ''' changing it moves them all at once.
    ''' </summary>
    Public Const NS As String = "urn:OECD:StandardAuditFile-Tax:PT_1.01_01"
    ''' <summary>
    ''' The sections are written in the order Header, MasterFiles, GeneralLedgerEntries,
    ''' SourceDocuments.
    ''' </summary>
    Public Header As Header
    Public MasterFiles As AuditFileMasterFiles
    Public GeneralLedgerEntries As GeneralLedgerEntries
    Public SourceDocuments As SourceDocuments
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class Header
    Public AuditFileVersion As String
    Public CompanyID As String
    Public TaxRegistrationNumber As String
    Public TaxAccountingBasis As TaxAccountingBasis
    Public CompanyName As String
    Public CompanyAddress As AddressStructurePT
    ''' <summary>
    ''' FiscalYear and SoftwareCertificateNumber are Integers, which can never be Nothing, so they
    ''' are always written, as 0 when never set.
    ''' </summary>
    Public FiscalYear As Integer
    ''' <summary>
    ''' DataType "date" writes only the calendar day as yyyy-MM-dd and drops any time part;
    ''' DateCreated below is written the same way.
    ''' </summary>
    <XmlElement(DataType:="date")> Public StartDate As Date
    <XmlElement(DataType:="date")> Public EndDate As Date
    Public CurrencyCode As String
    <XmlElement(DataType:="date")> Public DateCreated As Date
    Public TaxEntity As String
    Public ProductCompanyTaxID As String
    Public SoftwareCertificateNumber As Integer
    Public ProductID As String
    Public ProductVersion As String
    Public Telephone As String
    Public Email As String
    Public Website As String
End Class

''' <summary>
''' The three address classes have the same four fields. The element name comes from the parent
''' field that holds the object (CompanyAddress, BillingAddress, Address), not from the class name.
''' </summary>
<XmlType(Namespace:=AuditFile.NS)>
Public Class AddressStructurePT
    Public AddressDetail As String
    Public City As String
    Public PostalCode As String
    Public Country As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class AddressStructure
    Public AddressDetail As String
    Public City As String
    Public PostalCode As String
    Public Country As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SupplierAddressStructure
    Public AddressDetail As String
    Public City As String
    Public PostalCode As String
    Public Country As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class AuditFileMasterFiles
    ''' <summary>
    ''' GeneralLedgerAccounts is one wrapper element that holds its Account list.
    ''' </summary>
    Public GeneralLedgerAccounts As GeneralLedgerAccounts
    ''' <summary>
    ''' XmlElement on an array writes one Customer element per item straight inside MasterFiles,
    ''' with no wrapper; an empty array writes no element.
    ''' </summary>
    <XmlElement("Customer")> Public Customer() As Customer
    <XmlElement("Supplier")> Public Supplier() As Supplier
    <XmlElement("Product")> Public Product() As Product
    ''' <summary>
    ''' XmlArray with XmlArrayItem adds a wrapper: two entries give one TaxTable element containing
    ''' two TaxTableEntry elements.
    ''' </summary>
    <XmlArray("TaxTable"), XmlArrayItem("TaxTableEntry")> Public TaxTable() As TaxTableEntry
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerAccounts
    ''' <summary>
    ''' An enum field is a value type, so it is always written; left unset it holds its first
    ''' member, here S.
    ''' </summary>
    Public TaxonomyReference As TaxonomyReference
    <XmlElement("Account")> Public Account() As GeneralLedgerAccountsAccount
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerAccountsAccount
    Public AccountID As String
    Public AccountDescription As String
    ''' <summary>
    ''' Decimals are written with the invariant culture, so the separator is always a dot (1234.5)
    ''' whatever the machine's regional settings.
    ''' </summary>
    Public OpeningDebitBalance As Decimal
    Public OpeningCreditBalance As Decimal
    Public ClosingDebitBalance As Decimal
    Public ClosingCreditBalance As Decimal
    ''' <summary>
    ''' Unset, GroupingCategory is written as its first member, GR.
    ''' </summary>
    Public GroupingCategory As GroupingCategory
    Public GroupingCode As String
    Public TaxonomyCode As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class Customer
    Public CustomerID As String
    Public AccountID As String
    Public CustomerTaxID As String
    Public CompanyName As String
    Public BillingAddress As AddressStructure
    Public Telephone As String
    Public Fax As String
    Public Email As String
    Public Website As String
    Public SelfBillingIndicator As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class Supplier
    Public SupplierID As String
    Public AccountID As String
    Public SupplierTaxID As String
    Public CompanyName As String
    Public BillingAddress As SupplierAddressStructure
    Public SelfBillingIndicator As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class Product
    ''' <summary>
    ''' Unset, ProductType is written as P, its first member.
    ''' </summary>
    Public ProductType As ProductType
    Public ProductCode As String
    Public ProductGroup As String
    Public ProductDescription As String
    Public ProductNumberCode As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class TaxTableEntry
    ''' <summary>
    ''' Unset, TaxType is written as IVA.
    ''' </summary>
    Public TaxType As TaxType
    Public TaxCountryRegion As String
    Public TaxCode As String
    Public Description As String
    ''' <summary>
    ''' TaxExpirationDateSpecified starts False, so this date stays out of the file unless a caller
    ''' sets the flag True.
    ''' </summary>
    <XmlElement(DataType:="date")> Public TaxExpirationDate As Date
    <XmlIgnore> Public TaxExpirationDateSpecified As Boolean
    ''' <summary>
    ''' Item holds one number, written under the element name that ItemElementName picks:
    ''' TaxPercentage with Item 23 writes a TaxPercentage element of 23. If ItemElementName is left
    ''' unset, it is TaxPercentage.
    ''' </summary>
    <XmlElement("TaxPercentage", GetType(Decimal)), XmlElement("TaxAmount", GetType(Decimal)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As Decimal
    <XmlIgnore> Public ItemElementName As ItemChoiceType2
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntries
    ''' <summary>
    ''' NumberOfEntries is text, so the count is written exactly as the caller formats it.
    ''' </summary>
    Public NumberOfEntries As String
    ''' <summary>
    ''' Nothing here computes the totals from the journals; whatever values are stored are written.
    ''' </summary>
    Public TotalDebit As Decimal
    Public TotalCredit As Decimal
    <XmlElement("Journal")> Public Journal() As GeneralLedgerEntriesJournal
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntriesJournal
    Public JournalID As String
    Public Description As String
    <XmlElement("Transaction")> Public Transaction() As GeneralLedgerEntriesJournalTransaction
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntriesJournalTransaction
    Public TransactionID As String
    Public Period As String
    <XmlElement(DataType:="date")> Public TransactionDate As Date
    Public SourceID As String
    Public Description As String
    Public DocArchivalNumber As String
    Public TransactionType As TransactionType
    <XmlElement(DataType:="date")> Public GLPostingDate As Date
    ''' <summary>
    ''' ItemElementName chooses between CustomerID and SupplierID for the one Item string; unset, it
    ''' is CustomerID.
    ''' </summary>
    <XmlElement("CustomerID", GetType(String)), XmlElement("SupplierID", GetType(String)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As String
    <XmlIgnore> Public ItemElementName As ItemChoiceType3
    Public Lines As GeneralLedgerEntriesJournalTransactionLines
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntriesJournalTransactionLines
    ''' <summary>
    ''' Every DebitLine is written before every CreditLine, because the serializer follows field
    ''' order, not the order the lines were entered.
    ''' </summary>
    <XmlElement("DebitLine")> Public DebitLine() As GeneralLedgerEntriesJournalTransactionLinesDebitLine
    <XmlElement("CreditLine")> Public CreditLine() As GeneralLedgerEntriesJournalTransactionLinesCreditLine
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntriesJournalTransactionLinesDebitLine
    Public RecordID As Integer
    Public AccountID As String
    ''' <summary>
    ''' Without DataType "date", SystemEntryDate is written as a full dateTime that includes the
    ''' time of day.
    ''' </summary>
    Public SystemEntryDate As Date
    Public Description As String
    Public DebitAmount As Decimal
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class GeneralLedgerEntriesJournalTransactionLinesCreditLine
    Public RecordID As Integer
    Public AccountID As String
    Public SystemEntryDate As Date
    Public Description As String
    Public CreditAmount As Decimal
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocuments
    ''' <summary>
    ''' The source sections are written in this order: SalesInvoices, MovementOfGoods,
    ''' WorkingDocuments, Payments.
    ''' </summary>
    Public SalesInvoices As SourceDocumentsSalesInvoices
    Public MovementOfGoods As SourceDocumentsMovementOfGoods
    Public WorkingDocuments As SourceDocumentsWorkingDocuments
    Public Payments As SourceDocumentsPayments
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsSalesInvoices
    Public NumberOfEntries As String
    Public TotalDebit As Decimal
    Public TotalCredit As Decimal
    <XmlElement("Invoice")> Public Invoice() As SourceDocumentsSalesInvoicesInvoice
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsSalesInvoicesInvoice
    Public InvoiceNo As String
    Public ATCUD As String
    Public DocumentStatus As SourceDocumentsSalesInvoicesInvoiceDocumentStatus
    Public Hash As String
    Public HashControl As String
    Public Period As String
    <XmlElement(DataType:="date")> Public InvoiceDate As Date
    ''' <summary>
    ''' Unset, InvoiceType is written as FT.
    ''' </summary>
    Public InvoiceType As InvoiceType
    Public SpecialRegimes As SpecialRegimes
    Public SourceID As String
    ''' <summary>
    ''' Unlike InvoiceDate, this is a dateTime and keeps the time of day.
    ''' </summary>
    Public SystemEntryDate As Date
    Public CustomerID As String
    ''' <summary>
    ''' Invoice lines reuse the working-document line class, so changing that class changes invoice,
    ''' movement and work-document lines together.
    ''' </summary>
    <XmlElement("Line")> Public Line() As SourceDocumentsWorkingDocumentsWorkDocumentLine
    ''' <summary>
    ''' The totals class is shared in the same way by invoices, movements and work documents.
    ''' </summary>
    Public DocumentTotals As SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsSalesInvoicesInvoiceDocumentStatus
    Public InvoiceStatus As String
    Public InvoiceStatusDate As Date
    Public Reason As String
    Public SourceID As String
    ''' <summary>
    ''' SourceBilling is an enum, so it is always written; unset, it is P.
    ''' </summary>
    Public SourceBilling As SAFTPTSourceBilling
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SpecialRegimes
    Public SelfBillingIndicator As String
    Public CashVATSchemeIndicator As String
    Public ThirdPartiesBillingIndicator As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsMovementOfGoods
    Public NumberOfMovementLines As String
    Public TotalQuantityIssued As Decimal
    <XmlElement("StockMovement")> Public StockMovement() As SourceDocumentsMovementOfGoodsStockMovement
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsMovementOfGoodsStockMovement
    Public DocumentNumber As String
    Public ATCUD As String
    Public DocumentStatus As SourceDocumentsMovementOfGoodsStockMovementDocumentStatus
    Public Hash As String
    Public HashControl As String
    Public Period As String
    <XmlElement(DataType:="date")> Public MovementDate As Date
    Public MovementType As String
    Public SystemEntryDate As Date
    ''' <summary>
    ''' This is the same CustomerID/SupplierID choice as in a ledger transaction, and it uses the
    ''' same ItemChoiceType3.
    ''' </summary>
    <XmlElement("CustomerID", GetType(String)), XmlElement("SupplierID", GetType(String)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As String
    <XmlIgnore> Public ItemElementName As ItemChoiceType3
    Public SourceID As String
    Public ShipTo As ShippingPointStructure
    Public ShipFrom As ShippingPointStructure
    ''' <summary>
    ''' MovementEndTime keeps its time of day and is written only when MovementEndTimeSpecified is
    ''' set True.
    ''' </summary>
    Public MovementEndTime As Date
    <XmlIgnore> Public MovementEndTimeSpecified As Boolean
    ''' <summary>
    ''' MovementStartTime has no Specified flag, so it is always written; never set, it comes out as
    ''' Date.MinValue, 0001-01-01T00:00:00.
    ''' </summary>
    Public MovementStartTime As Date
    <XmlElement("Line")> Public Line() As SourceDocumentsWorkingDocumentsWorkDocumentLine
    Public DocumentTotals As SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsMovementOfGoodsStockMovementDocumentStatus
    Public MovementStatus As String
    Public MovementStatusDate As Date
    Public Reason As String
    Public SourceID As String
    Public SourceBilling As SAFTPTSourceBilling
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class ShippingPointStructure
    Public Address As AddressStructure
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsWorkingDocuments
    Public NumberOfEntries As String
    Public TotalDebit As Decimal
    Public TotalCredit As Decimal
    <XmlElement("WorkDocument")> Public WorkDocument() As SourceDocumentsWorkingDocumentsWorkDocument
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsWorkingDocumentsWorkDocument
    Public DocumentNumber As String
    Public ATCUD As String
    Public DocumentStatus As SourceDocumentsWorkingDocumentsWorkDocumentDocumentStatus
    Public Hash As String
    Public HashControl As String
    Public Period As String
    <XmlElement(DataType:="date")> Public WorkDate As Date
    ''' <summary>
    ''' Unset, WorkType is written as CM, and WorkStatus below as N.
    ''' </summary>
    Public WorkType As WorkType
    Public SourceID As String
    Public SystemEntryDate As Date
    Public CustomerID As String
    <XmlElement("Line")> Public Line() As SourceDocumentsWorkingDocumentsWorkDocumentLine
    Public DocumentTotals As SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsWorkingDocumentsWorkDocumentDocumentStatus
    Public WorkStatus As WorkStatus
    Public WorkStatusDate As Date
    Public Reason As String
    Public SourceID As String
    Public SourceBilling As SAFTPTSourceBilling
End Class

' Line of sales invoices, working documents and movements of goods (these have no TaxPointDate).
<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsWorkingDocumentsWorkDocumentLine
    Public LineNumber As String
    Public ProductCode As String
    Public ProductDescription As String
    Public Quantity As Decimal
    Public UnitOfMeasure As String
    Public UnitPrice As Decimal
    ''' <summary>
    ''' A Date field starts as Date.MinValue, so a line that never sets TaxPointDate has it left out
    ''' through ShouldSerializeTaxPointDate.
    ''' </summary>
    <XmlElement(DataType:="date")> Public TaxPointDate As Date
    ''' <summary>
    ''' Each reference becomes its own References element inside the line, with no wrapper.
    ''' </summary>
    <XmlElement("References")> Public References() As References
    Public Description As String
    ''' <summary>
    ''' ItemElementName decides whether Item is written as DebitAmount or CreditAmount: CreditAmount
    ''' with Item 100 writes a CreditAmount element of 100. Unset, it is DebitAmount.
    ''' </summary>
    <XmlElement("DebitAmount", GetType(Decimal)), XmlElement("CreditAmount", GetType(Decimal)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As Decimal
    <XmlIgnore> Public ItemElementName As ItemChoiceType7
    Public Tax As Tax
    Public TaxExemptionReason As String
    Public TaxExemptionCode As String

    ''' <summary>
    ''' XmlSerializer calls a method named ShouldSerialize plus the field name before writing that
    ''' field. Returning False here drops TaxPointDate only when it still holds Date.MinValue; any
    ''' other date is written.
    ''' </summary>
    Public Function ShouldSerializeTaxPointDate() As Boolean
        Return TaxPointDate <> Date.MinValue
    End Function
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class References
    Public Reference As String
    Public Reason As String
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class Tax
    Public TaxType As TaxType
    Public TaxCountryRegion As String
    Public TaxCode As String
    ''' <summary>
    ''' This is the same percentage-or-amount choice as in TaxTableEntry, but through its own enum,
    ''' ItemChoiceType1.
    ''' </summary>
    <XmlElement("TaxPercentage", GetType(Decimal)), XmlElement("TaxAmount", GetType(Decimal)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As Decimal
    <XmlIgnore> Public ItemElementName As ItemChoiceType1
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsWorkingDocumentsWorkDocumentDocumentTotals
    Public TaxPayable As Decimal
    Public NetTotal As Decimal
    Public GrossTotal As Decimal
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPayments
    Public NumberOfEntries As String
    Public TotalDebit As Decimal
    Public TotalCredit As Decimal
    <XmlElement("Payment")> Public Payment() As SourceDocumentsPaymentsPayment
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPaymentsPayment
    Public PaymentRefNo As String
    Public ATCUD As String
    Public Period As String
    <XmlElement(DataType:="date")> Public TransactionDate As Date
    ''' <summary>
    ''' Unset, PaymentType is written as RC, and PaymentStatus as N.
    ''' </summary>
    Public PaymentType As SAFTPTPaymentType
    Public SystemID As String
    Public DocumentStatus As SourceDocumentsPaymentsPaymentDocumentStatus
    <XmlElement("PaymentMethod")> Public PaymentMethod() As PaymentMethod
    Public SourceID As String
    Public SystemEntryDate As Date
    Public CustomerID As String
    <XmlElement("Line")> Public Line() As SourceDocumentsPaymentsPaymentLine
    Public DocumentTotals As SourceDocumentsPaymentsPaymentDocumentTotals
    ''' <summary>
    ''' WithholdingTax elements come after DocumentTotals because the field is declared last.
    ''' </summary>
    <XmlElement("WithholdingTax")> Public WithholdingTax() As WithholdingTax
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPaymentsPaymentDocumentStatus
    Public PaymentStatus As PaymentStatus
    ''' <summary>
    ''' PaymentStatusDate has no date DataType, so it keeps the time of day.
    ''' </summary>
    Public PaymentStatusDate As Date
    Public SourceID As String
    Public SourcePayment As SAFTPTSourcePayment
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class PaymentMethod
    Public PaymentMechanism As PaymentMechanism
    ''' <summary>
    ''' PaymentMechanismSpecified starts False, so the mechanism is left out unless a caller sets
    ''' the flag True.
    ''' </summary>
    <XmlIgnore> Public PaymentMechanismSpecified As Boolean
    Public PaymentAmount As Decimal
    <XmlElement(DataType:="date")> Public PaymentDate As Date
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPaymentsPaymentLine
    Public LineNumber As String
    <XmlElement("SourceDocumentID")> Public SourceDocumentID() As SourceDocumentsPaymentsPaymentLineSourceDocumentID
    Public SettlementAmount As Decimal
    ''' <summary>
    ''' SettlementAmountSpecified starts False; a settlement of 0 and no settlement look the same
    ''' unless the flag is set.
    ''' </summary>
    <XmlIgnore> Public SettlementAmountSpecified As Boolean
    ''' <summary>
    ''' ItemChoiceType8 picks DebitAmount or CreditAmount for the line's single Item; unset, it is
    ''' DebitAmount.
    ''' </summary>
    <XmlElement("DebitAmount", GetType(Decimal)), XmlElement("CreditAmount", GetType(Decimal)), XmlChoiceIdentifier("ItemElementName")>
    Public Item As Decimal
    <XmlIgnore> Public ItemElementName As ItemChoiceType8
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPaymentsPaymentLineSourceDocumentID
    Public OriginatingON As String
    <XmlElement(DataType:="date")> Public InvoiceDate As Date
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class SourceDocumentsPaymentsPaymentDocumentTotals
    Public TaxPayable As Decimal
    Public NetTotal As Decimal
    Public GrossTotal As Decimal
End Class

<XmlType(Namespace:=AuditFile.NS)>
Public Class WithholdingTax
    Public WithholdingTaxType As WithholdingTaxType
    ''' <summary>
    ''' WithholdingTaxType is written only when this flag is True; otherwise just the description
    ''' and amount appear.
    ''' </summary>
    <XmlIgnore> Public WithholdingTaxTypeSpecified As Boolean
    Public WithholdingTaxDescription As String
    Public WithholdingTaxAmount As Decimal
End Class

''' <summary>
''' Enum members are written by name, so TaxAccountingBasis.S becomes the text S.
''' </summary>
<XmlType(Namespace:=AuditFile.NS)> Public Enum TaxAccountingBasis : C : E : F : I : P : R : S : T : End Enum
''' <summary>
''' The brackets in [IS] only escape a Visual Basic keyword; the member is still written as IS, just
''' as [OR] below is written as OR.
''' </summary>
<XmlType(Namespace:=AuditFile.NS)> Public Enum TaxType : IVA : [IS] : NS : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum ProductType : P : S : O : E : I : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum TaxonomyReference : S : N : M : O : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum GroupingCategory : GR : GA : GM : AR : AA : AM : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum TransactionType : N : R : A : J : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum InvoiceType : FT : FS : FR : ND : NC : VD : TV : TD : AA : DA : RP : RE : CS : LD : RA : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum WorkType : CM : CC : FC : FO : NE : OU : [OR] : PF : DC : RP : RE : CS : LD : RA : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum WorkStatus : N : A : F : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum PaymentStatus : N : A : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum PaymentMechanism : CC : CD : CH : CI : CO : CS : DE : LC : MB : NU : OU : PR : TB : TR : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum WithholdingTaxType : IRS : IRC : [IS] : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum SAFTPTPaymentType : RC : RG : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum SAFTPTSourceBilling : P : I : M : End Enum
<XmlType(Namespace:=AuditFile.NS)> Public Enum SAFTPTSourcePayment : P : I : M : End Enum
''' <summary>
''' IncludeInSchema False keeps these choice enums out of any generated schema; they only choose
''' element names and are never written themselves.
''' </summary>
<XmlType(Namespace:=AuditFile.NS, IncludeInSchema:=False)> Public Enum ItemChoiceType1 : TaxPercentage : TaxAmount : End Enum
<XmlType(Namespace:=AuditFile.NS, IncludeInSchema:=False)> Public Enum ItemChoiceType2 : TaxPercentage : TaxAmount : End Enum
''' <summary>
''' ItemChoiceType3 is shared by ledger transactions and stock movements.
''' </summary>
<XmlType(Namespace:=AuditFile.NS, IncludeInSchema:=False)> Public Enum ItemChoiceType3 : CustomerID : SupplierID : End Enum
<XmlType(Namespace:=AuditFile.NS, IncludeInSchema:=False)> Public Enum ItemChoiceType7 : DebitAmount : CreditAmount : End Enum
<XmlType(Namespace:=AuditFile.NS, IncludeInSchema:=False)> Public Enum ItemChoiceType8 : DebitAmount : CreditAmount : End Enum
