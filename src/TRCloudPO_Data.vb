''' <summary>
''' Plain data holders with public fields and no methods. Callers fill the fields, then read them
''' back, and nothing here validates, converts or computes. The types split into shared detail
''' records (contact, product line, journal) and document records. Each document record starts with
''' the same four fields: company_id, passkey, securekey and timestamp. Document records embed the
''' detail types, and every nested object and list is created with its owner, so none is Nothing
''' right after construction. TRCloudResult_Data holds an outcome as three strings with non-Nothing
''' defaults.
''' </summary>
Class CustomerDetail_Data
    Public title As String
    Public name As String
    Public organization As String
    Public branch As String
    Public email As String
    Public telephone As String
    Public address As String
    Public tax_id As String
    Public identifier As String
    ''' <summary>
    ''' Both flags default to False, so a new instance asks for neither adding nor updating a
    ''' contact until a caller sets one.
    ''' </summary>
    Public add_contact As Boolean
    Public update_contact As Boolean
    ''' <summary>
    ''' Like every String field here, contact_id starts as Nothing rather than an empty string, so
    ''' readers should test for both.
    ''' </summary>
    Public contact_id As String
End Class

Class ProductDetail_Data
    Public id As String
    Public product As String
    ''' <summary>
    ''' Price and the two amount fields are Decimal, but quantity, discount, vat and cost are
    ''' String. Any arithmetic across them must parse the strings first, and nothing in this type
    ''' does that.
    ''' </summary>
    Public price As Decimal
    Public quantity As String
    Public discount As String
    Public vat As String
    Public before As Decimal
    Public amount As Decimal
    Public acc_code As String
    Public cost As String
    Public remark As String
    Public serial As String
    Public last_movement As String
    ''' <summary>
    ''' The brackets let the reserved word Return serve as a field name, so the member is still
    ''' called return for any name-based mapping.
    ''' </summary>
    Public [return] As String
End Class

Class JournalDetail_Data
    ''' <summary>
    ''' This field uses a trailing underscore where other types bracket [date], so its name is
    ''' date_, not date.
    ''' </summary>
    Public date_ As String
    Public book_id As Integer
    Public note1 As String
    Public note2 As String
End Class

