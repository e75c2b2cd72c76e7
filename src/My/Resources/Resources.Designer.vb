Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("IXLAREN.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property assItemCannotBeChanged() As String
            Get
                Return ResourceManager.GetString("assItemCannotBeChanged", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property btnUpdateRowOnFoundColumn() As String
            Get
                Return ResourceManager.GetString("btnUpdateRowOnFoundColumn", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property create_changelog_table() As String
            Get
                Return ResourceManager.GetString("create_changelog_table", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property create_tmp_orders_table() As String
            Get
                Return ResourceManager.GetString("create_tmp_orders_table", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctCardCode() As String
            Get
                Return ResourceManager.GetString("ctCardCode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctCardName() As String
            Get
                Return ResourceManager.GetString("ctCardName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDate() As String
            Get
                Return ResourceManager.GetString("ctDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDescription() As String
            Get
                Return ResourceManager.GetString("ctDescription", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDiscountPercent() As String
            Get
                Return ResourceManager.GetString("ctDiscountPercent", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDocDate() As String
            Get
                Return ResourceManager.GetString("ctDocDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDocDueDate() As String
            Get
                Return ResourceManager.GetString("ctDocDueDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDocNum() As String
            Get
                Return ResourceManager.GetString("ctDocNum", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDocumentType() As String
            Get
                Return ResourceManager.GetString("ctDocumentType", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctDocumentTypeToCreate() As String
            Get
                Return ResourceManager.GetString("ctDocumentTypeToCreate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctField() As String
            Get
                Return ResourceManager.GetString("ctField", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctItemCode() As String
            Get
                Return ResourceManager.GetString("ctItemCode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctLine() As String
            Get
                Return ResourceManager.GetString("ctLine", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctNewDiscount() As String
            Get
                Return ResourceManager.GetString("ctNewDiscount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctNewPriceBeforeDiscount() As String
            Get
                Return ResourceManager.GetString("ctNewPriceBeforeDiscount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctNewQuantity() As String
            Get
                Return ResourceManager.GetString("ctNewQuantity", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctNewValue() As String
            Get
                Return ResourceManager.GetString("ctNewValue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctOldValue() As String
            Get
                Return ResourceManager.GetString("ctOldValue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctOpenQuantity() As String
            Get
                Return ResourceManager.GetString("ctOpenQuantity", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctPriceBeforeDiscount() As String
            Get
                Return ResourceManager.GetString("ctPriceBeforeDiscount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctQuantity() As String
            Get
                Return ResourceManager.GetString("ctQuantity", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctTable() As String
            Get
                Return ResourceManager.GetString("ctTable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctTime() As String
            Get
                Return ResourceManager.GetString("ctTime", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ctUserName() As String
            Get
                Return ResourceManager.GetString("ctUserName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exBPGroupXDoesntExist() As String
            Get
                Return ResourceManager.GetString("exBPGroupXDoesntExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exBPWithFieldXvalueYexistsMoreThanOne() As String
            Get
                Return ResourceManager.GetString("exBPWithFieldXvalueYexistsMoreThanOne", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exBPWithFieldXvalueYnotFound() As String
            Get
                Return ResourceManager.GetString("exBPWithFieldXvalueYnotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exCannotCloseNonOpenOrder() As String
            Get
                Return ResourceManager.GetString("exCannotCloseNonOpenOrder", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exCannotLoadForm() As String
            Get
                Return ResourceManager.GetString("exCannotLoadForm", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exCompanyAlreadyConnected() As String
            Get
                Return ResourceManager.GetString("exCompanyAlreadyConnected", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exCompanyNotConnected() As String
            Get
                Return ResourceManager.GetString("exCompanyNotConnected", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exDocWithDocEntryNotFound() As String
            Get
                Return ResourceManager.GetString("exDocWithDocEntryNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exDupCFL() As String
            Get
                Return ResourceManager.GetString("exDupCFL", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exDuplicateValueExistsInRow() As String
            Get
                Return ResourceManager.GetString("exDuplicateValueExistsInRow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exEmptyField() As String
            Get
                Return ResourceManager.GetString("exEmptyField", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exEmptyReport() As String
            Get
                Return ResourceManager.GetString("exEmptyReport", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exErrorImportingOITM() As String
            Get
                Return ResourceManager.GetString("exErrorImportingOITM", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exExchangeRateNotFound() As String
            Get
                Return ResourceManager.GetString("exExchangeRateNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exFileDoentExist() As String
            Get
                Return ResourceManager.GetString("exFileDoentExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exFormInUpdateMode() As String
            Get
                Return ResourceManager.GetString("exFormInUpdateMode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exInvalidPriceAtRow() As String
            Get
                Return ResourceManager.GetString("exInvalidPriceAtRow", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exItemCodeNotFound() As String
            Get
                Return ResourceManager.GetString("exItemCodeNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exItemGroupXDoesntExist() As String
            Get
                Return ResourceManager.GetString("exItemGroupXDoesntExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exItemWithFieldXvalueYexistsMoreThanOne() As String
            Get
                Return ResourceManager.GetString("exItemWithFieldXvalueYexistsMoreThanOne", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exItemWithFieldXvalueYnotFound() As String
            Get
                Return ResourceManager.GetString("exItemWithFieldXvalueYnotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exLastLineAlreadyEmpty() As String
            Get
                Return ResourceManager.GetString("exLastLineAlreadyEmpty", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exManufacturerXDoesntExist() As String
            Get
                Return ResourceManager.GetString("exManufacturerXDoesntExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exMatrixCellCannotBeEdited() As String
            Get
                Return ResourceManager.GetString("exMatrixCellCannotBeEdited", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exMatrixCellCannotBeModified() As String
            Get
                Return ResourceManager.GetString("exMatrixCellCannotBeModified", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exMessageSubjectLengthOver50() As String
            Get
                Return ResourceManager.GetString("exMessageSubjectLengthOver50", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exMoreThanOneOscnFoundForBpXitemY() As String
            Get
                Return ResourceManager.GetString("exMoreThanOneOscnFoundForBpXitemY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoBaseLineSpecified() As String
            Get
                Return ResourceManager.GetString("exNoBaseLineSpecified", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoBaseTypeSpecified() As String
            Get
                Return ResourceManager.GetString("exNoBaseTypeSpecified", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoLinesSelectedForRemoval() As String
            Get
                Return ResourceManager.GetString("exNoLinesSelectedForRemoval", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentAccount() As String
            Get
                Return ResourceManager.GetString("exNonexistentAccount", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentCard() As String
            Get
                Return ResourceManager.GetString("exNonexistentCard", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentContactPerson() As String
            Get
                Return ResourceManager.GetString("exNonexistentContactPerson", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentDocument() As String
            Get
                Return ResourceManager.GetString("exNonexistentDocument", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentFieldinTable() As String
            Get
                Return ResourceManager.GetString("exNonexistentFieldinTable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentItem() As String
            Get
                Return ResourceManager.GetString("exNonexistentItem", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentItemProperty() As String
            Get
                Return ResourceManager.GetString("exNonexistentItemProperty", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentJE() As String
            Get
                Return ResourceManager.GetString("exNonexistentJE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentKey() As String
            Get
                Return ResourceManager.GetString("exNonexistentKey", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentObject() As String
            Get
                Return ResourceManager.GetString("exNonexistentObject", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentPriceList() As String
            Get
                Return ResourceManager.GetString("exNonexistentPriceList", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentSPP() As String
            Get
                Return ResourceManager.GetString("exNonexistentSPP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentSPP1() As String
            Get
                Return ResourceManager.GetString("exNonexistentSPP1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentSQLRecord() As String
            Get
                Return ResourceManager.GetString("exNonexistentSQLRecord", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentUserKey() As String
            Get
                Return ResourceManager.GetString("exNonexistentUserKey", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNonexistentWarehouse() As String
            Get
                Return ResourceManager.GetString("exNonexistentWarehouse", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoPriceForCardandItem() As String
            Get
                Return ResourceManager.GetString("exNoPriceForCardandItem", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoResultForQuery() As String
            Get
                Return ResourceManager.GetString("exNoResultForQuery", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoResultForQueryX() As String
            Get
                Return ResourceManager.GetString("exNoResultForQueryX", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoRowsSelected() As String
            Get
                Return ResourceManager.GetString("exNoRowsSelected", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exNoSPP1forDate() As String
            Get
                Return ResourceManager.GetString("exNoSPP1forDate", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exOSPPnotFoundForItemXbpY() As String
            Get
                Return ResourceManager.GetString("exOSPPnotFoundForItemXbpY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exRateDoesntExist() As String
            Get
                Return ResourceManager.GetString("exRateDoesntExist", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exUDONotFound() As String
            Get
                Return ResourceManager.GetString("exUDONotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_changelog() As String
            Get
                Return ResourceManager.GetString("form_changelog", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_document_lines_chains() As String
            Get
                Return ResourceManager.GetString("form_document_lines_chains", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_excelimport_10() As String
            Get
                Return ResourceManager.GetString("form_excelimport_10", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_excelimport_12() As String
            Get
                Return ResourceManager.GetString("form_excelimport_12", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_excelimport_14() As String
            Get
                Return ResourceManager.GetString("form_excelimport_14", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_gridselection() As String
            Get
                Return ResourceManager.GetString("form_gridselection", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_query_result() As String
            Get
                Return ResourceManager.GetString("form_query_result", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property form_simple_udo() As String
            Get
                Return ResourceManager.GetString("form_simple_udo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName133() As String
            Get
                Return ResourceManager.GetString("formName133", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName134() As String
            Get
                Return ResourceManager.GetString("formName134", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName139() As String
            Get
                Return ResourceManager.GetString("formName139", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName140() As String
            Get
                Return ResourceManager.GetString("formName140", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName141() As String
            Get
                Return ResourceManager.GetString("formName141", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName142() As String
            Get
                Return ResourceManager.GetString("formName142", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName143() As String
            Get
                Return ResourceManager.GetString("formName143", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName149() As String
            Get
                Return ResourceManager.GetString("formName149", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName150() As String
            Get
                Return ResourceManager.GetString("formName150", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName150_3() As String
            Get
                Return ResourceManager.GetString("formName150_3", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName170() As String
            Get
                Return ResourceManager.GetString("formName170", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName179() As String
            Get
                Return ResourceManager.GetString("formName179", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName180() As String
            Get
                Return ResourceManager.GetString("formName180", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName181() As String
            Get
                Return ResourceManager.GetString("formName181", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName182() As String
            Get
                Return ResourceManager.GetString("formName182", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName320() As String
            Get
                Return ResourceManager.GetString("formName320", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName385() As String
            Get
                Return ResourceManager.GetString("formName385", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName392() As String
            Get
                Return ResourceManager.GetString("formName392", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName540000988() As String
            Get
                Return ResourceManager.GetString("formName540000988", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60090() As String
            Get
                Return ResourceManager.GetString("formName60090", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60091() As String
            Get
                Return ResourceManager.GetString("formName60091", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60092() As String
            Get
                Return ResourceManager.GetString("formName60092", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60100() As String
            Get
                Return ResourceManager.GetString("formName60100", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60102() As String
            Get
                Return ResourceManager.GetString("formName60102", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName60110() As String
            Get
                Return ResourceManager.GetString("formName60110", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName668() As String
            Get
                Return ResourceManager.GetString("formName668", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName720() As String
            Get
                Return ResourceManager.GetString("formName720", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName721() As String
            Get
                Return ResourceManager.GetString("formName721", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName854() As String
            Get
                Return ResourceManager.GetString("formName854", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName940() As String
            Get
                Return ResourceManager.GetString("formName940", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property formName993() As String
            Get
                Return ResourceManager.GetString("formName993", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prCreateXDocuments() As String
            Get
                Return ResourceManager.GetString("prCreateXDocuments", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prLosingChangesRemovingXRows() As String
            Get
                Return ResourceManager.GetString("prLosingChangesRemovingXRows", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property prTableNeedsBeEmptiedToCreateObject() As String
            Get
                Return ResourceManager.GetString("prTableNeedsBeEmptiedToCreateObject", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sActionComplete() As String
            Get
                Return ResourceManager.GetString("sActionComplete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sBasedOnOrder() As String
            Get
                Return ResourceManager.GetString("sBasedOnOrder", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sColumn() As String
            Get
                Return ResourceManager.GetString("sColumn", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sContinue() As String
            Get
                Return ResourceManager.GetString("sContinue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sDocumentsCreatedSuccessfuly() As String
            Get
                Return ResourceManager.GetString("sDocumentsCreatedSuccessfuly", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sError() As String
            Get
                Return ResourceManager.GetString("sError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sErrorWasReported() As String
            Get
                Return ResourceManager.GetString("sErrorWasReported", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sFileName() As String
            Get
                Return ResourceManager.GetString("sFileName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sIgnoreThisColumn() As String
            Get
                Return ResourceManager.GetString("sIgnoreThisColumn", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sMessage() As String
            Get
                Return ResourceManager.GetString("sMessage", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sNo() As String
            Get
                Return ResourceManager.GetString("sNo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sNoChanges() As String
            Get
                Return ResourceManager.GetString("sNoChanges", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sNoOpenRowsFoundInDocuments() As String
            Get
                Return ResourceManager.GetString("sNoOpenRowsFoundInDocuments", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sOk() As String
            Get
                Return ResourceManager.GetString("sOk", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sOrder() As String
            Get
                Return ResourceManager.GetString("sOrder", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sPleaseReportIfSoftwareError() As String
            Get
                Return ResourceManager.GetString("sPleaseReportIfSoftwareError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sReportError() As String
            Get
                Return ResourceManager.GetString("sReportError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sReportErrorAndContinue() As String
            Get
                Return ResourceManager.GetString("sReportErrorAndContinue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sYes() As String
            Get
                Return ResourceManager.GetString("sYes", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