Class TRCloudPO_Data
    ''' <summary>
    ''' These four fields open every document type in this file with identical names and types. Code
    ''' that fills them can treat the document types alike for these members only, because no shared
    ''' base type exists.
    ''' </summary>
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public issue_date As String
    Public payment_term As String
    Public company_format As String
    Public document_number As String
    Public reference As String
    Public invoice_note As String
    Public discount As String
    Public tax As String
    ''' <summary>
    ''' The totals are Decimal and default to 0, while discount and tax beside them are strings, so
    ''' a new instance reports zero totals until a caller sets them.
    ''' </summary>
    Public total As Decimal
    Public grand_total As Decimal
    Public tax_option As String
    Public url As String
    Public status As String
    Public staff As String
    Public department As String
    Public project As String
    Public bill As String
    Public invoice As String
    Public delivery_due As String
    Public sum_quantity As Decimal
    Public delivery_method As String
    ''' <summary>
    ''' Customer and vendor share CustomerDetail_Data but are separate instances. Changing one never
    ''' changes the other unless a caller assigns the same object to both.
    ''' </summary>
    Public customer As New CustomerDetail_Data
    Public vendor As New CustomerDetail_Data
    ''' <summary>
    ''' The list starts empty, not Nothing, so callers can Add lines at once. Replacing the field
    ''' with Nothing breaks any loop over it.
    ''' </summary>
    Public product As New List(Of ProductDetail_Data)
    Public dropbox As New List(Of String)
End Class

Class TRCloudPOExpense_Data
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public type As String
    Public issue_date As String
    Public due_date As String
    Public tax_date As String
    Public company_format As String
    Public invoice_no As String
    Public reference As String
    Public invoice_note As String
    Public discount As String
    Public tax As String
    Public total As Decimal
    Public grand_total As Decimal
    Public tax_option As String
    Public url As String
    Public status As String
    Public staff As String
    Public department As String
    Public project As String
    Public warehouse As String
    Public payment As String
    Public wht As String
    Public po As String
    ''' <summary>
    ''' Unlike the other tax fields, which are String, tax_report is Decimal, so it reads as 0 when
    ''' unset rather than Nothing.
    ''' </summary>
    Public tax_report As Decimal
    Public fx As String
    Public rate As String
    ''' <summary>
    ''' The twenty numbered Decimal fields each default to 0, so an instance that never sets them
    ''' still carries twenty zero values.
    ''' </summary>
    Public c1 As Decimal
    Public c2 As Decimal
    Public c3 As Decimal
    Public c4 As Decimal
    Public c5 As Decimal
    Public c6 As Decimal
    Public c7 As Decimal
    Public c8 As Decimal
    Public c9 As Decimal
    Public c10 As Decimal
    Public c11 As Decimal
    Public c12 As Decimal
    Public c13 As Decimal
    Public c14 As Decimal
    Public c15 As Decimal
    Public c16 As Decimal
    Public c17 As Decimal
    Public c18 As Decimal
    Public c19 As Decimal
    Public c20 As Decimal
    Public vendor As New CustomerDetail_Data
    Public product As New List(Of ProductDetail_Data)
    Public dropbox As New List(Of String)
End Class

Class TRCloudDRO_Data
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public accounting_formula As String
    Public gl_entry As String
    ''' <summary>
    ''' The brackets are needed because Date is a VB keyword and type name. The field keeps the
    ''' plain name date.
    ''' </summary>
    Public [date] As String
    Public company_format As String
    Public document_number As String
    Public status As String
    Public request_by As String
    Public purpose As String
    Public name As String
    Public telephone As String
    Public description As String
    Public department As String
    Public project As String
    Public warehouse As String
    Public url As String
    Public approve_status As String
    Public c1 As Decimal
    Public c2 As Decimal
    Public c3 As Decimal
    Public c4 As Decimal
    Public c5 As Decimal
    Public c6 As Decimal
    Public c7 As Decimal
    Public c8 As Decimal
    Public c9 As Decimal
    Public c10 As Decimal
    Public c11 As Decimal
    Public c12 As Decimal
    Public c13 As Decimal
    Public c14 As Decimal
    Public c15 As Decimal
    Public c16 As Decimal
    Public c17 As Decimal
    Public c18 As Decimal
    Public c19 As Decimal
    Public c20 As Decimal
    Public product As New List(Of ProductDetail_Data)
    Public dropbox As New List(Of String)
End Class

Class TRCloudTransfer_Data
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public accounting_formula As String
    Public gl_entry As String
    Public [date] As String
    Public company_format As String
    Public document_number As String
    Public status As String
    Public request_by As String
    Public purpose As String
    Public client_name As String
    Public client_telephone As String
    Public description As String
    Public salesman As String
    Public department As String
    Public project As String
    Public warehouse As String
    Public url As String
    Public approve_status As String
    Public c1 As Decimal
    Public c2 As Decimal
    Public c3 As Decimal
    Public c4 As Decimal
    Public c5 As Decimal
    Public c6 As Decimal
    Public c7 As Decimal
    Public c8 As Decimal
    Public c9 As Decimal
    Public c10 As Decimal
    Public c11 As Decimal
    Public c12 As Decimal
    Public c13 As Decimal
    Public c14 As Decimal
    Public c15 As Decimal
    Public c16 As Decimal
    Public c17 As Decimal
    Public c18 As Decimal
    Public c19 As Decimal
    Public c20 As Decimal
    Public product As New List(Of ProductDetail_Data)
    Public dropbox As New List(Of String)
End Class

Class TRCloudTransferStock_Data
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public [date] As String
    Public calculation As String
    ''' <summary>
    ''' Both lists hold ProductDetail_Data and start empty. They are independent, so adding a line
    ''' to one leaves the other unchanged.
    ''' </summary>
    Public w3b As New List(Of ProductDetail_Data)
    Public w3c As New List(Of ProductDetail_Data)
End Class

Class TRCloudSale_Data
    Public company_id As String
    Public passkey As String
    Public securekey As String
    Public timestamp As String
    Public type As String
    Public issue_date As String
    Public due_date As String
    Public company_format As String
    Public invoice_no As String
    Public reference As String
    Public invoice_note As String
    Public discount As String
    Public tax As String
    Public total As Decimal
    Public grand_total As Decimal
    Public tax_option As String
    Public url As String
    Public status As String
    Public payment As String
    Public original_invoice As String
    Public tax_date As String
    Public salesman As String
    Public department As String
    Public project As String
    Public quotation As String
    Public bill As String
    Public bill_note As String
    Public receipt As String
    Public documenttype As String

    ''' <summary>
    ''' The explicit = 0 matches the Decimal default, so these initializers change nothing. Removing
    ''' them keeps behaviour the same.
    ''' </summary>
    Public c1 As Decimal = 0
    Public c2 As Decimal = 0
    Public c3 As Decimal = 0
    Public c4 As Decimal = 0
    Public c5 As Decimal = 0
    Public c6 As Decimal = 0
    Public c7 As Decimal = 0
    Public c8 As Decimal = 0
    Public c9 As Decimal = 0
    Public c10 As Decimal = 0
    Public c11 As Decimal = 0
    Public c12 As Decimal = 0
    Public c13 As Decimal = 0
    Public c14 As Decimal = 0
    Public c15 As Decimal = 0
    Public c16 As Decimal = 0
    Public c17 As Decimal = 0
    Public c18 As Decimal = 0
    Public c19 As Decimal = 0
    Public c20 As Decimal = 0

    ''' <summary>
    ''' A second set of twenty Decimal fields, each starting at 0 like c1 through c20, which this
    ''' type carries alongside them.
    ''' </summary>
    Public u1 As Decimal = 0
    Public u2 As Decimal = 0
    Public u3 As Decimal = 0
    Public u4 As Decimal = 0
    Public u5 As Decimal = 0
    Public u6 As Decimal = 0
    Public u7 As Decimal = 0
    Public u8 As Decimal = 0
    Public u9 As Decimal = 0
    Public u10 As Decimal = 0
    Public u11 As Decimal = 0
    Public u12 As Decimal = 0
    Public u13 As Decimal = 0
    Public u14 As Decimal = 0
    Public u15 As Decimal = 0
    Public u16 As Decimal = 0
    Public u17 As Decimal = 0
    Public u18 As Decimal = 0
    Public u19 As Decimal = 0
    Public u20 As Decimal = 0

    ''' <summary>
    ''' Only this document type and TRCloudPO_Data carry a customer. The expense type carries a
    ''' vendor instead, and the DRO, transfer and stock types carry neither.
    ''' </summary>
    Public customer As New CustomerDetail_Data
    Public product As New List(Of ProductDetail_Data)
    Public dropbox As New List(Of String)
End Class

Class TRCloudResult_Data
    ''' <summary>
    ''' Success is a String defaulting to "0", not a Boolean. Callers must compare text, so a result
    ''' built but never filled reads as "0".
    ''' </summary>
    Public success As String = "0"
    Public message As String = ""
    ''' <summary>
    ''' Message and problem default to empty strings rather than Nothing, so reading their length or
    ''' concatenating them right after construction does not fail.
    ''' </summary>
    Public problem As String = ""
End Class
